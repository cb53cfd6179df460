' Copies purchase documents (SACOMP headers) and their line items (SAITEMCOM) for the date range
' picked on the form from a branch database to a web service. Each routine queries with the branch
' connection string, maps every row into a DTO list, serialises the list to JSON and POSTs it. It
' then writes a result line into RalbeNia_Log through CadenaConex, not the branch connection. The
' two routines share no state and can run in either order. Each ends with dataRefresh so the form
' shows the new log entries.
Imports System.Text
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class frmPrincipal

    ''' <summary>
    ''' UPLOAD MANUAL SACOMP
    ''' </summary>
    Private Sub Upload_Sacomp(CadenaConexSuc As String)
        ' FechaMysql must return dates in yyyy-MM-dd form, because the query compares them as text
        ' against Format(FechaE,'yyyy-MM-dd'). Zero-padded year-month-day strings sort in date
        ' order, and BETWEEN includes both end days.
        Dim FechaI As String = FechaMysql(dtpInicio.Text)
        Dim FechaF As String = FechaMysql(dtpFin.Text)
        Dim TablaFactura As New DataTable
        ' Nullable text columns are turned into '' by IsNull in SQL, so those fields can be
        ' assigned to the DTO without DBNull checks. FechaE is already formatted as yyyy-MM-dd
        ' text. Ordering by NroUnico sends headers in ascending order of that column.
        TablaFactura = HacerQuery("SELECT TipoCom,NumeroD,CodProv,NroUnico,IsNull(NroCtrol,'') as NroCtrol,IsNull(CodEsta,'') as CodEsta,IsNull(CodUsua,'') as CodUsua,Signo,Factor,CodUbic,IsNull(Descrip,'') as Descrip,IsNull(Direc1,'') as Direc1,IsNull(Direc2,'') as Direc2,IsNull(Telef,'') as Telef,IsNull(ID3,'') as ID3,Monto,MtoTax,Fletes,TGravable,TExento,DesctoP,RetenIVA,Format(FechaE,'yyyy-MM-dd') as FechaE,MtoTotal,Contado,Credito,Descto1,Descto2,TotalPrd,TotalSrv FROM SACOMP WHERE TipoCom IN ('H','I','J','K','L','M','S') AND Format(FechaE,'yyyy-MM-dd') Between '" + FechaI + "' AND '" + FechaF + "' order by NroUnico ASC", CadenaConexSuc)
        If TablaFactura.Rows.Count > 0 Then
            ' Cantidad is the last row index: with 3 rows it is 2, and the loop runs f = 0, 1, 2,
            ' covering every row once.
            Dim Cantidad As Integer = TablaFactura.Rows.Count - 1
            Dim Lista2 As New List(Of SacompDetails)
            'CON DESCUENTO
            For f As Integer = 0 To Cantidad
                ' Each DTO carries LicSucursal as Serial, so the receiver can tell which branch
                ' sent it. Factor is the only column here that is defaulted, to 1 when it is NULL.
                ' Any other NULL numeric column fails the implicit conversion. This loop sits
                ' outside the Try, so such an exception leaves the method before dataRefresh runs.
                Lista2.Add(New SacompDetails With {.Serial = LicSucursal, .Tipocom = TablaFactura.Rows(f)("TipoCom"), .Numerod = TablaFactura.Rows(f)("NumeroD"), .Codprov = TablaFactura.Rows(f)("CodProv"), .Nrounico = TablaFactura.Rows(f)("NroUnico"),
                                           .Nroctrol = TablaFactura.Rows(f)("NroCtrol"), .CodEsta = TablaFactura.Rows(f)("CodEsta"), .CodUsua = TablaFactura.Rows(f)("CodUsua"), .Signo = TablaFactura.Rows(f)("Signo"), .Factor = IIf(IsDBNull(TablaFactura.Rows(f)("Factor")), 1, TablaFactura.Rows(f)("Factor")),
                                           .Codubic = TablaFactura.Rows(f)("CodUbic"), .Descrip = TablaFactura.Rows(f)("Descrip"), .Direc1 = TablaFactura.Rows(f)("Direc1"), .Direc2 = TablaFactura.Rows(f)("Direc2"), .Telef = TablaFactura.Rows(f)("Telef"),
                                           .Id3 = TablaFactura.Rows(f)("ID3"), .Monto = TablaFactura.Rows(f)("Monto"), .Mtotax = TablaFactura.Rows(f)("MtoTax"), .Fletes = TablaFactura.Rows(f)("Fletes"), .Tgravable = TablaFactura.Rows(f)("TGravable"),
                                           .Texento = TablaFactura.Rows(f)("TExento"), .Desctop = TablaFactura.Rows(f)("DesctoP"), .Reteniva = TablaFactura.Rows(f)("RetenIVA"), .Fechae = TablaFactura.Rows(f)("FechaE"), .Mtototal = TablaFactura.Rows(f)("MtoTotal"),
                                           .Contado = TablaFactura.Rows(f)("Contado"), .Credito = TablaFactura.Rows(f)("Credito"), .Descto1 = TablaFactura.Rows(f)("Descto1"), .Descto2 = TablaFactura.Rows(f)("Descto2"), .Totalprd = TablaFactura.Rows(f)("TotalPrd"), .Totalsrv = TablaFactura.Rows(f)("TotalSrv")})
            Next
            Dim readText2 As StreamReader = Nothing
            Dim jsonText2 As String = ""
            ' The whole date range goes out in one request as a single JSON array.
            Dim json2 As String = JsonConvert.SerializeObject(Lista2)
            Try
                'CON DESCUENTO
                Dim Url As String = varUrl & "SacompWs"
                Dim encoding As New UTF8Encoding
                ' ContentLength must be the byte count, not the character count. For example,
                ' "Peña" is 4 characters but 5 UTF-8 bytes, so a length taken from the string
                ' would cut the body short.
                Dim byte1 As Byte() = encoding.GetBytes(json2)
                Dim request2 As HttpWebRequest = WebRequest.Create(Url)
                request2.Method = "POST"
                request2.KeepAlive = True
                request2.ContentType = "application/json"
                request2.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request2.ContentLength = byte1.Length
                ' The request body has to be written and closed before GetResponse is called,
                ' because that call sends the request.
                Dim newStream As Stream = request2.GetRequestStream
                newStream.Write(byte1, 0, byte1.Length)
                newStream.Close()
                ' GetResponse throws a WebException for non-success HTTP statuses and network
                ' failures. The Catch below logs those, so no success entry is written.
                Dim respuesta2 As HttpWebResponse = request2.GetResponse
                readText2 = New StreamReader(respuesta2.GetResponseStream())
                jsonText2 = readText2.ReadToEnd
                readText2.Close()
                respuesta2.Close()
                ' A body that is not JSON throws here and is logged by the Catch.
                Dim jsonResponse2 As JObject = JObject.Parse(jsonText2)
                ' "COD_000" in the success field is treated as acceptance. Any other value is
                ' treated as a rejection described by the mensaje field.
                If jsonResponse2("success") = "COD_000" Then
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: UPLOAD SACOMP' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' Single quotes are doubled so the service message stays inside the SQL string
                    ' literal. If the response has no mensaje, the indexer yields Nothing,
                    ' ToString throws, and the Catch logs that exception message instead.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & jsonResponse2("mensaje").ToString().Replace("'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' Every failure from serialisation through response parsing ends as one log row
                ' holding the exception message, with quotes doubled for the same reason.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        Else
            ' An empty range sends no request, so nothing is posted when there is nothing to send.
            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: SIN COMPRAS POR ACTUALIZAR','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        End If
        ' Reached after success, rejection, a caught failure or an empty range, so the log view
        ' updates in each of those cases.
        dataRefresh()
    End Sub


    ''' <summary>
    ''' UPLOAD MANUAL SAITEMCOM
    ''' </summary>
    Private Sub Upload_Saitemcom(CadenaConexSuc As String)
        Dim FechaI As String = FechaMysql(dtpInicio.Text)
        Dim FechaF As String = FechaMysql(dtpFin.Text)
        ' The item query uses the same seven TipoCom codes and the same date filter as the header
        ' upload. FechaE, FechaL and FechaV come back from CONVERT style 20 as 'yyyy-mm-dd
        ' hh:mi:ss' text, or '' when NULL. Rows are sorted by FechaE rather than by a unique
        ' number.
        Dim TablaItemFactura As New DataTable
        'CON DESCUENTO
        TablaItemFactura = HacerQuery("SELECT TipoCom,NumeroD,CodProv,OTipo,ONumero,NroLinea,NroLineaC,CodItem,CodUbic,Descrip1,Descrip2,Descrip3,Descrip4,Descrip5,Descrip6,Descrip7,Descrip8,Descrip9,Descrip10,Refere,Signo,Cantidad,CantidadO,Tara,ExistAntU,ExistAnt,CantidadU,CantidadA,CantidadUA,Costo,MtoTax,TotalItem,Precio1,Precio2,Precio3,Precio,Descto,NroUnicoL,NroLote,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(CONVERT(varchar,FechaL,20),'') as FechaL,IsNull(CONVERT(varchar,FechaV,20),'') as FechaV,EsServ,EsUnid,EsFreeP,EsPesa,EsExento,UsaServ,DEsLote,DEsSeri,CodSucu FROM SAITEMCOM WHERE TipoCom IN ('H','I','J','K','L','M','S') AND Format(FechaE,'yyyy-MM-dd') Between '" + FechaI + "' AND '" + FechaF + "' order by FechaE ", CadenaConexSuc)
        ' Unlike Upload_Sacomp, the Try here also wraps the row mapping. A conversion error on a
        ' NULL numeric column is therefore logged and dataRefresh still runs.
        If TablaItemFactura.Rows.Count > 0 Then
            Try
                Dim Cantidad As Integer = TablaItemFactura.Rows.Count - 1
                Dim Lista2 As New List(Of SaitemcomDetails)
                'CON DESCUENTO
                For f As Integer = 0 To Cantidad
                    ' Nullable text fields are defaulted to "" with IIf(IsDBNull(...)). IIf
                    ' evaluates both branches, which is harmless here because reading a DBNull
                    ' cell does not throw. The numeric and flag columns (Cantidad, Costo, EsServ
                    ' and the like) are assigned without a NULL check.
                    Lista2.Add(New SaitemcomDetails With {.Serial = LicSucursal, .TipoCom = TablaItemFactura.Rows(f)("TipoCom"), .NumeroD = TablaItemFactura.Rows(f)("NumeroD"), .Codprov = TablaItemFactura.Rows(f)("CodProv"), .OTipo = IIf(IsDBNull(TablaItemFactura.Rows(f)("OTipo")), "", TablaItemFactura.Rows(f)("OTipo")),
                                               .ONumero = IIf(IsDBNull(TablaItemFactura.Rows(f)("ONumero")), "", TablaItemFactura.Rows(f)("ONumero")), .NroLinea = TablaItemFactura.Rows(f)("NroLinea"), .NroLineaC = TablaItemFactura.Rows(f)("NroLineaC"), .CodItem = IIf(IsDBNull(TablaItemFactura.Rows(f)("CodItem")), "", TablaItemFactura.Rows(f)("CodItem")), .CodUbic = IIf(IsDBNull(TablaItemFactura.Rows(f)("CodUbic")), "", TablaItemFactura.Rows(f)("CodUbic")),
                                               .Descrip1 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip1")), "", TablaItemFactura.Rows(f)("Descrip1")), .Descrip2 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip2")), "", TablaItemFactura.Rows(f)("Descrip2")), .Descrip3 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip3")), "", TablaItemFactura.Rows(f)("Descrip3")), .Descrip4 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip4")), "", TablaItemFactura.Rows(f)("Descrip4")), .Descrip5 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip5")), "", TablaItemFactura.Rows(f)("Descrip5")), .Descrip6 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip6")), "", TablaItemFactura.Rows(f)("Descrip6")),
                                               .Descrip7 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip7")), "", TablaItemFactura.Rows(f)("Descrip7")), .Descrip8 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip8")), "", TablaItemFactura.Rows(f)("Descrip8")), .Descrip9 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip9")), "", TablaItemFactura.Rows(f)("Descrip9")), .Descrip10 = IIf(IsDBNull(TablaItemFactura.Rows(f)("Descrip10")), "", TablaItemFactura.Rows(f)("Descrip10")), .Refere = IIf(IsDBNull(TablaItemFactura.Rows(f)("Refere")), "", TablaItemFactura.Rows(f)("Refere")), .Signo = TablaItemFactura.Rows(f)("Signo"),
                                               .Cantidad = TablaItemFactura.Rows(f)("Cantidad"), .CantidadO = TablaItemFactura.Rows(f)("CantidadO"), .Tara = TablaItemFactura.Rows(f)("Tara"), .ExistAntU = TablaItemFactura.Rows(f)("ExistAntU"), .ExistAnt = TablaItemFactura.Rows(f)("ExistAnt"), .CantidadU = TablaItemFactura.Rows(f)("CantidadU"), .CantidadA = TablaItemFactura.Rows(f)("CantidadA"), .CantidadUA = TablaItemFactura.Rows(f)("CantidadUA"), .Costo = TablaItemFactura.Rows(f)("Costo"),
                                               .MtoTax = TablaItemFactura.Rows(f)("MtoTax"), .TotalItem = TablaItemFactura.Rows(f)("TotalItem"), .Precio1 = TablaItemFactura.Rows(f)("Precio1"), .Precio2 = TablaItemFactura.Rows(f)("Precio2"), .Precio3 = TablaItemFactura.Rows(f)("Precio3"), .Precio = TablaItemFactura.Rows(f)("Precio"), .Descto = TablaItemFactura.Rows(f)("Descto"), .NroUnicoL = TablaItemFactura.Rows(f)("NroUnicoL"), .NroLote = IIf(IsDBNull(TablaItemFactura.Rows(f)("NroLote")), "", TablaItemFactura.Rows(f)("NroLote")),
                                               .FechaE = IIf(IsDBNull(TablaItemFactura.Rows(f)("FechaE")), "", TablaItemFactura.Rows(f)("FechaE")), .FechaL = IIf(IsDBNull(TablaItemFactura.Rows(f)("FechaL")), "", TablaItemFactura.Rows(f)("FechaL")), .FechaV = IIf(IsDBNull(TablaItemFactura.Rows(f)("FechaV")), "", TablaItemFactura.Rows(f)("FechaV")), .EsServ = TablaItemFactura.Rows(f)("EsServ"), .EsUnid = TablaItemFactura.Rows(f)("EsUnid"), .EsFreeP = TablaItemFactura.Rows(f)("EsFreeP"), .EsPesa = TablaItemFactura.Rows(f)("EsPesa"), .EsExento = TablaItemFactura.Rows(f)("EsExento"), .UsaServ = TablaItemFactura.Rows(f)("UsaServ"), .DEsLote = TablaItemFactura.Rows(f)("DEsLote"), .DEsSeri = TablaItemFactura.Rows(f)("DEsSeri"), .CodSucu = IIf(IsDBNull(TablaItemFactura.Rows(f)("CodSucu")), "", TablaItemFactura.Rows(f)("CodSucu"))})
                Next
                Dim readText2 As StreamReader = Nothing
                Dim jsonText2 As String = ""
                ' All item rows for the range go in one POST to the SaitemcomWs endpoint, built
                ' from the same varUrl base as the header upload.
                Dim json2 As String = JsonConvert.SerializeObject(Lista2)
                'CON DESCUENTO
                Dim Url As String = varUrl & "SaitemcomWs"
                Dim encoding As New UTF8Encoding
                ' The body is encoded once, and its byte length is used for ContentLength, as in
                ' the header upload.
                Dim byte1 As Byte() = encoding.GetBytes(json2)
                Dim request2 As HttpWebRequest = WebRequest.Create(Url)
                request2.Method = "POST"
                request2.KeepAlive = True
                request2.ContentType = "application/json"
                request2.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request2.ContentLength = byte1.Length
                Dim newStream As Stream = request2.GetRequestStream
                newStream.Write(byte1, 0, byte1.Length)
                newStream.Close()
                ' HTTP error statuses raise a WebException here, which skips the success and
                ' rejection branches and goes to the Catch.
                Dim respuesta2 As HttpWebResponse = request2.GetResponse
                readText2 = New StreamReader(respuesta2.GetResponseStream())
                jsonText2 = readText2.ReadToEnd
                readText2.Close()
                respuesta2.Close()
                Dim jsonResponse2 As JObject = JObject.Parse(jsonText2)
                ' Only COD_000 counts as accepted. Any other success value logs the service's
                ' mensaje text instead of the branch tag.
                If jsonResponse2("success") = "COD_000" Then
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: UPLOAD SAITEMCOM' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' Quotes are doubled to keep the SQL literal intact. A missing mensaje makes
                    ' ToString throw, and that exception is what gets logged.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & jsonResponse2("mensaje").ToString().Replace("'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' The log timestamp uses dd/MM/yyyy HH:mm:ss, the same format as every other entry
                ' in this class.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        Else
            ' Tagged with LicSucursal so entries from different branches can be told apart in the
            ' shared log.
            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | MANUAL: SIN ITEMS COMPRAS POR ACTUALIZAR','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        End If
        ' Runs on every path here, because all exceptions after the row count check are caught
        ' above.
        dataRefresh()
    End Sub
End Class
