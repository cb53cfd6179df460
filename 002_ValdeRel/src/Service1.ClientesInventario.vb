' Pushes four local queue tables to a remote web service and clears whatever the service accepts.
' Each Upload_ method reads up to 1000 rows through the branch connection string CadenaConexSuc.
' It maps them to detail objects stamped with LicSucursal, serializes the list to JSON and POSTs
' it to varUrl plus a per-table endpoint name. The sent rows are deleted by Id only when the reply
' carries the success code COD_000; otherwise they stay queued and a later call selects them
' again. Successes, service errors and exceptions are written to RalbeNia_Log through the shared
' CadenaConex.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic

Partial Public Class Service1

    ''' <summary>
    ''' Sends up to 1000 queued customer changes as one JSON array to varUrl &amp; "SaclieWs". Queue
    ''' rows are read and deleted through CadenaConexSuc, while the outcome is logged in
    ''' RalbeNia_Log through CadenaConex, so the two strings may point to different databases.
    ''' </summary>
    Private Sub Upload_Saclie(ByVal CadenaConexSuc As String)
        ' IsNull in the SELECT turns a missing Descrip into 'N/A', so only the other nullable
        ' columns need IsDBNull checks below. This query runs before the Try, so an exception here
        ' reaches the caller without being logged.
        Dim dtSaclie As DataTable = BaseDatos.HacerQuery("SELECT TOP 1000 Id,CodClie,IsNull(Descrip,'N/A') As Descrip,Direc1,Direc2,ID3,Email,Telef,CodZona,CodVend,Evento FROM DsDashSaClie ", CadenaConexSuc)
        If dtSaclie.Rows.Count > 0 Then

            Try
                Dim lstgenerico As List(Of SaclieDetails)
                lstgenerico = New List(Of SaclieDetails)

                For row As Integer = 0 To dtSaclie.Rows.Count - 1

                    ' A DBNull in a checked column becomes an empty string. Direc1, ID3 (sent as
                    ' Rif), Email and Telef also lose every apostrophe, so O'Neil is sent as
                    ' ONeil, while Direc2, CodZona and CodVend are sent as read. CodClie and
                    ' Evento are assigned with no DBNull check.
                    lstgenerico.Add(New SaclieDetails With
                                                  {.Serial = LicSucursal, .CodClie = dtSaclie.Rows(row).Item("CodClie"), .Descrip = dtSaclie.Rows(row).Item("Descrip"),
                                                    .Direc1 = Replace(IIf(IsDBNull(dtSaclie.Rows(row).Item("Direc1")) = True, "", dtSaclie.Rows(row).Item("Direc1")), "'", ""), .Direc2 = IIf(IsDBNull(dtSaclie.Rows(row).Item("Direc2")) = True, "", dtSaclie.Rows(row).Item("Direc2")),
                                                    .Rif = Replace(IIf(IsDBNull(dtSaclie.Rows(row).Item("ID3")) = True, "", dtSaclie.Rows(row).Item("ID3")), "'", ""), .Email = Replace(IIf(IsDBNull(dtSaclie.Rows(row).Item("Email")) = True, "", dtSaclie.Rows(row).Item("Email")), "'", ""),
                                                   .Telef = Replace(IIf(IsDBNull(dtSaclie.Rows(row).Item("Telef")) = True, "", dtSaclie.Rows(row).Item("Telef")), "'", ""), .CodZona = IIf(IsDBNull(dtSaclie.Rows(row).Item("CodZona")) = True, "", dtSaclie.Rows(row).Item("CodZona")),
                                                   .CodVend = IIf(IsDBNull(dtSaclie.Rows(row).Item("CodVend")) = True, "", dtSaclie.Rows(row).Item("CodVend")), .Evento = dtSaclie.Rows(row).Item("Evento")})


                Next
                Dim myReader As StreamReader = Nothing
                ' The whole batch goes as one JSON array, with one element per queued row in the
                ' DataTable's row order.
                Dim jsonData As String = JsonConvert.SerializeObject(lstgenerico)
                Dim WsUrl As String
                ' SecurityProtocol is a process-wide setting, so the value set here also governs
                ' later requests in the process, including those from Upload_Sainsta and
                ' Upload_Saexis, which never set it.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                WsUrl = varUrl & "SaclieWs"

                Dim encoding As UTF8Encoding = New UTF8Encoding()

                ' ContentLength below must be the byte count, not the character count: Peña is 4
                ' characters but 5 UTF-8 bytes.
                Dim postByteArray As Byte() = encoding.GetBytes(jsonData)
                ' Se crea el llamado al webservice
                Dim hwrequest As HttpWebRequest
                hwrequest = WebRequest.Create(WsUrl)
                hwrequest.Method = "POST"
                hwrequest.KeepAlive = True
                ' Timeout is in milliseconds: 1000000 ms is 1000 s, about 16.7 minutes.
                hwrequest.Timeout = 1000000
                hwrequest.ContentType = "application/json"
                hwrequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                hwrequest.ContentLength = postByteArray.Length

                ' Every byte declared in ContentLength has to be written, and the stream closed,
                ' before GetResponse can complete the request.
                Dim requestStream As Stream = hwrequest.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim hwrresponse As HttpWebResponse = hwrequest.GetResponse()
                myReader = New StreamReader(hwrresponse.GetResponseStream())
                Dim respuesta As String = ""
                ' ReadLine keeps only the first line of the body, so the reply must be single-line
                ' JSON for the parse below to succeed; a failed parse goes to the Catch.
                respuesta = myReader.ReadLine()
                myReader.Close()
                hwrresponse.Close()

                ' dejson holds up to 111 property values (indices 0 to 110), filled by position,
                ' not by key. A reply with more properties overflows the array and lands in the
                ' Catch.
                Dim dejson(110)
                Dim jo As JObject = JObject.Parse(respuesta)
                Dim properties As List(Of JToken) = jo.Children().ToList()
                Dim cont = 0
                For Each item As JProperty In properties
                    dejson(cont) = item.Value
                    cont = cont + 1

                Next
                cont = 0
                Dim columna As String
                ' The status is the value of the reply's first property, whatever its key. For a
                ' reply such as {"x":"COD_000","y":"ok"}, columna is COD_000.
                columna = dejson(0)
                ' Each sent row is deleted by its own Id, so rows queued after the SELECT stay for
                ' a later call. If a delete fails midway, the Catch logs it and the undeleted rows
                ' are sent again later.
                If (columna = "COD_000") Then
                    For row As Integer = 0 To dtSaclie.Rows.Count - 1
                        BaseDatos.NonQuery("DELETE DsDashSaClie WHERE Id='" & dtSaclie.Rows(row).Item("Id") & "' ", CadenaConexSuc)
                    Next
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD TABLA SACLIE','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
                ' CODE_000 logs the second property as the error text. Any status other than these
                ' two logs nothing and leaves the whole batch queued.
                If (columna = "CODE_000") Then
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('TRY CATCH TABLA SACLIE - " & Replace(dejson(1).ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If


            Catch ex As Exception
                ' Apostrophes are doubled so the message stays inside the quoted literal; can't
                ' becomes can''t. Of the four methods, only this one also passes the exception to
                ' RegistrarLog.
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                RegistrarLog("Saclie Exception: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sends queued warehouse changes to varUrl &amp; "SadepoWs". Only "COD_000" in the reply's
    ''' "success" deletes the sent rows and logs success. GetResponse throws WebException for
    ''' non-success HTTP statuses.
    ''' </summary>
    Private Sub Upload_Sadepo(ByVal CadenaConexSuc As String)
        Dim dtSadepo As New DataTable
        ' The query and the list building run before the Try, so an exception there
        ' leaves this method unlogged and reaches the caller. The same holds in Upload_Sainsta and
        ' Upload_Saexis.
        dtSadepo = BaseDatos.HacerQuery("SELECT TOP 1000 Id,CodUbic,Descrip,Activo,Evento FROM DsDashSaDepo", CadenaConexSuc)
        If dtSadepo.Rows.Count > 0 Then

            Dim lstgenerico As List(Of SadepoDetails)
            lstgenerico = New List(Of SadepoDetails)

            For row As Integer = 0 To dtSadepo.Rows.Count - 1
                ' Unlike Upload_Saclie, every column is assigned exactly as read, with no DBNull
                ' or apostrophe handling.
                lstgenerico.Add(New SadepoDetails With
                {.Serial = LicSucursal, .CodUbic = dtSadepo.Rows(row).Item("CodUbic"), .Descrip = dtSadepo.Rows(row).Item("Descrip"),
                 .Activo = dtSadepo.Rows(row).Item("Activo"), .Evento = dtSadepo.Rows(row).Item("Evento")})

            Next
            Dim myReader As StreamReader = Nothing
            Dim jsonData As String = JsonConvert.SerializeObject(lstgenerico)
            Dim respuesta As String
            Dim WsUrl As String
            Try

                'Produccion
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                WsUrl = varUrl & "SadepoWs"

                Dim encoding As UTF8Encoding = New UTF8Encoding()

                Dim postByteArray As Byte() = encoding.GetBytes(jsonData)
                ' Se crea el llamado al webservice
                Dim hwrequest As HttpWebRequest
                hwrequest = WebRequest.Create(WsUrl)
                hwrequest.Method = "POST"
                hwrequest.KeepAlive = True
                ' 10000000 ms is 10000 s, about 2.8 hours, ten times the timeout used by
                ' Upload_Saclie and Upload_Saexis.
                hwrequest.Timeout = 10000000
                hwrequest.ContentType = "application/json"
                hwrequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                hwrequest.ContentLength = postByteArray.Length
                Dim requestStream As Stream = hwrequest.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim hwrresponse As HttpWebResponse = hwrequest.GetResponse()
                myReader = New StreamReader(hwrresponse.GetResponseStream())
                ' ReadToEnd takes the whole body, so unlike Upload_Saclie a multi-line JSON reply
                ' still parses.
                respuesta = myReader.ReadToEnd()
                myReader.Close()
                hwrresponse.Close()

                Dim lo As JObject = JObject.Parse(respuesta)

                ' The status is looked up by the key "success". A reply without that key takes the
                ' Else branch, where a missing "mensaje" makes ToString throw, and the Catch logs
                ' that exception instead.
                If lo("success") = "COD_000" Then
                    For row As Integer = 0 To dtSadepo.Rows.Count - 1
                        BaseDatos.NonQuery("DELETE DsDashSaDepo WHERE Id='" & dtSadepo.Rows(row).Item("Id") & "' ", CadenaConexSuc)
                    Next
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD TABLA SADEPO','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' The service's own message is logged without the branch serial that the
                    ' success entry carries.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(lo("mensaje").ToString, "'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If

            Catch ex As Exception
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sends queued category changes to varUrl &amp; "SainstaWs". As with Sadepo, only "COD_000"
    ''' in the reply counts as success.
    ''' </summary>
    Private Sub Upload_Sainsta(ByVal CadenaConexSuc As String)
        Dim dtSainsta As New DataTable
        ' Same batch size as the other queues: at most 1000 rows per call, and any remainder waits
        ' for later calls.
        dtSainsta = BaseDatos.HacerQuery("SELECT TOP 1000 Id,CodInst,Descrip,Nivel,InsPadre,TipoIns,Evento FROM DsDashSaInsta", CadenaConexSuc)
        If dtSainsta.Rows.Count > 0 Then

            Dim lstgenerico As List(Of SainstaDetails)
            lstgenerico = New List(Of SainstaDetails)

            For row As Integer = 0 To dtSainsta.Rows.Count - 1
                lstgenerico.Add(New SainstaDetails With
                {.Serial = LicSucursal, .CodInst = dtSainsta.Rows(row).Item("CodInst"), .Descrip = dtSainsta.Rows(row).Item("Descrip"),
                  .Nivel = dtSainsta.Rows(row).Item("Nivel"), .InsPadre = dtSainsta.Rows(row).Item("InsPadre"), .TipoIns = dtSainsta.Rows(row).Item("TipoIns"), .Evento = dtSainsta.Rows(row).Item("Evento")})

            Next
            Dim myReader As StreamReader = Nothing
            Dim jsonData As String = JsonConvert.SerializeObject(lstgenerico)
            Dim respuesta As String
            Dim WsUrl As String
            Try

                'Produccion
                WsUrl = varUrl & "SainstaWs"

                Dim encoding As UTF8Encoding = New UTF8Encoding()

                Dim postByteArray As Byte() = encoding.GetBytes(jsonData)
                ' Se crea el llamado al webservice
                Dim hwrequest As HttpWebRequest
                ' The request setup matches Upload_Sadepo, including the 10000-second timeout
                ' below.
                hwrequest = WebRequest.Create(WsUrl)
                hwrequest.Method = "POST"
                hwrequest.KeepAlive = True
                hwrequest.Timeout = 10000000
                hwrequest.ContentType = "application/json"
                hwrequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                hwrequest.ContentLength = postByteArray.Length
                Dim requestStream As Stream = hwrequest.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim hwrresponse As HttpWebResponse = hwrequest.GetResponse()
                myReader = New StreamReader(hwrresponse.GetResponseStream())
                respuesta = myReader.ReadToEnd()
                myReader.Close()
                hwrresponse.Close()

                Dim lo As JObject = JObject.Parse(respuesta)

                ' Any status other than COD_000 keeps the batch queued, so the same rows are
                ' resent on a later call.
                If lo("success") = "COD_000" Then
                    For row As Integer = 0 To dtSainsta.Rows.Count - 1
                        BaseDatos.NonQuery("DELETE DsDashSaInsta WHERE Id='" & dtSainsta.Rows(row).Item("Id") & "' ", CadenaConexSuc)
                    Next
                    ' This log text omits the word TABLA used by the Saclie and Sadepo entries,
                    ' which matters when searching RalbeNia_Log.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD SAINSTA','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(lo("mensaje").ToString, "'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If

            Catch ex As Exception
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sends queued DsDashSaExis rows to varUrl &amp; "SaexisWs" with the same delete-on-COD_000
    ''' flow as Upload_Sadepo. PuestoI defaults to 'N/A' in the SELECT, the other columns are passed
    ''' as read, and the query and list building happen outside the Try.
    ''' </summary>
    Private Sub Upload_Saexis(ByVal CadenaConexSuc As String)
        Dim dtSaexis As New DataTable
        dtSaexis = BaseDatos.HacerQuery("SELECT TOP 1000 Id,CodProd,CodUbic,IsNull(PuestoI,'N/A') As PuestoI,Existen,ExUnidad,CantPed,UnidPed,CantCom,UnidCom,Evento FROM DsDashSaExis ", CadenaConexSuc)
        If dtSaexis.Rows.Count > 0 Then

            Dim lstgenerico As List(Of SaexisDetails)
            lstgenerico = New List(Of SaexisDetails)

            For row As Integer = 0 To dtSaexis.Rows.Count - 1
                lstgenerico.Add(New SaexisDetails With
               {.Serial = LicSucursal, .CodProd = dtSaexis.Rows(row).Item("CodProd"), .CodUbic = dtSaexis.Rows(row).Item("CodUbic"), .PuestoI = dtSaexis.Rows(row).Item("PuestoI"),
                .Existen = dtSaexis.Rows(row).Item("Existen"), .ExUnidad = dtSaexis.Rows(row).Item("ExUnidad"), .CantPed = dtSaexis.Rows(row).Item("CantPed"), .UnidPed = dtSaexis.Rows(row).Item("UnidPed"), .CantCom = dtSaexis.Rows(row).Item("CantCom"),
                .UnidCom = dtSaexis.Rows(row).Item("UnidCom"), .Evento = dtSaexis.Rows(row).Item("Evento")})

            Next
            Dim myReader As StreamReader = Nothing
            Dim jsonData As String = JsonConvert.SerializeObject(lstgenerico)
            Dim respuesta As String
            Dim WsUrl As String
            Try

                'Produccion
                WsUrl = varUrl & "SaexisWs"

                Dim encoding As UTF8Encoding = New UTF8Encoding()

                Dim postByteArray As Byte() = encoding.GetBytes(jsonData)
                ' Se crea el llamado al webservice
                Dim hwrequest As HttpWebRequest
                hwrequest = WebRequest.Create(WsUrl)
                hwrequest.Method = "POST"
                hwrequest.KeepAlive = True
                ' 1000000 ms, about 16.7 minutes, one tenth of the Sadepo and Sainsta timeout.
                hwrequest.Timeout = 1000000
                hwrequest.ContentType = "application/json"
                hwrequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                hwrequest.ContentLength = postByteArray.Length
                Dim requestStream As Stream = hwrequest.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim hwrresponse As HttpWebResponse = hwrequest.GetResponse()
                myReader = New StreamReader(hwrresponse.GetResponseStream())
                respuesta = myReader.ReadToEnd()
                myReader.Close()
                hwrresponse.Close()

                Dim jo As JObject = JObject.Parse(respuesta)
                ' Reading the "success" token into a String yields Nothing when the key is absent,
                ' which does not equal COD_000, so the Else branch runs.
                Dim valueJson As String = jo("success")
                If (valueJson = "COD_000") Then
                    For row As Integer = 0 To dtSaexis.Rows.Count - 1
                        ' Deleting by the selected Ids leaves any rows queued after the SELECT
                        ' untouched.
                        BaseDatos.NonQuery("DELETE DsDashSaExis WHERE Id='" & dtSaexis.Rows(row).Item("Id") & "' ", CadenaConexSuc)
                    Next
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & LicSucursal & " | UPLOAD SAEXIS' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(jo("mensaje").ToString, "'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If

            Catch ex As Exception
                ' Nothing goes to RegistrarLog here, so RalbeNia_Log is the only record of the
                ' failure.
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub
End Class
