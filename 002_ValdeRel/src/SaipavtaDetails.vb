''' <summary>
''' Plain record of nine auto-properties, all String, including Monto and Fechae, so numeric and
''' date conversion falls to callers.
''' </summary>
Public Class SaipavtaDetails
    Public Property Serial As String
    Public Property Nrounico As String
    Public Property Tipofac As String
    Public Property Numerod As String
    Public Property Codpago As String
    Public Property Descrip As String
    Public Property Monto As String
    Public Property Fechae As String
    Public Property Evento As String
End Class
