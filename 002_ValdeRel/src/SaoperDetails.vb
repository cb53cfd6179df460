''' <summary>
''' Plain record of seven auto-properties: strings plus the Integer TipoOpe and the Boolean Activo,
''' which defaults to False.
''' </summary>
Public Class SaoperDetails
    Public Property Serial As String
    Public Property CodOper As String
    Public Property Descrip As String
    Public Property Clase As String
    Public Property TipoOpe As Integer
    Public Property Activo As Boolean
    Public Property Evento As String
End Class
