' Uploads pending product and invoice-header rows from a branch database to a remote web service,
' then removes the rows the service accepted. Each routine reads at most 1000 rows, lowest Id
' first, from a staging table over CadenaConexSuc. It tags every row with LicSucursal, serializes
' the batch as one JSON array and POSTs it to varUrl plus an endpoint name. Only a "COD_000" reply
' deletes the sent rows by Id, so anything else leaves them to be sent again on a later call.
' Outcomes are written to RalbeNia_Log through CadenaConex, which is a separate connection string
' from the branch one.
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports System.Text

Partial Public Class Service1

#Region "UPLOADS (SUBIR DATA)"

    ''' <summary>
    ''' Sends one product batch; when the staging table is empty, nothing is sent or logged.
    ''' </summary>
    Private Sub Upload_Saprod(CadenaConexSuc As String)
        ' Id is read only so accepted rows can be deleted afterwards; it is not copied into the
        ' payload.
        Dim DTable As DataTable = BaseDatos.HacerQuery("SELECT TOP 1000 Id,CodProd,Descrip,CodInst,Activo,Descrip2,Descrip3,Refere,Marca,Unidad,UndEmpaq,CantEmpaq,Precio1,Precio2,Precio3,PrecioU,PrecioU2,PrecioU3,CostAct,CostPro,CostAnt,Existen,ExUnidad,Compro,Pedido,Minimo,Maximo,Tara,DEsComp,DEsComi,DEsSeri,DEsLote,DEsVence,EsImport,EsExento,EsEnser,EsOferta,EsPesa,EsEmpaque,ExDecimal,DiasEntr,Peso,Volumen,UndVol,EsReten,DiasTole,Evento FROM DsDashSaProd ORDER BY Id ", CadenaConexSuc)

        If DTable.Rows.Count > 0 Then
            Dim Lista As List(Of SaprodDetails) = New List(Of SaprodDetails)

            For valor = 0 To DTable.Rows.Count - 1
                ' Text columns that may be DBNull become "", and Compro becomes 0. The other
                ' numeric and flag columns go straight through CDbl, CBool or CInt, so a DBNull
                ' there raises an exception. Because this loop runs before the Try, that exception
                ' reaches the caller instead of the log.
                Lista.Add(New SaprodDetails() With {.Serial = LicSucursal, .CodProd = DTable.Rows(valor)("CodProd"), .Descrip = IIf(IsDBNull(DTable.Rows(valor)("Descrip")), "", DTable.Rows(valor)("Descrip")), .CodInst = DTable.Rows(valor)("CodInst"), .Activo = DTable.Rows(valor)("Activo"), .Descrip2 = IIf(IsDBNull(DTable.Rows(valor)("Descrip2")), "", DTable.Rows(valor)("Descrip2")), .Descrip3 = IIf(IsDBNull(DTable.Rows(valor)("Descrip3")), "", DTable.Rows(valor)("Descrip3")), .Refere = IIf(IsDBNull(DTable.Rows(valor)("Refere")), "", DTable.Rows(valor)("Refere")), .Marca = IIf(IsDBNull(DTable.Rows(valor)("Marca")), "", DTable.Rows(valor)("Marca")), .Unidad = IIf(IsDBNull(DTable.Rows(valor)("Unidad")), "", DTable.Rows(valor)("Unidad")), .UndEmpaq = IIf(IsDBNull(DTable.Rows(valor)("UndEmpaq")), "", DTable.Rows(valor)("UndEmpaq")), .CantEmpaq = CDbl(DTable.Rows(valor)("CantEmpaq")), .Precio1 = CDbl(DTable.Rows(valor)("Precio1")), .Precio2 = CDbl(DTable.Rows(valor)("Precio2")), .PrecioU2 = CDbl(DTable.Rows(valor)("PrecioU2")), .Precio3 = CDbl(DTable.Rows(valor)("Precio3")), .PrecioU3 = CDbl(DTable.Rows(valor)("PrecioU3")), .PrecioU = CDbl(DTable.Rows(valor)("PrecioU")), .CostAct = CDbl(DTable.Rows(valor)("CostAct")), .CostPro = CDbl(DTable.Rows(valor)("CostPro")), .CostAnt = CDbl(DTable.Rows(valor)("CostAnt")), .Existen = CDbl(DTable.Rows(valor)("Existen")), .ExUnidad = CDbl(DTable.Rows(valor)("ExUnidad")), .Compro = CDbl(IIf(IsDBNull(DTable.Rows(valor)("Compro")), 0, DTable.Rows(valor)("Compro"))), .Pedido = CDbl(DTable.Rows(valor)("Pedido")), .Minimo = CDbl(DTable.Rows(valor)("Minimo")), .Maximo = CDbl(DTable.Rows(valor)("Maximo")), .Tara = CDbl(DTable.Rows(valor)("Tara")), .DEsComp = CBool(DTable.Rows(valor)("DEsComp")), .DEsComi = CBool(DTable.Rows(valor)("DEsComi")), .DEsSeri = CBool(DTable.Rows(valor)("DEsSeri")), .DEsLote = CBool(DTable.Rows(valor)("DEsLote")), .DEsVence = CBool(DTable.Rows(valor)("DEsVence")), .EsImport = CBool(DTable.Rows(valor)("EsImport")), .EsExento = CBool(DTable.Rows(valor)("EsExento")), .EsEnser = CBool(DTable.Rows(valor)("EsEnser")), .EsOferta = CBool(DTable.Rows(valor)("EsOferta")), .EsPesa = CBool(DTable.Rows(valor)("EsPesa")), .EsEmpaque = CBool(DTable.Rows(valor)("EsEmpaque")), .ExDecimal = CBool(DTable.Rows(valor)("ExDecimal")), .DiasEntr = CBool(DTable.Rows(valor)("DiasEntr")), .Peso = CDbl(DTable.Rows(valor)("Peso")), .Volumen = CDbl(DTable.Rows(valor)("Volumen")), .UndVol = IIf(IsDBNull(DTable.Rows(valor)("UndVol")), "", DTable.Rows(valor)("UndVol")), .EsReten = CBool(DTable.Rows(valor)("EsReten")), .DiasTole = CInt(DTable.Rows(valor)("DiasTole")), .Evento = DTable.Rows(valor)("Evento")})
            Next

            Dim postreader As Stream
            Dim reader As StreamReader = Nothing
            Dim data As String

            ' The whole list becomes a single JSON array, so the batch travels in one request.
            data = JsonConvert.SerializeObject(Lista)
            Try
                Dim varUri As String

                ' ServicePointManager is process-wide, so enabling TLS 1.0, 1.1 and 1.2 here also
                ' affects every other request the process makes.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                varUri = varUrl & "SaprodWs"
                Dim postserializer As UTF8Encoding = New UTF8Encoding
                Dim postdataBytes As Byte() = postserializer.GetBytes(data)
                Dim postrequest As HttpWebRequest = HttpWebRequest.Create(varUri)

                postrequest.Method = "POST"
                postrequest.KeepAlive = True
                ' Timeout is in milliseconds: 1000000 ms is 1000 seconds, about 16.7 minutes.
                postrequest.Timeout = 1000000
                postrequest.ContentType = "application/json"
                postrequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                ' ContentLength must be the UTF-8 byte count, not the string length. For example,
                ' "Año" is 3 characters but 4 bytes.
                postrequest.ContentLength = postdataBytes.Length

                ' The body has to be written and the stream closed before GetResponse is called. A
                ' non-success HTTP status makes GetResponse throw, and the Catch below logs it.
                postreader = postrequest.GetRequestStream()
                postreader.Write(postdataBytes, 0, postdataBytes.Length)
                postreader.Close()

                Dim posthttpresp As HttpWebResponse = postrequest.GetResponse()
                reader = New StreamReader(posthttpresp.GetResponseStream())

                Dim line0 As String = ""
                ' Only the first line of the body is read, so the reply must be JSON on a single
                ' line.
                line0 = reader.ReadLine
                reader.Close()
                posthttpresp.Close()

                ' Property values are stored in the order the server sends them, up to 111 of
                ' them. A reply with more top-level properties overflows the array, and the
                ' exception is caught and logged.
                Dim variables(110) As Object
                Dim objects As JObject = JObject.Parse(line0)
                Dim tokens As List(Of JToken) = objects.Children().ToList()
                Dim indice = 0
                For Each tkn As JProperty In tokens
                    variables(indice) = tkn.Value
                    indice = indice + 1
                Next
                indice = 0
                ' The status comes from the first property, whatever its name, so the field order
                ' in the reply matters here.
                Dim respuesta As String = variables(0)

                ' Each row of this batch is deleted by its own statement. Rows added to the
                ' staging table during the upload were not selected, so they stay for the next
                ' call.
                If respuesta = "COD_000" Then
                    For valor As Integer = 0 To DTable.Rows.Count - 1
                        BaseDatos.NonQuery("DELETE DsDashSaProd WHERE Id='" & DTable.Rows(valor)("Id") & "' ", CadenaConexSuc)
                    Next
                    'INSERTAR EN RALBENIA_LOG
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD TABLA SAPROD','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
                ' For this code, the second property's value is logged, with single quotes doubled
                ' so it fits in the SQL literal. Any other status logs nothing and keeps the rows.
                If respuesta = "CODE_000" Then
                    'INSERTAR EN RALBENIA_LOG
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('TRY CATCH TABLA SAPROD - " & variables(1).ToString.Replace("'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                'INSERTAR EN RALBENIA_LOG
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same upload cycle for invoice headers. Here nulls are replaced in SQL, the reply is read
    ''' whole and looked up by property name, every non-success reply is logged, and exceptions also
    ''' go to RegistrarLog.
    ''' </summary>
    Private Sub Upload_Safact(CadenaConexSuc As String)
        Dim miconsulta As String = ""
        ' IsNull supplies defaults, such as 'Consumidor Final' for Descrip and '01' for CodUbic,
        ' so the mapping below needs no DBNull checks. CONVERT style 20 sends FechaE as text in
        ' the form yyyy-mm-dd hh:mi:ss.
        miconsulta = "SELECT TOP 1000 Id,IsNull(TipoFac,'') AS TipoFac,IsNull(NumeroD,'') AS NumeroD,IsNull(OTipo,'') AS OTipo,IsNull(ONumero,'') AS ONumero,IsNull(NroUnico,0) AS NroUnico,IsNull(NumeroF,'') AS NumeroF,IsNull(NumeroR,'') AS NumeroR,IsNull(Factor,0) AS Factor,IsNull(CodClie,'') AS CodClie,IsNull(Descrip,'Consumidor Final') AS Descrip,IsNull(Direc1,'') AS Direc1,IsNull(Direc2,'') AS Direc2,IsNull(Telef,'') AS Telef,IsNull(Monto,0) AS Monto,IsNull(MtoTax,0) AS MtoTax,IsNull(Fletes,0) AS Fletes,IsNull(TGravable,0) AS TGravable,IsNull(TExento,0) AS TExento,IsNull(CostoPrd,0) AS CostoPrd,IsNull(CostoSrv,0) AS CostoSrv,IsNull(RetenIVA,0) AS RetenIVA,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(MtoTotal,0) AS MtoTotal,IsNull(Contado,0) AS Contado,IsNull(Credito,0) AS Credito,IsNull(Descto1,0) AS Descto1,IsNull(Descto2,0) AS Descto2,IsNull(CodEsta,'') AS CodEsta,IsNull(CodUsua,'') AS CodUsua,IsNull(CodVend,'') AS CodVend,IsNull(Signo,0) AS Signo, IsNull(CodUbic,'01') AS CodUbic,Evento, IsNull(TotalPrd,0) AS TotalPrd, IsNull(TotalSrv,0) AS TotalSrv, IsNull(CancelE,0) AS CancelE, IsNull(CancelT,0) AS CancelT FROM DsDashSaFact order by Id ASC"
        Dim DTable As New DataTable
        DTable = BaseDatos.HacerQuery(miconsulta, CadenaConexSuc)
        If DTable.Rows.Count > 0 Then
            Dim lista As List(Of SafactDetails) = New List(Of SafactDetails)
            For k As Integer = 0 To DTable.Rows.Count - 1

                ' Each row becomes one object whose values are taken directly from the already
                ' null-defaulted columns.
                lista.Add(New SafactDetails() With {.Serial = LicSucursal, .Tipofac = DTable.Rows(k)("TipoFac"), .Numerod = DTable.Rows(k)("NumeroD"), .OTipo = DTable.Rows(k)("OTipo"), .ONumero = DTable.Rows(k)("ONumero"), .Nrounico = DTable.Rows(k)("NroUnico"), .Numerof = DTable.Rows(k)("NumeroF"), .Numeror = DTable.Rows(k)("NumeroR"), .Factor = DTable.Rows(k)("Factor"), .Codclie = DTable.Rows(k)("CodClie"), .Descrip = DTable.Rows(k)("Descrip"), .Direc1 = DTable.Rows(k)("Direc1"), .Direc2 = DTable.Rows(k)("Direc2"), .Telef = DTable.Rows(k)("Telef"), .Monto = DTable.Rows(k)("Monto"), .Mtotax = DTable.Rows(k)("MtoTax"), .Fletes = DTable.Rows(k)("Fletes"), .Tgravable = DTable.Rows(k)("TGravable"), .Texento = DTable.Rows(k)("TExento"), .Costoprd = DTable.Rows(k)("CostoPrd"), .Costosrv = DTable.Rows(k)("CostoSrv"), .Reteniva = DTable.Rows(k)("RetenIVA"), .Fechae = DTable.Rows(k)("FechaE"), .Mtototal = DTable.Rows(k)("MtoTotal"), .Contado = DTable.Rows(k)("Contado"), .Credito = DTable.Rows(k)("Credito"), .Descto1 = DTable.Rows(k)("Descto1"), .Descto2 = DTable.Rows(k)("Descto2"), .CodEsta = DTable.Rows(k)("CodEsta"), .CodUsua = DTable.Rows(k)("CodUsua"), .CodVend = DTable.Rows(k)("CodVend"), .Signo = DTable.Rows(k)("Signo"), .CodUbic = DTable.Rows(k)("CodUbic"), .Evento = DTable.Rows(k)("Evento"), .TotalPrd = DTable.Rows(k)("TotalPrd"), .TotalSrv = DTable.Rows(k)("TotalSrv"), .CancelE = DTable.Rows(k)("CancelE"), .CancelT = DTable.Rows(k)("CancelT")})
            Next

            Dim reader As StreamReader = Nothing
            Dim line As String = ""
            Dim data As String
            ' The batch is serialized before the Try, so a serialization failure is not logged
            ' here.
            data = JsonConvert.SerializeObject(lista)

            Try


                Dim varUri As String = varUrl & "SafactWs"

                ' Codificando los datos
                Dim postserializer As New UTF8Encoding()
                ' The byte array, not the string, determines ContentLength below.
                Dim postdataBytes As Byte() = postserializer.GetBytes(data)

                'Creando el Webrequest
                Dim postrequest As HttpWebRequest = WebRequest.Create(varUri)

                'Configurando el WebRequest
                postrequest.Method = "POST"
                postrequest.KeepAlive = True
                ' 1000000 ms, the same 1000-second limit as the product upload.
                postrequest.Timeout = 1000000
                postrequest.ContentType = "application/json"
                postrequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                ' ContentLength is the UTF-8 byte count, which is larger than the character count
                ' whenever accented characters appear.
                postrequest.ContentLength = postdataBytes.Length

                'Escribiendo los datos en el Stream
                Dim postreader As Stream = postrequest.GetRequestStream()
                ' The request stream must be fully written and closed before the response is
                ' requested.
                postreader.Write(postdataBytes, 0, postdataBytes.Length)
                postreader.Close()

                'Obteniendo la respuesta
                Dim posthttpresp As HttpWebResponse = postrequest.GetResponse()
                reader = New StreamReader(posthttpresp.GetResponseStream())
                ' ReadToEnd accepts JSON spread over several lines, unlike the single ReadLine in
                ' the product upload.
                line = reader.ReadToEnd()
                reader.Close()
                posthttpresp.Close()
                ' A body that is not a JSON object throws here, and the Catch logs it.
                Dim objects As JObject = JObject.Parse(line)
                ' A missing "success" property yields Nothing, which fails the comparison below
                ' and goes to the Else branch.
                Dim respuesta As String = objects("success")

                ' Only an exact "COD_000" removes the sent rows. Any other value, including a
                ' missing one, keeps them for the next call.
                If respuesta = "COD_000" Then
                    For k As Integer = 0 To DTable.Rows.Count - 1
                        ' The deletion is limited to the Ids that were just sent.
                        BaseDatos.NonQuery("DELETE DsDashSaFact WHERE Id='" & DTable.Rows(k)("Id") & "' ", CadenaConexSuc)
                    Next
                    'INSERTAR EN RALBENIA_LOG
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD SAFACT' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

                Else
                    'INSERTAR EN RALBENIA_LOG
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & objects("mensaje").ToString.Replace("'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

                End If

            Catch ex As Exception
                ' The message goes both to RegistrarLog and to RalbeNia_Log, with quotes doubled
                ' for the SQL literal. If "mensaje" was missing in the Else branch above, the
                ' resulting exception is also recorded here.
                RegistrarLog(ex.Message.ToString)
                'INSERTAR EN RALBENIA_LOG
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If

    End Sub
#End Region

End Class
