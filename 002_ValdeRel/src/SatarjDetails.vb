''' <summary>
''' Plain record of strings plus the Integer TipoIns and the Boolean Activo, which is False until
''' set.
''' </summary>
Public Class SatarjDetails
    Public Property Serial As String
    Public Property CodTarj As String
    Public Property Descrip As String
    Public Property Clase As String
    Public Property TipoIns As Integer
    Public Property Activo As Boolean
    Public Property Evento As String
End Class
