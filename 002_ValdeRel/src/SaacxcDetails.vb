''' <summary>
''' Carries one row of data as public auto-implemented properties with no logic, validation or
''' defaults beyond the language's, so strings start as Nothing and numbers at zero. FechaE is held
''' as a String, so any date parsing or formatting happens in calling code.
''' </summary>
Public Class SaacxcDetails
    Public Property Serial As String
    Public Property CodClie As String
    Public Property NroUnico As Integer
    Public Property FechaE As String
    Public Property NumeroD As String
    Public Property FromTran As Integer
    Public Property TipoCxc As String
    Public Property Factor As Double
    Public Property MontoMEx As Double
    Public Property SaldoMEx As Double
    Public Property Document As String
    Public Property Monto As Double
    Public Property MontoNeto As Double
    Public Property MtoTax As Double
    Public Property RetenIva As Double
    Public Property OrgTax As Double
    Public Property Saldo As Double
    Public Property SaldoOrg As Double
    Public Property SaldoAct As Double
    Public Property Evento As String
End Class
