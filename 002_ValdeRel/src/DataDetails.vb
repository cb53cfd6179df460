''' <summary>
''' Five mutable classes made only of auto-implemented public properties, with no constructors,
''' methods or validation, so every value a caller assigns is kept exactly as given. Nothing in them
''' links one object to another. Callers can match records of different classes only through fields
''' they share by name, such as Serial, which appears in all five classes, or CodProd, which appears
''' in both SaprodDetails and Saprod10Details. Visual Basic names are case-insensitive, so Tipofac
''' and TipoFac read as the same name to a caller. Unset properties keep the language defaults:
''' Nothing for String, 0 for Integer and Double, and False for Boolean. Objects are built with New,
''' and their properties can be filled in any order, for example with an object initializer.
''' </summary>
Public Class SaprodDetails

    ''' <summary>
    ''' Serial is a plain String with no uniqueness or format rule here, so two objects may carry
    ''' the same value.
    ''' </summary>
    Public Property Serial As String
    Public Property CodProd As String
    Public Property Descrip As String
    Public Property CodInst As Integer
    Public Property Activo As Boolean
    Public Property Descrip2 As String
    Public Property Descrip3 As String
    Public Property Refere As String
    Public Property Marca As String
    Public Property Unidad As String
    Public Property UndEmpaq As String
    ''' <summary>
    ''' Double properties start at 0 and also accept negatives or NaN, so an unset value cannot be
    ''' told apart from one that was explicitly set to zero.
    ''' </summary>
    Public Property CantEmpaq As Double
    Public Property Precio1 As Double
    Public Property Precio2 As Double
    Public Property PrecioU2 As Double
    Public Property Precio3 As Double
    Public Property PrecioU3 As Double
    Public Property PrecioU As Double
    Public Property CostAct As Double
    Public Property CostPro As Double
    Public Property CostAnt As Double
    Public Property Existen As Double
    Public Property ExUnidad As Double
    Public Property ExistenCon As Double
    Public Property ExUnidadCon As Double
    Public Property Compro As Double
    Public Property Pedido As Double
    Public Property Minimo As Double
    Public Property Maximo As Double
    Public Property Tara As Double
    Public Property DEsComp As Boolean
    Public Property DEsComi As Boolean
    Public Property DEsSeri As Boolean
    Public Property DEsLote As Boolean
    Public Property DEsVence As Boolean
    Public Property EdoABP As String
    Public Property EsPublish As Boolean
    Public Property EsImport As Boolean
    Public Property EsExento As Boolean
    Public Property EsEnser As Boolean
    Public Property EsOferta As Boolean
    Public Property EsPesa As Boolean
    Public Property EsEmpaque As Boolean
    Public Property ExDecimal As Boolean
    Public Property DiasEntr As Boolean
    ''' <summary>
    ''' FechaUV and FechaUC are kept as text: nothing is parsed when they are assigned, and any
    ''' conversion is left to callers.
    ''' </summary>
    Public Property FechaUV As String
    Public Property FechaUC As String
    Public Property Peso As Double
    Public Property Volumen As Double
    Public Property UndVol As String
    Public Property EsReten As Boolean
    Public Property DiasTole As Integer
    Public Property Evento As String
End Class
''' <summary>
''' Every property in this class is a String, including Dolar, Pvpdolar1 through PvpdolarU3 and
''' Costodolar. Numbers must therefore be formatted before assignment and parsed after reading, and
''' the culture used for that decides whether decimal separators round-trip; for example, 1,5 and
''' 1.5 parse differently under different cultures.
''' </summary>
Public Class Saprod10Details
    Public Property Serial As String
    Public Property Empresa As String
    Public Property CodProd As String
    Public Property Dolar As String
    Public Property Pvpdolar1 As String
    Public Property Pvpdolar2 As String
    Public Property Pvpdolar3 As String
    Public Property Costodolar As String
    Public Property Fecha As String
    Public Property CodUsua As String
    Public Property PvpdolarU1 As String
    Public Property PvpdolarU2 As String
    Public Property PvpdolarU3 As String
End Class

