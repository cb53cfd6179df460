' Sends a branch's invoice headers and invoice lines for the date range chosen on the form to a
' remote web service, with one method per table. Each method reads rows from the branch database
' through HacerQuery on the connection string it is given. It maps every row to a details object
' stamped with LicSucursal, serializes the whole list as one JSON array and POSTs it in a single
' request to varUrl plus a table-specific endpoint name. The reply's "success" code, or any
' exception, decides which line goes to RalbeNia_Log on the CadenaConex connection, and each
' method ends by calling dataRefresh.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text

Partial Public Class frmPrincipal

    ''' <summary>
    ''' Uploads SAFACT headers whose FechaE day falls in the picked range; CadenaConexSuc is used
    ''' only for the read, and every log row goes to CadenaConex instead.
    ''' </summary>
    Private Sub Upload_Safact(CadenaConexSuc As String)
        ' Both bounds come from the picker text via FechaMysql; the query embeds them as quoted
        ' literals and casts them to Date.
        Dim fechap1 As String = FechaMysql(dtpInicio.Text)
        Dim fechap2 As String = FechaMysql(dtpFin.Text)
        Dim sql As String = ""
        ' Casting FechaE to Date drops its time, so the range is whole days inclusive: from the
        ' 1st to the 3rd also takes a row stamped on the 3rd at 23:59. IsNull gives every column a
        ' default so the mapping below never sees NULL (Descrip falls back to 'Consumidor Final',
        ' CodUbic to '01'). CONVERT style 20 turns FechaE into 'yyyy-mm-dd hh:mi:ss' text. Rows
        ' come sorted by NroUnico, and the JSON array keeps that order.
        sql = "SELECT IsNull(TipoFac,'') AS TipoFac,IsNull(NumeroD,'') AS NumeroD,IsNull(OTipo,'') AS OTipo,IsNull(ONumero,'') AS ONumero,IsNull(NroUnico,0) AS NroUnico,IsNull(NumeroF,'') AS NumeroF,IsNull(NumeroR,'') AS NumeroR,IsNull(Factor,0) AS Factor,IsNull(CodClie,'') AS CodClie,IsNull(Descrip,'Consumidor Final') AS Descrip,IsNull(Direc1,'') AS Direc1,IsNull(Direc2,'') AS Direc2,IsNull(Telef,'') AS Telef,IsNull(Monto,0) AS Monto,IsNull(MtoTax,0) AS MtoTax,IsNull(Fletes,0) AS Fletes,IsNull(TGravable,0) AS TGravable,IsNull(TExento,0) AS TExento,IsNull(CostoPrd,0) AS CostoPrd,IsNull(CostoSrv,0) AS CostoSrv,IsNull(RetenIVA,0) AS RetenIVA,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(MtoTotal,0) AS MtoTotal,IsNull(Contado,0) AS Contado,IsNull(Credito,0) AS Credito,IsNull(Descto1,0) AS Descto1,IsNull(Descto2,0) AS Descto2,IsNull(CodEsta,'') AS CodEsta,IsNull(CodUsua,'') AS CodUsua,IsNull(CodVend,'') AS CodVend,IsNull(Signo,0) AS Signo, IsNull(CodUbic,'01') AS CodUbic, IsNull(TotalPrd,0) AS TotalPrd, IsNull(TotalSrv,0) AS TotalSrv, IsNull(CancelE,0) AS CancelE, IsNull(CancelT,0) AS CancelT FROM SAFACT WHERE TipoFac IN ('A','B','C','D','E','F','G') AND cast(FechaE as Date) Between cast('" & fechap1 & "' As Date) AND cast('" & fechap2 & "' As Date) order by NroUnico ASC"
        Dim dtParametro As DataTable = New DataTable
        ' The read runs against the branch connection passed in, not the CadenaConex connection
        ' used for logging.
        dtParametro = HacerQuery(sql, CadenaConexSuc)
        ' With zero rows no request is sent, and only the "sin facturas" log line is written.
        If dtParametro.Rows.Count > 0 Then
            Dim parame As New List(Of SafactDetails)

            ' This mapping loop sits outside the Try, so a conversion error on any row leaves the
            ' method without a log entry and without reaching dataRefresh.
            For i As Integer = 0 To dtParametro.Rows.Count - 1
                Dim detalle = New SafactDetails With
            {
            .Serial = LicSucursal,
            .Tipofac = dtParametro.Rows(i)("TipoFac"),
            .Numerod = dtParametro.Rows(i)("NumeroD"),
            .OTipo = dtParametro.Rows(i)("OTipo"),
            .ONumero = dtParametro.Rows(i)("ONumero"),
            .Nrounico = dtParametro.Rows(i)("NroUnico"),
            .Numerof = dtParametro.Rows(i)("NumeroF"),
            .Numeror = dtParametro.Rows(i)("NumeroR"),
            .Factor = dtParametro.Rows(i)("Factor"),
            .Codclie = dtParametro.Rows(i)("CodClie"),
            .Descrip = dtParametro.Rows(i)("Descrip"),
            .Direc1 = dtParametro.Rows(i)("Direc1"),
            .Direc2 = dtParametro.Rows(i)("Direc2"),
            .Telef = dtParametro.Rows(i)("Telef"),
            .Monto = dtParametro.Rows(i)("Monto"),
            .Mtotax = dtParametro.Rows(i)("MtoTax"),
            .Fletes = dtParametro.Rows(i)("Fletes"),
            .Tgravable = dtParametro.Rows(i)("TGravable"),
            .Texento = dtParametro.Rows(i)("TExento"),
            .Costoprd = dtParametro.Rows(i)("CostoPrd"),
            .Costosrv = dtParametro.Rows(i)("CostoSrv"),
            .Reteniva = dtParametro.Rows(i)("RetenIVA"),
            .Fechae = dtParametro.Rows(i)("FechaE"),
            .Mtototal = dtParametro.Rows(i)("MtoTotal"),
            .Contado = dtParametro.Rows(i)("Contado"),
            .Credito = dtParametro.Rows(i)("Credito"),
            .Descto1 = dtParametro.Rows(i)("Descto1"),
            .Descto2 = dtParametro.Rows(i)("Descto2"),
            .CodEsta = dtParametro.Rows(i)("CodEsta"),
            .CodUsua = dtParametro.Rows(i)("CodUsua"),
            .CodVend = dtParametro.Rows(i)("CodVend"),
            .Signo = dtParametro.Rows(i)("Signo"),
            .CodUbic = dtParametro.Rows(i)("CodUbic"),
            .TotalPrd = dtParametro.Rows(i)("TotalPrd"),
            .TotalSrv = dtParametro.Rows(i)("TotalSrv"),
            .CancelE = dtParametro.Rows(i)("CancelE"),
            .CancelT = dtParametro.Rows(i)("CancelT")
            }
                parame.Add(detalle)
            Next
            Dim reader As StreamReader = Nothing
            Dim strJson As String = ""
            ' The whole result set becomes one JSON array in one body; there is no paging, so the
            ' body grows with the size of the date range.
            Dim json As String = JsonConvert.SerializeObject(parame)
            Try
                ' The endpoint name is appended directly, so varUrl must already end with the path
                ' separator.
                Dim engineURL As String = varUrl + "SafactWs"
                Dim encoding As New UTF8Encoding()
                ' ContentLength must be the UTF-8 byte count, not the string length: "ñ" is one
                ' character but two bytes.
                Dim byteArray() As Byte = encoding.GetBytes(json)

                Dim request As HttpWebRequest = HttpWebRequest.Create(engineURL)
                request.Method = "POST"
                request.KeepAlive = True
                ' Timeout is in milliseconds: 1,000,000 ms is 1,000 s, about 16.7 minutes.
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = byteArray.Length

                Dim newStream As Stream = request.GetRequestStream()
                newStream.Write(byteArray, 0, byteArray.Length)
                ' The request stream is closed before GetResponse so the body is complete when the
                ' server reads it.
                newStream.Close()

                ' GetResponse throws a WebException on an error HTTP status, and that lands in the
                ' Catch below along with timeouts and connection failures.
                Dim response = CType(request.GetResponse(), HttpWebResponse)
                reader = New StreamReader(response.GetResponseStream())
                strJson = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Dim lo As JObject = JObject.Parse(strJson)
                ' Only the exact code "COD_000" counts as success; any other value logs the
                ' server's "mensaje" text instead.
                If lo("success") = "COD_000" Then
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: UPLOAD SAFACT' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

                Else
                    ' Single quotes in the server message are doubled so the SQL string literal in
                    ' the INSERT stays intact.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(lo("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

                End If

            Catch ex As Exception
                ' A failed request, a reply that is not JSON, or a missing "mensaje" key all end
                ' here, and the exception text is logged with quotes doubled.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

            End Try

        Else
            ' Fecha is written as dd/MM/yyyy HH:mm:ss text, the same format every log insert in
            ' this file uses.
            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: SIN FACTURAS POR ACTUALIZAR','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

        End If

        'FIN UPLOAD SAFACT 
        dataRefresh()

    End Sub

    ''' <summary>
    ''' Uploads the SAITEMFAC lines for the same date range and through the same flow as
    ''' Upload_Safact, but to the SaitemfacWs endpoint.
    ''' </summary>
    Private Sub Upload_Saitemfac(CadenaConexSuc As String)
        Dim fechap1 As String = FechaMysql(dtpInicio.Text)
        Dim fechap2 As String = FechaMysql(dtpFin.Text)
        Dim sql As String = ""
        ' Several columns (NroLinea, CodItem, Signo, the quantity and price fields and the Es/DEs
        ' flags) have no IsNull default and reach the mapping exactly as returned. MtoTaxO falls
        ' back to MtoTax, and TipoPVP falls back to 1. Rows are ordered by FechaE, not by NroUnico
        ' as the headers are.
        sql = "SELECT IsNull(TipoFac,'') as TipoFac,IsNull(NumeroD,'') as NumeroD,IsNull(OTipo,'') as OTipo,IsNull(ONumero,'') as ONumero,NroLinea,NroLineaC,CodItem,IsNull(CodUbic,'01') as CodUbic,IsNull(CodMeca,'') As CodMeca,IsNull(CodVend,'') As CodVend,IsNull(Descrip1,'') As Descrip1,IsNull(Descrip2,'') As Descrip2,IsNull(Descrip3,'') As Descrip3,IsNull(Descrip4,'') As Descrip4,IsNull(Descrip5,'') As Descrip5,IsNull(Descrip6,'') As Descrip6,IsNull(Descrip7,'') As Descrip7,IsNull(Descrip8,'') As Descrip8,IsNull(Descrip9,'') As Descrip9,IsNull(Descrip10,'') As Descrip10,IsNull(Refere,'') As Refere,Signo,CantMayor,Cantidad,CantidadO,Tara,ExistAntU,ExistAnt,CantidadU,CantidadA,CantidadUA,TotalItem,Costo,Precio,Descto,NroUnicoL,IsNull(NroLote,'') As NroLote,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE, IsNull(CONVERT(varchar,FechaL,20),'') As FechaL,IsNull(CONVERT(varchar,FechaV,20),'') As FechaV,EsServ,EsUnid,EsFreeP,EsPesa,EsExento,UsaServ,DEsLote,DEsSeri,DEsComp,IsNull(NumeroE,'') As NumeroE,IsNull(CodSucu,'') As CodSucu,MtoTax,PriceO,IsNUll(MtoTaxO,MtoTax) As MtoTaxO,IsNull(TipoPVP,1) As TipoPVP FROM SAITEMFAC WHERE TipoFac IN ('A','B','C','D','E','F','G') AND cast(FechaE as date) Between cast('" & fechap1 & "' as date) AND cast('" & fechap2 & "' as date) order by FechaE"
        Dim dtParametro As DataTable = New DataTable
        dtParametro = HacerQuery(sql, CadenaConexSuc)
        If dtParametro.Rows.Count > 0 Then
            ' Unlike the header upload, this Try also covers the mapping loop, so a bad row is
            ' logged instead of escaping the method.
            Try
                Dim parame As New List(Of SaitemfacDetails)

                For i As Integer = 0 To dtParametro.Rows.Count - 1
                    ' Single quotes are stripped only from Descrip1; Descrip2 through Descrip10
                    ' are passed unchanged.
                    Dim detalle = New SaitemfacDetails With
                    {
                        .Serial = LicSucursal,
                        .TipoFac = dtParametro.Rows(i)("TipoFac"),
                        .NumeroD = dtParametro.Rows(i)("NumeroD"),
                        .OTipo = dtParametro.Rows(i)("OTipo"),
                        .ONumero = dtParametro.Rows(i)("ONumero"),
                        .NroLinea = dtParametro.Rows(i)("NroLinea"),
                        .NroLineaC = dtParametro.Rows(i)("NroLineaC"),
                        .CodItem = dtParametro.Rows(i)("CodItem"),
                        .CodUbic = dtParametro.Rows(i)("CodUbic"),
                        .CodMeca = dtParametro.Rows(i)("CodMeca"),
                        .CodVend = dtParametro.Rows(i)("CodVend"),
                        .Descrip1 = Replace(dtParametro.Rows(i)("Descrip1"), "'", ""),
                        .Descrip2 = dtParametro.Rows(i)("Descrip2"),
                        .Descrip3 = dtParametro.Rows(i)("Descrip3"),
                        .Descrip4 = dtParametro.Rows(i)("Descrip4"),
                        .Descrip5 = dtParametro.Rows(i)("Descrip5"),
                        .Descrip6 = dtParametro.Rows(i)("Descrip6"),
                        .Descrip7 = dtParametro.Rows(i)("Descrip7"),
                        .Descrip8 = dtParametro.Rows(i)("Descrip8"),
                        .Descrip9 = dtParametro.Rows(i)("Descrip9"),
                        .Descrip10 = dtParametro.Rows(i)("Descrip10"),
                        .Refere = dtParametro.Rows(i)("Refere"),
                        .Signo = dtParametro.Rows(i)("Signo"),
                        .CantMayor = dtParametro.Rows(i)("CantMayor"),
                        .Cantidad = dtParametro.Rows(i)("Cantidad"),
                        .CantidadO = dtParametro.Rows(i)("CantidadO"),
                        .Tara = dtParametro.Rows(i)("Tara"),
                        .ExistAntU = dtParametro.Rows(i)("ExistAntU"),
                        .ExistAnt = dtParametro.Rows(i)("ExistAnt"),
                        .CantidadU = dtParametro.Rows(i)("CantidadU"),
                        .CantidadA = dtParametro.Rows(i)("CantidadA"),
                        .CantidadUA = dtParametro.Rows(i)("CantidadUA"),
                        .TotalItem = dtParametro.Rows(i)("TotalItem"),
                        .Costo = dtParametro.Rows(i)("Costo"),
                        .Precio = dtParametro.Rows(i)("Precio"),
                        .Descto = dtParametro.Rows(i)("Descto"),
                        .NroUnicoL = dtParametro.Rows(i)("NroUnicoL"),
                        .NroLote = dtParametro.Rows(i)("NroLote"),
                        .FechaE = dtParametro.Rows(i)("FechaE"),
                        .FechaL = dtParametro.Rows(i)("FechaL"),
                        .FechaV = dtParametro.Rows(i)("FechaV"),
                        .EsServ = dtParametro.Rows(i)("EsServ"),
                        .EsUnid = dtParametro.Rows(i)("EsUnid"),
                        .EsFreeP = dtParametro.Rows(i)("EsFreeP"),
                        .EsPesa = dtParametro.Rows(i)("EsPesa"),
                        .EsExento = dtParametro.Rows(i)("EsExento"),
                        .UsaServ = dtParametro.Rows(i)("UsaServ"),
                        .DEsLote = dtParametro.Rows(i)("DEsLote"),
                        .DEsSeri = dtParametro.Rows(i)("DEsSeri"),
                        .DEsComp = dtParametro.Rows(i)("DEsComp"),
                        .NumeroE = dtParametro.Rows(i)("NumeroE"),
                        .CodSucu = dtParametro.Rows(i)("CodSucu"),
                        .MtoTax = dtParametro.Rows(i)("MtoTax"),
                        .PriceO = dtParametro.Rows(i)("PriceO"),
                        .MtoTaxO = dtParametro.Rows(i)("MtoTaxO"),
                        .TipoPVP = dtParametro.Rows(i)("TipoPVP")
                    }
                    parame.Add(detalle)
                Next
                Dim reader As StreamReader = Nothing
                Dim strJson As String = ""
                Dim json As String = JsonConvert.SerializeObject(parame)
                ' The lines go to their own endpoint, so the headers and the lines for one range
                ' travel in two separate requests.
                Dim engineURL As String = varUrl + "SaitemfacWs"
                Dim encoding As New UTF8Encoding()
                Dim byteArray() As Byte = encoding.GetBytes(json)

                Dim request As HttpWebRequest = HttpWebRequest.Create(engineURL)
                request.Method = "POST"
                request.KeepAlive = True
                ' This timeout is ten times the header upload's: 10,000,000 ms is 10,000 s, about
                ' 2.8 hours.
                request.Timeout = 10000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = byteArray.Length

                Dim newStream As Stream = request.GetRequestStream()
                newStream.Write(byteArray, 0, byteArray.Length)
                newStream.Close()

                Dim response = CType(request.GetResponse(), HttpWebResponse)
                reader = New StreamReader(response.GetResponseStream())
                strJson = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Dim lo As JObject = JObject.Parse(strJson)

                ' The success code is checked the same way as for the headers, with a distinct log
                ' text that tells the two uploads apart.
                If lo("success") = "COD_000" Then
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: UPLOAD SAITEMFAC' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(lo("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If

            Catch ex As Exception
                ' Any failure from the mapping, the request or the JSON parsing is logged here
                ' with its quotes doubled.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        Else
            ' No request is sent when the range has no lines.
            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: SIN ITEMS FACTURAS POR ACTUALIZAR','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        End If
        ' This runs after whichever of the three log writes happened.
        dataRefresh()

    End Sub

End Class
