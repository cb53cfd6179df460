''' <summary>
''' Holds one record as mutable auto-properties with no logic. Apart from the Integer Signo, every
''' property is a String, including NroUnico, Monto and the dates FechaT and FechaE, so callers must
''' parse and format them. Notas1 to Notas10 are ten separate string properties, so code that loops
''' over them must name each one.
''' </summary>
Public Class SaopeiDetails
    Public Property Serial As String
    Public Property CodSucu As String
    Public Property TipoOpI As String
    Public Property NumeroD As String
    Public Property NroUnico As String
    Public Property CodEsta As String
    Public Property CodUsua As String
    Public Property CodUbic As String
    Public Property Signo As Integer
    Public Property FechaT As String
    Public Property OTipo As String
    Public Property ONumero As String
    Public Property Autori As String
    Public Property Respon As String
    Public Property UsoMat As String
    Public Property OrdenC As String
    Public Property Monto As String
    Public Property FechaE As String
    Public Property CodOper As String
    Public Property UsoInterno As String
    Public Property Notas1 As String
    Public Property Notas2 As String
    Public Property Notas3 As String
    Public Property Notas4 As String
    Public Property Notas5 As String
    Public Property Notas6 As String
    Public Property Notas7 As String
    Public Property Notas8 As String
    Public Property Notas9 As String
    Public Property Notas10 As String
    Public Property Evento As String
End Class