''' <summary>
''' Apart from the Integer Signo, every property here is a String. In SaitemfacDetails, by contrast,
''' Factor and MtoTax are Double, so code copying values between these two classes has to convert
''' types.
''' </summary>
Public Class SafactDetails
    Public Property Serial As String
    Public Property Tipofac As String
    Public Property Numerod As String
    Public Property OTipo As String
    Public Property ONumero As String
    Public Property Nrounico As String
    Public Property Numerof As String
    Public Property Numeror As String
    Public Property Factor As String
    Public Property Codclie As String
    Public Property Descrip As String
    Public Property Direc1 As String
    Public Property Direc2 As String
    Public Property Telef As String
    Public Property Monto As String
    Public Property Mtotax As String
    Public Property Fletes As String
    Public Property Tgravable As String
    Public Property Texento As String
    Public Property Costoprd As String
    Public Property Costosrv As String
    Public Property Reteniva As String
    Public Property Fechae As String
    Public Property Mtototal As String
    Public Property Contado As String
    Public Property Credito As String
    Public Property Descto1 As String
    Public Property Descto2 As String
    Public Property CodEsta As String
    Public Property CodUsua As String
    Public Property CodVend As String
    ''' <summary>
    ''' Signo is an Integer with no range check, and it stays 0 unless assigned.
    ''' </summary>
    Public Property Signo As Integer
    Public Property CodUbic As String
    Public Property Evento As String
    Public Property TotalPrd As String
    Public Property TotalSrv As String
    Public Property CancelE As String
    Public Property CancelT As String

End Class

''' <summary>
''' This class mixes Integer, Double, Boolean and String properties. Descrip1 to Descrip10 are ten
''' separate strings rather than a collection, so code that handles them must name each one.
''' </summary>
Public Class SaitemfacDetails
    Public Property Serial As String
    Public Property TipoFac As String
    Public Property NumeroD As String
    Public Property OTipo As String
    Public Property ONumero As String
    ''' <summary>
    ''' NroLinea and NroLineaC are independent Integers, with no ordering or uniqueness enforced
    ''' between them or across objects.
    ''' </summary>
    Public Property NroLinea As Integer
    Public Property NroLineaC As Integer
    Public Property CodItem As String
    Public Property CodUbic As String
    Public Property CodMeca As String
    Public Property CodVend As String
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
    Public Property CantMayor As Double
    Public Property Cantidad As Double
    Public Property CantidadO As Double
    Public Property Tara As Double
    Public Property ExistAntU As Double
    Public Property ExistAnt As Double
    Public Property CantidadU As Double
    Public Property CantidadC As Double
    Public Property CantidadA As Double
    Public Property CantidadUA As Double
    Public Property TotalItem As Double
    Public Property Costo As Double
    Public Property Precio As Double
    Public Property Descto As Double
    Public Property NroUnicoL As Integer
    Public Property NroLote As String
    ''' <summary>
    ''' FechaE, FechaL and FechaV are strings, so sorting or comparing them goes by character order
    ''' rather than by any parsed value.
    ''' </summary>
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
    Public Property DEsComp As Boolean
    Public Property NumeroE As String
    Public Property CodSucu As String
    Public Property MtoTax As Double
    Public Property PriceO As Double
    Public Property MtoTaxO As Double
    Public Property TipoPVP As Integer
    ''' <summary>
    ''' Factor here is a Double, while the property with the same name in SafactDetails and
    ''' SacompDetails is a String.
    ''' </summary>
    Public Property Factor As Double
    Public Property ONroLinea As Integer
    Public Property ONroLineaC As Integer
    Public Property CantidadT As Double
    Public Property Evento As String
End Class

''' <summary>
''' This class has the same layout as SafactDetails: Monto, Mtotax and the other total-named fields
''' are String, and Signo is an Integer. It adds Codprov, Nroctrol, Id3 and Desctop. It lacks
''' Codclie, CodVend, OTipo, ONumero, Numerof, Numeror, Costoprd, Costosrv, CancelE and CancelT, so
''' code shared between the two classes must allow for the differing members.
''' </summary>
Public Class SacompDetails
    Public Property Serial As String
    Public Property Tipocom As String
    Public Property Numerod As String
    Public Property Codprov As String
    Public Property Nrounico As String
    Public Property Nroctrol As String
    Public Property CodEsta As String
    Public Property CodUsua As String
    ''' <summary>
    ''' Signo is unchecked here as well and defaults to 0.
    ''' </summary>
    Public Property Signo As Integer
    Public Property Factor As String
    Public Property Codubic As String
    Public Property Descrip As String
    Public Property Direc1 As String
    Public Property Direc2 As String
    Public Property Telef As String
    Public Property Id3 As String
    Public Property Monto As String
    Public Property Mtotax As String
    Public Property Fletes As String
    Public Property Tgravable As String
    Public Property Texento As String
    Public Property Desctop As String
    Public Property Reteniva As String
    Public Property Fechae As String
    Public Property Mtototal As String
    Public Property Contado As String
    Public Property Credito As String
    Public Property Descto1 As String
    Public Property Descto2 As String
    Public Property Totalprd As String
    Public Property Totalsrv As String
    Public Property Evento As String
End Class
