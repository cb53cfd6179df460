' Copies tables from a branch SQL database to a web service: company settings (SACONF),
' receivables (SAACXC), payables (SAACXP), suppliers (SAPROV) and cards (SATARJ). Each Upload_
' method reads its table through BaseDatos.HacerQuery using the branch connection string it is
' given. It maps every row into a details object, serializes the whole list with Json.NET and
' POSTs it as one UTF-8 JSON body to varUrl plus a table-specific endpoint name. The reply's
' success code decides what goes into RalbeNia_Log, which is written through the form's
' CadenaConex, not the branch connection; exceptions are logged there too. Upload_Saconf calls
' dataRefresh only when it attempted a post, while the other four call it even when their table is
' empty.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text

Partial Public Class frmPrincipal

   ''' <summary>
   ''' Posts the branch's company settings from SACONF to the SaconfWs endpoint. The branch database
   ''' is read through CadenaConexSuc, and each outcome is logged in RalbeNia_Log through
   ''' CadenaConex.
   ''' </summary>
   Private Sub Upload_Saconf(ByVal CadenaConexSuc As String)

      ' HacerQuery below supplies the table that is actually used; the empty one created here is
      ' replaced by that assignment.
      Dim DtBuscar As New DataTable
      Dim StrCmd As String = ""

      ' IsNull on every column turns SQL NULLs into '' or 0, so each Item read in the loop yields
      ' a value rather than DBNull.
      StrCmd = "SELECT IsNull(NroSerialDs,'') As NroSerial,IsNull(Descrip,'') As Descrip," +
                                      "IsNull(Direc1,'') As Direc1,IsNull(Direc2,'') As Direc2," +
                                      "IsNull(Email,'') As Email,IsNull(Telef,'') As Telef," +
                                     "IsNull(RIF,'') As RIF,IsNull(Factor,0) As Factor FROM SACONF"

      ' Reads from the branch database; the log inserts further down go to CadenaConex instead.
      DtBuscar = BaseDatos.HacerQuery(StrCmd, CadenaConexSuc)

      ' An empty SACONF means nothing is posted, nothing is logged and dataRefresh is not called.
      If DtBuscar.Rows.Count > 0 Then

         Dim SelectSaconf As New List(Of SaconfDetails)

         ' Every row is mapped into the payload, although only the first row's serial is checked
         ' before posting.
         For I As Integer = 0 To DtBuscar.Rows.Count - 1

            ' Descrip comes from the form's NombreSucursal, not from the row, and Serial comes
            ' from the row's NroSerialDs, whereas the other uploads stamp LicSucursal on every
            ' record.
            SelectSaconf.Add(New SaconfDetails With {
                                                     .Serial = DtBuscar.Rows(I).Item("NroSerial"),
                                                     .Descrip = NombreSucursal,
                                                     .Direc1 = DtBuscar.Rows(I).Item("Direc1"),
                                                     .Direc2 = DtBuscar.Rows(I).Item("Direc2"),
                                                     .Email = DtBuscar.Rows(I).Item("Email"),
                                                     .Telef = DtBuscar.Rows(I).Item("Telef"),
                                                     .RIF = DtBuscar.Rows(I).Item("RIF"),
                                                     .Factor = DtBuscar.Rows(I).Item("Factor")
                                                     })

         Next

         ' Gate on the first row's serial. The query already maps NULL to '', so in practice the
         ' empty-string test decides; an empty serial skips the post, the log and dataRefresh.
         If Not IsNothing(DtBuscar.Rows(0).Item("NroSerial")) And Not IsDBNull(DtBuscar.Rows(0).Item("NroSerial")) And
                DtBuscar.Rows(0).Item("NroSerial") <> "" Then

            Dim reader As StreamReader = Nothing
            Dim salida As String = ""

            '-- LLENAR VARIABLE
            Dim jsonData As String = JsonConvert.SerializeObject(SelectSaconf)

            Try

               ' SecurityProtocol is a process-wide .NET setting, so allowing TLS 1.0, 1.1 and 1.2
               ' here applies to every later HttpWebRequest in the application, not only this one.
               ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
               ' The endpoint name is appended directly, so varUrl must end with a path separator:
               ' a base ending in /api/ yields /api/SaconfWs.
               Dim WsUrl As String = varUrl & "SaconfWs"

               Dim encoding = New UTF8Encoding
               Dim data As Byte() = encoding.GetBytes(jsonData)

               'Prepara la petición hacia el servicio web
               Dim Solicitud As System.Net.HttpWebRequest
               ' Create returns a WebRequest; storing it in an HttpWebRequest works only for http
               ' or https URLs, and any other scheme fails the conversion and lands in the Catch.
               Solicitud = System.Net.HttpWebRequest.Create(WsUrl)

               Solicitud.Method = "POST"
               Solicitud.KeepAlive = True
               ' Timeout is in milliseconds and covers GetRequestStream and GetResponse: 1,200,000
               ' ms is 20 minutes, while the other uploads use 1,000,000 ms, about 16.7 minutes.
               Solicitud.Timeout = 1200000
               Solicitud.ContentType = "application/json"
               Solicitud.UserAgent =
                        "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv: 1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
               ' ContentLength must count bytes, not characters: a body such as {"a":"ñ"} is 9
               ' characters but 10 UTF-8 bytes, which is why data.Length is used instead of
               ' jsonData.Length.
               Solicitud.ContentLength = data.Length
               '' Calcula el cuerpo de la respuesta enviada al servicio web

               Dim newStream As Stream = Solicitud.GetRequestStream
               ' The whole body is written and the stream closed before GetResponse, so the
               ' request carries exactly the declared ContentLength bytes.
               newStream.Write(data, 0, data.Length)
               newStream.Close()

               'readers
               Dim Respuesta As HttpWebResponse = Solicitud.GetResponse
               ' GetResponse throws a WebException for HTTP error statuses, so a 4xx or 5xx reply
               ' never reaches the JSON check and is logged by the Catch with the exception
               ' message.
               reader = New StreamReader(Respuesta.GetResponseStream)

               '-Lee los datos de la respuesta

               salida = reader.ReadToEnd
               ' Reader and response are closed before parsing, so a malformed reply that makes
               ' JObject.Parse throw does not leave them open.
               reader.Close()
               Respuesta.Close()

               ' Only COD_000 in "success" is logged as a successful upload; any other reply logs
               ' the server's mensaje. Doubling single quotes keeps a quote inside LicSucursal from
               ' closing the SQL literal. Fecha is written as day-first text with a 24-hour clock.
               Dim json As JObject = JObject.Parse(salida)
               If json("success") = "COD_000" Then
                  BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                    "('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SACONF','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
               Else
                  ' If the reply has no mensaje, json("mensaje") is Nothing and ToString throws;
                  ' the Catch then logs that exception message instead.
                  BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                    "('" & Replace(json("mensaje").ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
               End If

            Catch ex As Exception
               ' Every failure in the Try (connection, timeout, HTTP status, invalid JSON, missing
               ' mensaje) ends here with only ex.Message kept and quotes doubled. Nothing is
               ' rethrown, so the caller sees the same return whether or not the upload worked.
               BaseDatos.HacerQuery(
                                          "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(ex.Message.ToString, "'", "''") &
                                          "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try

            '-- TRAER EL MENSAJE DEL SWS
            dataRefresh()
         End If

      End If

   End Sub

   ''' <summary>
   ''' Posts every SAACXC row of the branch to SaacxcWs in one request, stamping each with
   ''' LicSucursal, then logs the outcome in RalbeNia_Log through CadenaConex and calls dataRefresh
   ''' whether or not there were rows.
   ''' </summary>
   Private Sub Upload_Saacxc(ByVal CadenaConexSucursal As String)

      Dim DtBuscar As New DataTable
      ' There is no WHERE clause, so the whole table is sent each time, with Evento set to the
      ' literal 'I' by the query. CONVERT style 20 renders FechaE as yyyy-mm-dd hh:mi:ss text, or
      ' '' when NULL; columns without IsNull, such as Factor and the amounts, are passed as the
      ' row holds them.
      DtBuscar = BaseDatos.HacerQuery("SELECT CodClie,NroUnico,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,NumeroD,FromTran,TipoCxc," +
                                  "Factor,MontoMEx,SaldoMEx,IsNull(Document,'') As Document,Monto,MontoNeto,MtoTax,RetenIva,OrgTax,Saldo,SaldoOrg," +
                                  "SaldoAct,'I' As Evento FROM SAACXC  ", CadenaConexSucursal)

      ' With no rows nothing is posted or logged, but dataRefresh after this block still runs.
      If DtBuscar.Rows.Count > 0 Then

         Dim SelectSaacxc As New List(Of SaacxcDetails)

         For I As Integer = 0 To DtBuscar.Rows.Count - 1
            ' Serial is the form's LicSucursal for every row, unlike Upload_Saconf, which takes it
            ' from the table.
            SelectSaacxc.Add(New SaacxcDetails With {
                                                       .Serial = LicSucursal,
                                                       .CodClie = DtBuscar.Rows(I).Item("CodClie"),
                                                       .NroUnico = DtBuscar.Rows(I).Item("NroUnico"),
                                                       .FechaE = DtBuscar.Rows(I).Item("FechaE"),
                                                       .NumeroD = DtBuscar.Rows(I).Item("NumeroD"),
                                                       .FromTran = DtBuscar.Rows(I).Item("FromTran"),
                                                       .TipoCxc = DtBuscar.Rows(I).Item("TipoCxc"),
                                                       .Factor = DtBuscar.Rows(I).Item("Factor"),
                                                       .MontoMEx = DtBuscar.Rows(I).Item("MontoMEx"),
                                                       .SaldoMEx = DtBuscar.Rows(I).Item("SaldoMEx"),
                                                       .Document = DtBuscar.Rows(I).Item("Document"),
                                                       .Monto = DtBuscar.Rows(I).Item("Monto"),
                                                       .MontoNeto = DtBuscar.Rows(I).Item("MontoNeto"),
                                                       .MtoTax = DtBuscar.Rows(I).Item("MtoTax"),
                                                       .RetenIva = DtBuscar.Rows(I).Item("RetenIva"),
                                                       .OrgTax = DtBuscar.Rows(I).Item("OrgTax"),
                                                       .Saldo = DtBuscar.Rows(I).Item("Saldo"),
                                                       .SaldoOrg = DtBuscar.Rows(I).Item("SaldoOrg"),
                                                       .SaldoAct = DtBuscar.Rows(I).Item("SaldoAct"),
                                                       .Evento = DtBuscar.Rows(I).Item("Evento")
                                                       })
         Next

         Dim reader As StreamReader = Nothing

         Dim salida As String = ""

         '-- LLENAR VARIABLE
         Dim jsonData As String = JsonConvert.SerializeObject(SelectSaacxc)

         ' The payload carries all rows at once, so the request size and send time grow with the
         ' table.
         Try

            ' Same process-wide protocol setting as in Upload_Saconf; calling it again changes
            ' nothing once set.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim WsUrl As String = varUrl & "SaacxcWs"

            Dim encoding = New UTF8Encoding
            Dim data As Byte() = encoding.GetBytes(jsonData)

            'Prepara la petición hacia el servicio web
            Dim Solicitud As System.Net.HttpWebRequest
            Solicitud = System.Net.HttpWebRequest.Create(WsUrl)

            Solicitud.Method = "POST"
            Solicitud.KeepAlive = True
            ' 1,000,000 ms, about 16.7 minutes, for both writing the body and waiting for the
            ' reply.
            Solicitud.Timeout = 1000000
            Solicitud.ContentType = "application/json"
            Solicitud.UserAgent =
                        "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
            ' Byte length of the UTF-8 body, so accented characters in client data are counted as
            ' the two bytes they take.
            Solicitud.ContentLength = data.Length

            '' Calcula el cuerpo de la respuesta enviada al servicio web
            Dim newStream As Stream = Solicitud.GetRequestStream
            newStream.Write(data, 0, data.Length)
            newStream.Close()

            ' An HTTP error status throws here and goes straight to the Catch, skipping the reply
            ' parsing.
            Dim Respuesta As HttpWebResponse = Solicitud.GetResponse
            reader = New StreamReader(Respuesta.GetResponseStream)

            '-Lee los datos de la respuesta
            salida = reader.ReadToEnd
            reader.Close()
            Respuesta.Close()

            '''''''''''''''''''''''''''''''''''''
            ' Si hubo error, lo agregamos al log
            '''''''''''''''''''''''''''''''''''''


            Dim json As JObject = JObject.Parse(salida)
            
            ' Only the exact code COD_000 counts as success; that log row names the license and
            ' the table.
            If json("success") = "COD_000" Then

               BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAACXC' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)

            Else

               ' Any other code stores the service's mensaje alone as the description, with no
               ' license or table name added.
               BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(json("mensaje").ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)

            End If

         Catch ex As Exception
            ' The exception is logged and swallowed, and control continues to dataRefresh.
            BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(ex.Message.ToString, "'", "''") &
                                          "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
         End Try

      End If

      '-- TRAER EL MENSAJE DEL SWS
      dataRefresh()
      
   End Sub

   ''' <summary>
   ''' Same flow as Upload_Saacxc for SAACXP, posting all rows to SaacxpWs and logging the outcome
   ''' through CadenaConex.
   ''' </summary>
   Private Sub Upload_Saacxp(ByVal CadenaConexSucursal As String)

      Dim DtBuscar As New DataTable
      ' CodProv, NumeroD, NumeroN, NroCtrol, TipoCxP and Document are coalesced to '' and FechaE
      ' to style-20 text or ''; NroUnico and the numeric columns are passed as stored, and every
      ' row gets Evento 'I'.
      DtBuscar = BaseDatos.HacerQuery("SELECT IsNull(CodProv,'') As CodProv,NroUnico,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(NumeroD,'') As NumeroD," +
                                                   "IsNull(NumeroN,'') As NumeroN,IsNull(NroCtrol,'') As NroCtrol,IsNull(TipoCxP,'') As TipoCxP,Factor,MontoMEx,SaldoMEx,IsNull(Document,'') As Document," +
                                                   "Monto,MontoNeto,MtoTax,RetenIva,OrgTax,Saldo,SaldoOrg,SaldoAct,'I' As Evento FROM SAACXP  ", CadenaConexSucursal)

      ' An empty SAACXP skips the post and the log, but dataRefresh is still called.
      If DtBuscar.Rows.Count > 0 Then

         Dim SelectSaacxp As New List(Of SaacxpDetails)

         For I As Integer = 0 To DtBuscar.Rows.Count - 1
            ' Each record carries LicSucursal as Serial, so the service receives the license, not
            ' a value from the table.
            SelectSaacxp.Add(New SaacxpDetails With {
                                                       .Serial = LicSucursal,
                                                       .CodProv = DtBuscar.Rows(I).Item("CodProv"),
                                                       .NroUnico = DtBuscar.Rows(I).Item("NroUnico"),
                                                       .FechaE = DtBuscar.Rows(I).Item("FechaE"),
                                                       .NumeroD = DtBuscar.Rows(I).Item("NumeroD"),
                                                       .NumeroN = DtBuscar.Rows(I).Item("NumeroN"),
                                                       .NroCtrol = DtBuscar.Rows(I).Item("NroCtrol"),
                                                       .TipoCxP = DtBuscar.Rows(I).Item("TipoCxP"),
                                                       .Factor = DtBuscar.Rows(I).Item("Factor"),
                                                       .MontoMEx = DtBuscar.Rows(I).Item("MontoMEx"),
                                                       .SaldoMEx = DtBuscar.Rows(I).Item("SaldoMEx"),
                                                       .Document = DtBuscar.Rows(I).Item("Document"),
                                                       .Monto = DtBuscar.Rows(I).Item("Monto"),
                                                       .MontoNeto = DtBuscar.Rows(I).Item("MontoNeto"),
                                                       .MtoTax = DtBuscar.Rows(I).Item("MtoTax"),
                                                       .RetenIva = DtBuscar.Rows(I).Item("RetenIva"),
                                                       .OrgTax = DtBuscar.Rows(I).Item("OrgTax"),
                                                       .Saldo = DtBuscar.Rows(I).Item("Saldo"),
                                                       .SaldoOrg = DtBuscar.Rows(I).Item("SaldoOrg"),
                                                       .SaldoAct = DtBuscar.Rows(I).Item("SaldoAct"),
                                                       .Evento = DtBuscar.Rows(I).Item("Evento")
                                                       })
         Next

         Dim reader As StreamReader = Nothing

         Dim salida As String = ""

         '-- LLENAR VARIABLE
         Dim jsonData As String = JsonConvert.SerializeObject(SelectSaacxp)


         Try

            ' Process-wide setting, repeated in each upload so each method can run on its own.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim WsUrl As String = varUrl & "SaacxpWs"

            Dim encoding = New UTF8Encoding
            Dim data As Byte() = encoding.GetBytes(jsonData)

            'Prepara la petición hacia el servicio web
            Dim Solicitud As System.Net.HttpWebRequest
            Solicitud = System.Net.HttpWebRequest.Create(WsUrl)

            Solicitud.Method = "POST"
            Solicitud.KeepAlive = True
            ' About 16.7 minutes in milliseconds; the payload holds every payable row.
            Solicitud.Timeout = 1000000
            Solicitud.ContentType = "application/json"
            Solicitud.UserAgent =
                        "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
            ' Byte count of the encoded body, not the character count of jsonData.
            Solicitud.ContentLength = data.Length

            '' Calcula el cuerpo de la respuesta enviada al servicio web
            Dim newStream As Stream = Solicitud.GetRequestStream
            newStream.Write(data, 0, data.Length)
            newStream.Close()

            ' HTTP error statuses throw here, so only 2xx replies are parsed as JSON.
            Dim Respuesta As HttpWebResponse = Solicitud.GetResponse
            reader = New StreamReader(Respuesta.GetResponseStream)

            '-Lee los datos de la respuesta
            salida = reader.ReadToEnd
            reader.Close()
            Respuesta.Close()

            '''''''''''''''''''''''''''''''''''''
            ' Si hubo error, lo agregamos al log
            '''''''''''''''''''''''''''''''''''''

            Dim json As JObject = JObject.Parse(salida)

            ' COD_000 is the only reply treated as a successful upload of SAACXP.
            If json("success") = "COD_000" Then

               BaseDatos.HacerQuery(
                                     "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAACXP' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)

            Else

               ' A missing mensaje makes ToString throw, and the Catch then records the exception
               ' text instead.
               BaseDatos.HacerQuery(
                                     "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(json("mensaje").ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)

            End If


         Catch ex As Exception
            ' Failures are logged with quotes doubled and not rethrown; dataRefresh follows either
            ' way.
            BaseDatos.HacerQuery(
                                          "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(ex.Message.ToString, "'", "''") &
                                          "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
         End Try

      End If

      '-- TRAER EL MENSAJE DEL SWS
      dataRefresh()

   End Sub

   ''' <summary>
   ''' Sends the branch's whole SAPROV table to SaprovDetails records and SaprovWs, following the
   ''' same post-and-log sequence as the other uploads.
   ''' </summary>
   Private Sub Upload_Saprov(ByVal CadenaConexSucursal As String)

      Dim DtBuscar As New DataTable
      ' TipoPrv and Activo are the only table columns read without IsNull; every text column is
      ' coalesced to '' and each row gets Evento 'I'.
      DtBuscar = BaseDatos.HacerQuery("SELECT IsNull(CodProv,'') As CodProv,IsNull(Descrip,'') As Descrip," +
                                                   "TipoPrv,IsNull(ID3,'') As ID3,IsNull(Clase,'') As Clase," +
                                                   "IsNull(Represent,'') As Represent,IsNull(Direc1,'') As Direc1,IsNull(Direc2,'') As Direc2," +
                                                   "IsNull(Telef,'') As Telef,IsNull(Movil,'') As Movil," +
                                                   " Activo,'I' As Evento FROM SAPROV  ", CadenaConexSucursal)

      ' With no suppliers nothing is posted or logged; dataRefresh still runs after this block.
      If DtBuscar.Rows.Count > 0 Then

         Dim SelectSaprov As New List(Of SaprovDetails)

         For I As Integer = 0 To DtBuscar.Rows.Count - 1
            ' Serial is LicSucursal for every supplier record.
            SelectSaprov.Add(New SaprovDetails With {
                                                       .Serial = LicSucursal,
                                                       .CodProv = DtBuscar.Rows(I).Item("CodProv"),
                                                       .Descrip = DtBuscar.Rows(I).Item("Descrip"),
                                                       .TipoPrv = DtBuscar.Rows(I).Item("TipoPrv"),
                                                       .ID3 = DtBuscar.Rows(I).Item("ID3"),
                                                       .Clase = DtBuscar.Rows(I).Item("Clase"),
                                                       .Represent = DtBuscar.Rows(I).Item("Represent"),
                                                       .Direc1 = DtBuscar.Rows(I).Item("Direc1"),
                                                       .Direc2 = DtBuscar.Rows(I).Item("Direc2"),
                                                       .Telef = DtBuscar.Rows(I).Item("Telef"),
                                                       .Movil = DtBuscar.Rows(I).Item("Movil"),
                                                       .Activo = DtBuscar.Rows(I).Item("Activo"),
                                                       .Evento = DtBuscar.Rows(I).Item("Evento")
                                                       })
         Next

         Dim reader As StreamReader = Nothing

         Dim salida As String = ""

         '-- LLENAR VARIABLE
         Dim jsonData As String = JsonConvert.SerializeObject(SelectSaprov)

         ' Everything from the protocol setting to the log insert is inside this Try, so no
         ' exception from the post leaves the method.
         Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim WsUrl As String = varUrl & "SaprovWs"

            Dim encoding = New UTF8Encoding
            Dim data As Byte() = encoding.GetBytes(jsonData)

            'Prepara la petición hacia el servicio web
            Dim Solicitud As System.Net.HttpWebRequest
            Solicitud = System.Net.HttpWebRequest.Create(WsUrl)

            Solicitud.Method = "POST"
            Solicitud.KeepAlive = True
            ' 1,000,000 ms, about 16.7 minutes, applied to the request stream and the response.
            Solicitud.Timeout = 1000000
            Solicitud.ContentType = "application/json"
            Solicitud.UserAgent =
                        "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
            Solicitud.ContentLength = data.Length

            '' Calcula el cuerpo de la respuesta enviada al servicio web
            Dim newStream As Stream = Solicitud.GetRequestStream
            newStream.Write(data, 0, data.Length)
            newStream.Close()

            ' HTTP error statuses throw here and are logged by the Catch with the exception
            ' message.
            Dim Respuesta As HttpWebResponse = Solicitud.GetResponse
            reader = New StreamReader(Respuesta.GetResponseStream)

            '-Lee los datos de la respuesta
            salida = reader.ReadToEnd
            reader.Close()
            Respuesta.Close()

            '''''''''''''''''''''''''''''''''''''
            ' Si hubo error, lo agregamos al log
            '''''''''''''''''''''''''''''''''''''

            Dim json As JObject = JObject.Parse(salida)

            ' Only COD_000 produces the success log row naming the license and SAPROV.
            If json("success") = "COD_000" Then


               BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAPROV' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)
            Else

               ' Any other reply records only the service's mensaje, with quotes doubled.
               BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(json("mensaje").ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)

            End If

         Catch ex As Exception
            ' The exception message is logged through CadenaConex and the method carries on to
            ' dataRefresh.
            BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(ex.Message.ToString, "'", "''") &
                                          "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
         End Try

      End If

      '-- TRAER EL MENSAJE DEL SWS
      dataRefresh()

   End Sub

   ''' <summary>
   ''' Sends the branch's SATARJ table to SatarjWs as SatarjDetails records, logging the result in
   ''' RalbeNia_Log and then calling dataRefresh.
   ''' </summary>
   Private Sub Upload_Satarj(ByVal CadenaConexSucursal As String)

      Dim DtBuscar As New DataTable
      ' Only Clase is coalesced to ''; CodTarj, Descrip, TipoIns and Activo are passed as stored,
      ' and every row gets Evento 'I'.
      DtBuscar = BaseDatos.HacerQuery("SELECT CodTarj,Descrip,IsNull(Clase,'') As Clase," +
                                                   "TipoIns, Activo,'I' As Evento FROM SATARJ  ", CadenaConexSucursal)

      ' An empty SATARJ skips the post and the log, but dataRefresh below is still called.
      If DtBuscar.Rows.Count > 0 Then

         Dim SelectSatarj As New List(Of SatarjDetails)

         For I As Integer = 0 To DtBuscar.Rows.Count - 1
            ' Serial is the form's LicSucursal for every card record.
            SelectSatarj.Add(New SatarjDetails With {
                                                       .Serial = LicSucursal,
                                                       .CodTarj = DtBuscar.Rows(I).Item("CodTarj"),
                                                       .Descrip = DtBuscar.Rows(I).Item("Descrip"),
                                                       .Clase = DtBuscar.Rows(I).Item("Clase"),
                                                       .TipoIns = DtBuscar.Rows(I).Item("TipoIns"),
                                                       .Activo = DtBuscar.Rows(I).Item("Activo"),
                                                       .Evento = DtBuscar.Rows(I).Item("Evento")
                                                       })
         Next

         Dim reader As StreamReader = Nothing

         Dim salida As String = ""

         '-- LLENAR VARIABLE
         Dim jsonData As String = JsonConvert.SerializeObject(SelectSatarj)

         ' Network, HTTP, parsing and logging-text failures inside this block all end in the Catch
         ' below.
         Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim WsUrl As String = varUrl & "SatarjWs"

            Dim encoding = New UTF8Encoding
            Dim data As Byte() = encoding.GetBytes(jsonData)

            'Prepara la petición hacia el servicio web
            Dim Solicitud As System.Net.HttpWebRequest
            Solicitud = System.Net.HttpWebRequest.Create(WsUrl)

            Solicitud.Method = "POST"
            Solicitud.KeepAlive = True
            ' About 16.7 minutes in milliseconds, covering both the upload and the wait for the
            ' reply.
            Solicitud.Timeout = 1000000
            Solicitud.ContentType = "application/json"
            Solicitud.UserAgent =
                        "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
            Solicitud.ContentLength = data.Length

            '' Calcula el cuerpo de la respuesta enviada al servicio web
            Dim newStream As Stream = Solicitud.GetRequestStream
            newStream.Write(data, 0, data.Length)
            newStream.Close()

            ' HTTP error statuses throw here, so only 2xx replies are parsed.
            Dim Respuesta As HttpWebResponse = Solicitud.GetResponse
            reader = New StreamReader(Respuesta.GetResponseStream)

            '-Lee los datos de la respuesta
            salida = reader.ReadToEnd
            reader.Close()
            Respuesta.Close()

            '''''''''''''''''''''''''''''''''''''
            ' Si hubo error, lo agregamos al log
            '''''''''''''''''''''''''''''''''''''


            Dim json As JObject = JObject.Parse(salida)
            ' COD_000 is the only code logged as a successful SATARJ upload.
            If json("success") = "COD_000" Then

               BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SATARJ' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)
            Else
               ' Other codes log the service's mensaje; if that key is missing, ToString throws
               ' and the Catch logs instead.
               BaseDatos.HacerQuery(
                                    "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(json("mensaje").ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')",
                                          CadenaConex)

            End If
         Catch ex As Exception
            ' The exception message is logged and not rethrown, so dataRefresh still runs.
            BaseDatos.HacerQuery(
                                          "INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES " +
                                          "('" & Replace(ex.Message.ToString, "'", "''") &
                                          "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
         End Try

      End If

      '-- TRAER EL MENSAJE DEL SWS
      dataRefresh()

   End Sub

End Class
