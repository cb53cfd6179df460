''' <summary>
''' Plain container of four string properties, with no logic or validation.
''' </summary>
Public Class SaestaDetails
    Public Property Serial As String
    Public Property CodEsta As String
    Public Property Descrip As String
    Public Property Evento As String
End Class
