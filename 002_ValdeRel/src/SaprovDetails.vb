''' <summary>
''' Plain record with no logic. Apart from the Integer TipoPrv and the Boolean Activo, every
''' property is a String, and Activo reads False until it is assigned.
''' </summary>
Public Class SaprovDetails
    Public Property Serial As String
    Public Property CodProv As String
    Public Property Descrip As String
    Public Property TipoPrv As Integer
    Public Property ID3 As String
    Public Property Clase As String
    Public Property Represent As String
    Public Property Direc1 As String
    Public Property Direc2 As String
    Public Property Telef As String
    Public Property Movil As String
    Public Property Activo As Boolean
    Public Property Evento As String
End Class
