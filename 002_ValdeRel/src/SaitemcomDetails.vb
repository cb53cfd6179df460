''' <summary>
''' Holds one row as mutable auto-properties with no methods, so each value is whatever the caller
''' assigns and no field is checked against another. Quantities, costs, prices, Tara, Descto and
''' TotalItem are Double and can carry binary rounding error in sums. Signo, NroLinea, NroLineaC and
''' NroUnicoL are Integer, and the eight flags from EsServ to DEsSeri are Boolean and read False
''' when unset. FechaE, FechaL and FechaV are strings, so their format is fixed only by the code
''' that fills and reads them. Descrip1 to Descrip10 are separate properties, not a collection.
''' </summary>
Public Class SaitemcomDetails
    Public Property Serial As String
    Public Property CodSucu As String
    Public Property TipoCom As String
    Public Property NumeroD As String
    Public Property Codprov As String
    Public Property OTipo As String
    Public Property ONumero As String
    Public Property NroLinea As Integer
    Public Property NroLineaC As Integer
    Public Property CodItem As String
    Public Property CodUbic As String
    Public Property Descrip1 As String
    Public Property Descrip2 As String
    Public Property Descrip3 As String
    Public Property Descrip4 As String
    Public Property Descrip5 As String
    Public Property Descrip6 As String
    Public Property Descrip7 As String
    Public Property Descrip8 As String
    Public Property Descrip9 As String
    Public Property Descrip10 As String
    Public Property Refere As String
    Public Property Signo As Integer
    Public Property Tara As Double
    Public Property Cantidad As Double
    Public Property CantidadO As Double
    Public Property ExistAntU As Double
    Public Property ExistAnt As Double
    Public Property CantidadU As Double
    Public Property CantidadA As Double
    Public Property CantidadUA As Double
    Public Property Costo As Double
    Public Property MtoTax As Double
    Public Property TotalItem As Double
    Public Property Precio1 As Double
    Public Property Precio2 As Double
    Public Property Precio3 As Double
    Public Property Precio As Double
    Public Property Descto As Double
    Public Property NroUnicoL As Integer
    Public Property NroLote As String
    Public Property FechaE As String
    Public Property FechaL As String
    Public Property FechaV As String
    Public Property EsServ As Boolean
    Public Property EsUnid As Boolean
    Public Property EsFreeP As Boolean
    Public Property EsPesa As Boolean
    Public Property EsExento As Boolean
    Public Property UsaServ As Boolean
    Public Property DEsLote As Boolean
    Public Property DEsSeri As Boolean
    Public Property CantidadT As Double
    Public Property Evento As String
End Class
