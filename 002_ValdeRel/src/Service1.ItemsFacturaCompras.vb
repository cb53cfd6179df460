' Queued purchase-invoice line rows and purchase headers are drained from two staging tables in
' the database reached through CadenaConexSuc and pushed to a web service, one batch of at most
' 1000 rows per call. Each method maps its rows to a details object stamped with LicSucursal,
' serializes the list to JSON and POSTs it to varUrl plus an endpoint name. It then parses the
' JSON reply. Only a "COD_000" success code deletes the sent rows; any other outcome leaves them
' queued for the next call and writes a line to RalbeNia_Log through CadenaConex.
Imports Newtonsoft.Json.Linq

Partial Public Class Service1

#Region "Sincronizaciones"

#Region "Upload"

    ''' <summary>
    ''' Sends one batch of queued invoice lines to SaitemfacWs. Rows are read through
    ''' CadenaConexSuc, while results go to RalbeNia_Log through CadenaConex.
    ''' </summary>
    Private Sub Upload_Saitemfac(ByVal CadenaConexSuc As String)
        Dim DatosJson As String = ""
        Try
            Dim CadSql As String = ""
            ' The oldest rows by Id go first, and TOP 1000 caps each batch, so a backlog of 2500
            ' rows needs three calls. SQL IsNull already fills most text columns, and CodUbic
            ' falls back to '01', so a NULL location arrives here as "01", not as the empty string
            ' the mapping below would give. Style 20 in CONVERT turns the dates into text shaped
            ' like yyyy-mm-dd hh:mi:ss before they reach .NET.
            CadSql = "SELECT TOP 1000 Id,TipoFac,NumeroD,isNull(OTipo,'') as OTipo,IsNull(ONumero,'') as ONumero,NroLinea,NroLineaC,CodItem,IsNull(CodUbic,'01') as CodUbic,IsNull(CodMeca,'') As CodMeca,IsNull(CodVend,'') As CodVend,IsNull(Descrip1,'') As Descrip1,IsNull(Descrip2,'') As Descrip2,IsNull(Descrip3,'') As Descrip3,IsNull(Descrip4,'') As Descrip4,IsNull(Descrip5,'') As Descrip5,IsNull(Descrip6,'') As Descrip6,IsNull(Descrip7,'') As Descrip7,IsNull(Descrip8,'') As Descrip8,IsNull(Descrip9,'') As Descrip9,IsNull(Descrip10,'') As Descrip10,IsNull(Refere,'') As Refere,Signo,CantMayor,Cantidad,CantidadO,Tara,ExistAntU,ExistAnt,CantidadU,CantidadA,CantidadUA,TotalItem,Costo,Precio,Descto,NroUnicoL,IsNull(NroLote,'') As NroLote,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(CONVERT(varchar,FechaL,20),'') as FechaL,IsNull(CONVERT(varchar,FechaV,20),'') as FechaV,EsServ,EsUnid,EsFreeP,EsPesa,EsExento,UsaServ,DEsLote,DEsSeri,DEsComp,IsNull(NumeroE,'') As NumeroE,IsNull(CodSucu,'') As CodSucu,MtoTax,PriceO,IsNull(MtoTaxO,MtoTax) As MtoTaxO ,IsNull(TipoPVP,1) As TipoPVP ,Evento FROM DsDashSaItemFac order by Id ASC"
            Dim datostabla As New DataTable
            datostabla = BaseDatos.HacerQuery(CadSql, CadenaConexSuc)
            ' With an empty queue nothing is sent and nothing is logged.
            If datostabla.Rows.Count > 0 Then
                Dim datoenv As New List(Of SaitemfacDetails)
                For i As Integer = 0 To datostabla.Rows.Count - 1
                    ' Serial is the same LicSucursal value on every row. Text columns that SQL
                    ' does not wrap in IsNull, such as CodItem, rely on the IsDBNull check here to
                    ' become "". Numeric and flag columns are assigned straight from the row, so a
                    ' NULL in any of them raises an exception and the whole batch is only logged.
                    datoenv.Add(New SaitemfacDetails With {
                    .Serial = LicSucursal,
                    .TipoFac = datostabla.Rows(i)("TipoFac"),
                    .NumeroD = datostabla.Rows(i)("NumeroD"),
                    .OTipo = IIf(IsDBNull(datostabla.Rows(i)("OTipo")), "", datostabla.Rows(i)("OTipo")),
                    .ONumero = IIf(IsDBNull(datostabla.Rows(i)("ONumero")), "", datostabla.Rows(i)("ONumero")),
                    .NroLinea = datostabla.Rows(i)("NroLinea"),
                    .NroLineaC = datostabla.Rows(i)("NroLineaC"),
                    .CodItem = IIf(IsDBNull(datostabla.Rows(i)("CodItem")), "", datostabla.Rows(i)("CodItem")),
                    .CodUbic = IIf(IsDBNull(datostabla.Rows(i)("CodUbic")), "", datostabla.Rows(i)("CodUbic")),
                    .CodMeca = IIf(IsDBNull(datostabla.Rows(i)("CodMeca")), "", datostabla.Rows(i)("CodMeca")),
                    .CodVend = IIf(IsDBNull(datostabla.Rows(i)("CodVend")), "", datostabla.Rows(i)("CodVend")),
                    .Descrip1 = IIf(IsDBNull(datostabla.Rows(i)("Descrip1")), "", datostabla.Rows(i)("Descrip1")),
                    .Descrip2 = IIf(IsDBNull(datostabla.Rows(i)("Descrip2")), "", datostabla.Rows(i)("Descrip2")),
                    .Descrip3 = IIf(IsDBNull(datostabla.Rows(i)("Descrip3")), "", datostabla.Rows(i)("Descrip3")),
                    .Descrip4 = IIf(IsDBNull(datostabla.Rows(i)("Descrip4")), "", datostabla.Rows(i)("Descrip4")),
                    .Descrip5 = IIf(IsDBNull(datostabla.Rows(i)("Descrip5")), "", datostabla.Rows(i)("Descrip5")),
                    .Descrip6 = IIf(IsDBNull(datostabla.Rows(i)("Descrip6")), "", datostabla.Rows(i)("Descrip6")),
                    .Descrip7 = IIf(IsDBNull(datostabla.Rows(i)("Descrip7")), "", datostabla.Rows(i)("Descrip7")),
                    .Descrip8 = IIf(IsDBNull(datostabla.Rows(i)("Descrip8")), "", datostabla.Rows(i)("Descrip8")),
                    .Descrip9 = IIf(IsDBNull(datostabla.Rows(i)("Descrip9")), "", datostabla.Rows(i)("Descrip9")),
                    .Descrip10 = IIf(IsDBNull(datostabla.Rows(i)("Descrip10")), "", datostabla.Rows(i)("Descrip10")),
                    .Refere = IIf(IsDBNull(datostabla.Rows(i)("Refere")), "", datostabla.Rows(i)("Refere")),
                    .Signo = datostabla.Rows(i)("Signo"),
                    .CantMayor = datostabla.Rows(i)("CantMayor"),
                    .Cantidad = datostabla.Rows(i)("Cantidad"),
                    .CantidadO = datostabla.Rows(i)("CantidadO"),
                    .Tara = datostabla.Rows(i)("Tara"),
                    .ExistAntU = datostabla.Rows(i)("ExistAntU"),
                    .ExistAnt = datostabla.Rows(i)("ExistAnt"),
                    .CantidadU = datostabla.Rows(i)("CantidadU"),
                    .CantidadA = datostabla.Rows(i)("CantidadA"),
                    .CantidadUA = datostabla.Rows(i)("CantidadUA"),
                    .TotalItem = datostabla.Rows(i)("TotalItem"),
                    .Costo = datostabla.Rows(i)("Costo"),
                    .Precio = datostabla.Rows(i)("Precio"),
                    .Descto = datostabla.Rows(i)("Descto"),
                    .NroUnicoL = datostabla.Rows(i)("NroUnicoL"),
                    .NroLote = IIf(IsDBNull(datostabla.Rows(i)("NroLote")), "", datostabla.Rows(i)("NroLote")),
                    .FechaE = IIf(IsDBNull(datostabla.Rows(i)("FechaE")), "", datostabla.Rows(i)("FechaE")),
                    .FechaL = IIf(IsDBNull(datostabla.Rows(i)("FechaL")), "", datostabla.Rows(i)("FechaL")),
                    .FechaV = IIf(IsDBNull(datostabla.Rows(i)("FechaV")), "", datostabla.Rows(i)("FechaV")),
                    .EsServ = datostabla.Rows(i)("EsServ"),
                    .EsUnid = datostabla.Rows(i)("EsUnid"),
                    .EsFreeP = datostabla.Rows(i)("EsFreeP"),
                    .EsPesa = datostabla.Rows(i)("EsPesa"),
                    .EsExento = datostabla.Rows(i)("EsExento"),
                    .UsaServ = datostabla.Rows(i)("UsaServ"),
                    .DEsLote = datostabla.Rows(i)("DEsLote"),
                    .DEsSeri = datostabla.Rows(i)("DEsSeri"),
                    .DEsComp = datostabla.Rows(i)("DEsComp"),
                    .NumeroE = IIf(IsDBNull(datostabla.Rows(i)("NumeroE")), "", datostabla.Rows(i)("NumeroE")),
                    .CodSucu = IIf(IsDBNull(datostabla.Rows(i)("CodSucu")), "", datostabla.Rows(i)("CodSucu")),
                    .MtoTax = datostabla.Rows(i)("MtoTax"),
                    .PriceO = datostabla.Rows(i)("PriceO"),
                    .MtoTaxO = datostabla.Rows(i)("MtoTaxO"),
                    .TipoPVP = datostabla.Rows(i)("TipoPVP"),
                    .Evento = datostabla.Rows(i)("Evento")
                    })
                Next

                Dim objReader As IO.StreamReader = Nothing
                Dim Datos As String = ""

                ' The whole batch goes out as a single JSON array, so the service accepts or
                ' rejects all rows together.
                DatosJson = Newtonsoft.Json.JsonConvert.SerializeObject(datoenv)
                Dim serviceUrl As String = varUrl & "SaitemfacWs"

                Dim encoding As New System.Text.UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(DatosJson)
                Dim request As Net.HttpWebRequest = Net.WebRequest.Create(serviceUrl)
                request.Method = "POST"
                request.KeepAlive = True
                ' HttpWebRequest.Timeout is in milliseconds, so a large batch may take up to about
                ' 16.7 minutes before the call gives up.
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                ' ContentLength must equal the UTF-8 byte count, not the character count, because
                ' accented characters in the descriptions take two bytes each.
                request.ContentLength = postByteArray.Length

                Dim requestStream As IO.Stream = request.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()

                ' A non-success HTTP status makes GetResponse throw, which sends control to the
                ' Catch block, so the rows stay queued.
                Dim response As Net.HttpWebResponse = request.GetResponse()
                objReader = New IO.StreamReader(response.GetResponseStream())
                Datos = objReader.ReadToEnd()
                objReader.Close()
                response.Close()

                ' The reply must be a JSON object; a body that does not parse also lands in the
                ' Catch block.
                Dim o As JObject = JObject.Parse(Datos)
                If o("success") = "COD_000" Then
                    For i As Integer = 0 To datostabla.Rows.Count - 1
                        ' Rows are deleted one by one by the Id read in this same batch, so rows
                        ' queued after the SELECT are untouched. If one delete throws, the earlier
                        ' ones stay deleted and the remaining rows are sent again on the next
                        ' call.
                        BaseDatos.NonQuery("DELETE DsDashSaItemFac WHERE Id='" & datostabla.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    ' A success entry records the license value and the table name. The timestamp
                    ' is inserted as day-first text.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD SAITEMFAC' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' The service's mensaje text is logged with each apostrophe doubled, so a
                    ' message like can't becomes can''t and stays inside the SQL string literal.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & o("mensaje").ToString().Replace("'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            End If
        Catch ex As Exception
            ' Every exception in this method is caught, including failures of the staging query
            ' and of row mapping. The message goes both to RegistrarLog and to the central log
            ' table.
            RegistrarLog(ex.Message.ToString)
            Dim CadSql As String = "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')"
            BaseDatos.HacerQuery(CadSql, CadenaConex)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same batch upload for the purchase header staging table, posting to SacompWs.
    ''' Unlike the line-item upload, the query and row mapping run outside the Try, so an error in
    ''' them propagates to the caller and nothing is logged here.
    ''' </summary>
    Private Sub Upload_Sacomp(ByVal CadenaConexSuc As String)
        Dim datostabla As New DataTable
        ' Text columns are wrapped in IsNull in SQL because the mapping below assigns them without
        ' IsDBNull checks. The only exception is Factor, which the mapping turns from NULL into 1.
        ' FechaE is converted to text with style 20.
        datostabla = BaseDatos.HacerQuery("SELECT TOP 1000 Id,TipoCom,NumeroD,CodProv,NroUnico,IsNull(NroCtrol,'') as NroCtrol,IsNull(CodEsta,'') as CodEsta,IsNull(CodUsua,'') as CodUsua,Signo,Factor,CodUbic,IsNull(Descrip,'') as Descrip,IsNull(Direc1,'') as Direc1,IsNull(Direc2,'') as Direc2,IsNull(Telef,'') as Telef,IsNull(ID3,'') as ID3,Monto,MtoTax,Fletes,TGravable,TExento,DesctoP,RetenIVA,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,MtoTotal,Contado,Credito,Descto1,Descto2,TotalPrd,TotalSrv,Evento FROM DsDashSaComp order by Id ASC", CadenaConexSuc)
        If datostabla.Rows.Count > 0 Then
            Dim datoenv As New List(Of SacompDetails)
            For i As Integer = 0 To datostabla.Rows.Count - 1
                datoenv.Add(New SacompDetails With {
                    .Serial = LicSucursal,
                    .Tipocom = datostabla.Rows(i)("TipoCom"),
                    .Numerod = datostabla.Rows(i)("NumeroD"),
                    .Codprov = datostabla.Rows(i)("CodProv"),
                    .Nrounico = datostabla.Rows(i)("NroUnico"),
                    .Nroctrol = datostabla.Rows(i)("NroCtrol"),
                    .CodEsta = datostabla.Rows(i)("CodEsta"),
                    .CodUsua = datostabla.Rows(i)("CodUsua"),
                    .Signo = datostabla.Rows(i)("Signo"),
                    .Factor = IIf(IsDBNull(datostabla.Rows(i)("Factor")), 1, datostabla.Rows(i)("Factor")),
                    .Codubic = datostabla.Rows(i)("CodUbic"),
                    .Descrip = datostabla.Rows(i)("Descrip"),
                    .Direc1 = datostabla.Rows(i)("Direc1"),
                    .Direc2 = datostabla.Rows(i)("Direc2"),
                    .Telef = datostabla.Rows(i)("Telef"),
                    .Id3 = datostabla.Rows(i)("ID3"),
                    .Monto = datostabla.Rows(i)("Monto"),
                    .Mtotax = datostabla.Rows(i)("MtoTax"),
                    .Fletes = datostabla.Rows(i)("Fletes"),
                    .Tgravable = datostabla.Rows(i)("TGravable"),
                    .Texento = datostabla.Rows(i)("TExento"),
                    .Desctop = datostabla.Rows(i)("DesctoP"),
                    .Reteniva = datostabla.Rows(i)("RetenIVA"),
                    .Fechae = datostabla.Rows(i)("FechaE"),
                    .Mtototal = datostabla.Rows(i)("MtoTotal"),
                    .Contado = datostabla.Rows(i)("Contado"),
                    .Credito = datostabla.Rows(i)("Credito"),
                    .Descto1 = datostabla.Rows(i)("Descto1"),
                    .Descto2 = datostabla.Rows(i)("Descto2"),
                    .Totalprd = datostabla.Rows(i)("TotalPrd"),
                    .Totalsrv = datostabla.Rows(i)("TotalSrv"),
                    .Evento = datostabla.Rows(i)("Evento")
                })
            Next

            Dim objReader As IO.StreamReader = Nothing
            Dim Datos As String = ""

            ' The whole batch goes out as one JSON array, so a reply applies to every row in it.
            Dim DatosJson = Newtonsoft.Json.JsonConvert.SerializeObject(datoenv)
            ' No Timeout is set on this request, so the HttpWebRequest default applies instead of
            ' the long timeout used for line items.
            Try
                Dim serviceUrl As String = varUrl & "SacompWs"

                Dim encoding As New System.Text.UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(DatosJson)
                Dim request As Net.HttpWebRequest = Net.WebRequest.Create(serviceUrl)
                request.Method = "POST"
                request.KeepAlive = True
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = postByteArray.Length

                Dim requestStream As IO.Stream = request.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()

                Dim response As Net.HttpWebResponse = request.GetResponse()
                objReader = New IO.StreamReader(response.GetResponseStream())
                Datos = objReader.ReadToEnd()
                objReader.Close()
                response.Close()

                Dim o As JObject = JObject.Parse(Datos)
                ' Only the exact code "COD_000" counts as success. Any other code leaves every row
                ' in DsDashSaComp for the next call.
                If o("success") = "COD_000" Then
                    For i As Integer = 0 To datostabla.Rows.Count - 1
                        ' Deletes by the Ids read in this batch. A delete that throws is caught
                        ' below, leaving the rest of the batch queued for resending.
                        BaseDatos.NonQuery("DELETE DsDashSaComp WHERE Id='" & datostabla.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD SACOMP' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' The mensaje value from the reply is logged with apostrophes doubled so the
                    ' INSERT literal stays intact.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & o("mensaje").ToString().Replace("'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' Network, HTTP-status, JSON and delete failures are logged only to RalbeNia_Log,
                ' not through RegistrarLog.
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub


#End Region


#End Region

End Class
