''' <summary>
''' Holds one record as mutable auto-properties with no behaviour. It matches SaacxcDetails field
''' for field, except that CodProv replaces CodClie and TipoCxP replaces TipoCxc, NumeroN and
''' NroCtrol are added, and FromTran is absent. Amounts are Double and FechaE is a String.
''' </summary>
Public Class SaacxpDetails
    Public Property Serial As String
    Public Property CodProv As String
    Public Property NroUnico As Integer
    Public Property FechaE As String
    Public Property NumeroD As String
    Public Property NumeroN As String
    Public Property NroCtrol As String
    Public Property TipoCxP As String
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
