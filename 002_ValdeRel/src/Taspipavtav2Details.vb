''' <summary>
''' Plain record whose ten properties are all String, Monto and Fechae included. Compared with
''' SaipavtaDetails, it has Codtarj instead of Codpago and adds IdCurrency.
''' </summary>
Public Class Taspipavtav2Details
    Public Property Serial As String
    Public Property Nrounico As String
    Public Property Tipofac As String
    Public Property Numerod As String
    Public Property Codtarj As String
    Public Property Descrip As String
    Public Property Monto As String
    Public Property Fechae As String
    Public Property IdCurrency As String
    Public Property Evento As String
End Class
