''' <summary>
''' Plain record with no logic. The three prices and Costo are Double and CodInst is Integer.
''' EsExento, UsaServ, EsVenta and Activo are Boolean flags that stay False unless a caller sets
''' them, and the rest are strings.
''' </summary>
Public Class SaservDetails
    Public Property Serial As String
    Public Property CodServ As String
    Public Property CodInst As Integer
    Public Property Descrip As String
    Public Property Descrip2 As String
    Public Property Descrip3 As String
    Public Property Clase As String
    Public Property Activo As Boolean
    Public Property Unidad As String
    Public Property Precio1 As Double
    Public Property Precio2 As Double
    Public Property Precio3 As Double
    Public Property Costo As Double
    Public Property EsExento As Boolean
    Public Property UsaServ As Boolean
    Public Property EsVenta As Boolean
    Public Property Evento As String
End Class
