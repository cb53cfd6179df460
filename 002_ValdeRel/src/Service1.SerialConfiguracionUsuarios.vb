Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class Service1

    ''' <summary>
    ''' Runs a timer-driven pass over every active branch listed in RalbeNia_Suc, one branch at a
    ''' time under the Candado lock. For each branch it builds that branch's connection string into
    ''' the shared field CadenaConexSucursales and reads the branch's licence data. It calls
    ''' VerificarSerial when the stored expiry is empty or differs from today's date. It then
    ''' uploads the branch's queued tables only if DiasDisponibles is above zero. The shared fields
    ''' LicSucursal, DiasDisponibles and NombreSucursal are written by one method and read by the
    ''' next, so the order of calls decides what each upload sends. Upload_Saconf and Upload_Ssusrs
    ''' read up to 1000 queued rows, POST them as JSON and delete those rows only when the reply is
    ''' COD_000.
    ''' </summary>
    Private Sub tim_Reg_Syncher_8_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles tim_Reg_Syncher_8.Elapsed
        Try
            ' Turning the timer off stops a new tick from starting while a slow pass is still
            ' running. It is turned back on after the pass and also in the Catch, so a failure
            ' does not stop later ticks.
            Me.tim_Reg_Syncher_8.Enabled = False
            ' Other code that locks Candado waits until the Finally below releases it, whichever
            ' way the Try ends.
            Threading.Monitor.Enter(Candado)
            Dim HoraInicioTrabajo As Date
            Dim HoraFinTrabajo As Date
            HoraInicioTrabajo = FormatDateTime("00:00", DateFormat.ShortTime)
            HoraFinTrabajo = FormatDateTime("23:59", DateFormat.ShortTime)
            ' The comparisons are strict, so the pass runs only strictly between the two times. A
            ' tick at exactly 00:00, or one at 23:59:30 (not below 23:59), does nothing.
            If TimeOfDay > HoraInicioTrabajo And TimeOfDay < HoraFinTrabajo Then
                Dim dtSucursales As DataTable = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dtSucursales.Rows.Count > 0 Then
                    For c As Integer = 0 To dtSucursales.Rows.Count - 1
                        ' This field is overwritten for every branch. Any method that reads it
                        ' sees only the branch currently in the loop.
                        CadenaConexSucursales = "Data Source=" & dtSucursales.Rows(c)("Servidor") & ";Initial Catalog=" & dtSucursales.Rows(c)("BaseDatos") & ";User ID =" & dtSucursales.Rows(c)("Usuario") & ";Password=" & dtSucursales.Rows(c)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)

                        FechaDiaActual = BuscarFechaLocal() 'Tomamos la fecha del sistema
                        Dim FechaVencimientoSistema As String = funciones.BuscarFechaLic(CadenaConexSucursales)
                        ' DiasDisponibles is first taken from the branch database. A
                        ' VerificarSerial call below may replace it, so the check before the
                        ' uploads uses whichever value was written last.
                        DiasDisponibles = funciones.BuscarDiasLic(CadenaConexSucursales)

                        If FechaVencimientoSistema = "" Then 'No existe la Tabla Empresas del Modulo de Dashboard
                            'Validamos si hay internet para revisar licencia
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        Else
                            If FechaVencimientoSistema <> FechaDiaActual Then ' Cada vez que la fecha vencimiento sea diferente a la activada
                                'Validamos si hay internet para revisar licencia
                                VerificarSerial(LicSucursal, CadenaConexSucursales)
                            End If
                        End If
                        ' This is a further licence check on top of the ones above. It runs only
                        ' when the time of day equals 12:00 exactly.
                        If TimeOfDay = FormatDateTime("12:00", DateFormat.ShortTime) Then
                            'Validamos si hay internet para revisar licencia
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        ' VerificarSerial sets DiasDisponibles to 0 when it fails, so a failed
                        ' check also sends this branch to the expired-licence log entry instead of
                        ' uploading.
                        If DiasDisponibles > 0 Then
                            ' The Saconf upload uses NombreSucursal as the description it sends,
                            ' so it must be set before any upload runs.
                            NombreSucursal = dtSucursales.Rows(c)("Sucursal")
                            Upload_Saprov(CadenaConexSucursales)
                            Upload_Saacxc(CadenaConexSucursales)
                            Upload_Saacxp(CadenaConexSucursales)
                            '#####################BORRANDO LOG###################
                            Dim dtLogString As DataTable = BaseDatos.HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            ' Counting is done by reading every log row. Above 1000 rows the whole
                            ' table is emptied, not only the oldest entries. For example, 1001
                            ' rows leave the table empty.
                            If dtLogString.Rows.Count > 1000 Then
                                BaseDatos.NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            'INSERTAR EN LOG ERROR
                            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " |LIC VENCIDA o SIN CONEXION' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                        End If

                    Next

                End If
            End If
            ' Normal path. The timer restarts only after every branch has been handled.
            Me.tim_Reg_Syncher_8.Enabled = True
        Catch ex As Exception
            Me.tim_Reg_Syncher_8.Enabled = True
            ' An exception in any branch ends the whole pass, so the remaining branches wait for
            ' the next tick.
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            Threading.Monitor.Exit(Candado)
        End Try

    End Sub
    ''' <summary>
    ''' Asks the licence web service for this serial's dates and turns the expiry into a count of
    ''' remaining days. It stores that count in the branch's DsDashCon table and logs the result.
    ''' Any failure sets DiasDisponibles to 0.
    ''' </summary>
    Sub VerificarSerial(Serial As String, CadenaConexSuc As String)
        Try
            Dim urlws As String = UrlWeb & "VerificarLicencia?codsistema=6&serial=" & Serial & "&url=" & varUrl
            Dim text As String = "" ' this variable will hold returned text
            Dim params() As String = {""}
            Dim client As New WebClient
            client.Encoding = System.Text.Encoding.UTF8
            ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
            Dim request As WebRequest = WebRequest.Create(urlws)
            ' The request goes through the proxy configured for the machine.
            request.Proxy = System.Net.WebRequest.GetSystemWebProxy()
            request.Method = "GET"
            ' A non-success HTTP status or a network failure throws here. The Catch then logs it
            ' and zeroes the day count.
            Dim dataStream As Stream = request.GetResponse().GetResponseStream() 'Start reading data stream
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim contenido As String = ""
            Dim v As Integer = 0
            ' Only the first line of the body is read, so the reply must be single-line JSON.
            contenido = reader.ReadLine

            Dim myJson As Object = JsonConvert.DeserializeObject(Of Object)(contenido) 'get the JSON Array object
            Dim obj As JToken
            Dim fecha_act As String = ""
            Dim fecha_venc As String = ""
            Dim i As Integer = 0
            ' A top-level JSON array of objects is expected. Each element overwrites both dates,
            ' so the last element wins, and an empty array leaves both dates as "".
            For Each item In myJson
                i = i + 1
                obj = JObject.Parse(item.ToString)
                fecha_act = CStr(obj.SelectToken("fecha_act"))
                fecha_venc = CStr(obj.SelectToken("fecha_venc"))
            Next

            FechaDiaWEB = BuscarFechaLocal()
            FechaActivacionWEB = FechaMysql(fecha_act)
            FechaVencimientoWEB = FechaMysql(fecha_venc)

            ' The count is the days from today to the expiry date. For example, today the 10th and
            ' expiry the 25th gives 15. An expiry today or earlier gives 0 or less, which the
            ' branch below turns into 0.
            varDiasActivos = DateDiff(DateInterval.Day, FechaDiaWEB, FechaVencimientoWEB)

            If varDiasActivos > 0 Then
                DiasDisponibles = varDiasActivos
            Else
                DiasDisponibles = 0
            End If

            ' DsDashCon is kept to exactly one row. With no row one is inserted, with one row it
            ' is updated by Id, and with more rows the table is truncated and a single row is
            ' inserted.
            Dim sql As String = "SELECT * FROM DsDashCon "
            Dim dts As DataTable = BaseDatos.HacerQuery(sql, CadenaConexSuc).Copy
            If dts.Rows.Count = 0 Then
                ' Style 23 stores today's date as yyyy-mm-dd. The expiry is stored as the raw
                ' string from the reply.
                BaseDatos.NonQuery("INSERT INTO DsDashCon (date_now,date_exp,day) VALUES (CONVERT(varchar,GETDATE(),23),'" & Replace(fecha_venc, "'", "''") & "','" & DiasDisponibles & "') ", CadenaConexSuc)
            ElseIf dts.Rows.Count = 1 Then
                Dim varSqlActualizar = "UPDATE DsDashCon SET " & "date_now = CONVERT(varchar,GETDATE(),23) , " & "date_exp='" & Replace(fecha_venc, "'", "''") & "'," & "day = '" & DiasDisponibles & "' WHERE Id='" & dts.Rows(0)("Id") & "' "
                BaseDatos.NonQuery(varSqlActualizar, CadenaConexSuc)
            Else
                BaseDatos.NonQuery("TRUNCATE TABLE DsDashCon", CadenaConexSuc)
                BaseDatos.NonQuery("INSERT INTO DsDashCon (date_now,date_exp,day) VALUES (CONVERT(varchar,GETDATE(),23),'" & Replace(fecha_venc, "'", "''") & "','" & DiasDisponibles & "') ", CadenaConexSuc)
            End If
            ' Reached only when every step above has succeeded.
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | LIC. VERIFICADA: " & DiasDisponibles & " Dias','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

        Catch ex As Exception
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString(), "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            ' A zero here makes the timer handler skip uploads for this branch.
            DiasDisponibles = 0
        End Try
    End Sub


    Private Sub Upload_Saconf(CadenaConexSuc As String)
        Dim dtSaconf As New DataTable
        Dim sql As String = ""

        ' The query has no ORDER BY, so when more than 1000 rows are queued, the database decides
        ' which ones are taken. ISNULL turns NULLs into '' or 0, so the mapping below needs no
        ' DBNull checks.
        sql = "SELECT TOP 1000 Id,IsNull(NroSerial,'') As NroSerial,IsNull(Descrip,'') As Descrip,IsNull(Direc1,'') As Direc1,IsNull(Direc2,'') As Direc2,IsNull(Email,'') As Email," &
            "IsNull(Telef,'') As Telef,IsNull(RIF,'') As RIF,IsNull(Factor,0) As Factor,IsNull(Evento,'') As Evento FROM DsDashSaConf "
        dtSaconf = BaseDatos.HacerQuery(sql, CadenaConexSuc)
        If dtSaconf.Rows.Count > 0 Then
            Dim listDetails As New List(Of SaconfDetails)
            For i As Integer = 0 To dtSaconf.Rows.Count - 1
                ' LicSucursal ends up holding the last row's serial. Upload_Ssusrs and the other
                ' uploads send that value as Serial when they run afterwards.
                LicSucursal = dtSaconf.Rows(i)("NroSerial")
                listDetails.Add(New SaconfDetails() With {
              .Serial = dtSaconf.Rows(i)("NroSerial"),
              .Descrip = NombreSucursal,
              .Direc1 = dtSaconf.Rows(i)("Direc1"),
              .Direc2 = dtSaconf.Rows(i)("Direc2"),
              .Email = dtSaconf.Rows(i)("Email"),
              .Telef = dtSaconf.Rows(i)("Telef"),
              .RIF = dtSaconf.Rows(i)("RIF"),
              .Factor = dtSaconf.Rows(i)("Factor"),
              .Evento = dtSaconf.Rows(i)("Evento")
           })
            Next
            ' Only the first row is tested. Because of ISNULL in the query, the empty-string test
            ' is the one that decides, and an empty serial sends nothing, keeps the rows queued
            ' and writes no log entry.
            If (Not IsNothing(dtSaconf.Rows(0)("NroSerial")) And Not IsDBNull(dtSaconf.Rows(0)("NroSerial"))) And (dtSaconf.Rows(0)("NroSerial") <> "") Then
                'SERIALIZAR
                Dim sr As StreamReader = Nothing
                Dim result As String = ""
                Dim datoss = JsonConvert.SerializeObject(listDetails)
                Try
                    ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
                    Dim serviceUrl As String = varUrl & "SaconfWs"
                    Dim encoding As New UTF8Encoding() 'Create a UTF8Encoding object so we can use the getBytes function
                    Dim bytes As Byte() = encoding.GetBytes(datoss)

                    'Create our request to the server
                    Dim request As HttpWebRequest = HttpWebRequest.Create(serviceUrl)
                    request.Method = "POST"
                    request.KeepAlive = True
                    ' The timeout is 1200000 ms, which is 20 minutes.
                    request.Timeout = 1200000
                    request.ContentType = "application/json"
                    request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv: 1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                    request.ContentLength = bytes.Length

                    Dim writer As Stream = request.GetRequestStream() 'Request stream where we'll write the bytes to
                    writer.Write(bytes, 0, bytes.Length)
                    ' The body is complete only after the stream is closed, which must happen
                    ' before GetResponse.
                    writer.Close()

                    'Get the response from the server
                    Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    sr = New StreamReader(response.GetResponseStream())
                    ' The whole body is read and properties are looked up by name, so their order
                    ' in the reply does not matter.
                    result = sr.ReadToEnd()
                    sr.Close()
                    response.Close()

                    Dim lo As JObject = JObject.Parse(result)

                    If lo("success") = "COD_000" Then
                        For i As Integer = 0 To dtSaconf.Rows.Count - 1
                            ' Only the rows read above are deleted, by Id, so rows queued during
                            ' the upload stay for the next pass.
                            BaseDatos.NonQuery("DELETE DsDashSaConf WHERE Id='" & dtSaconf.Rows(i)("Id") & "' ", CadenaConexSuc)
                        Next
                        BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SACONF','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                    Else
                        ' If the reply has no "mensaje" property, ToString throws, and the Catch
                        ' logs that error instead.
                        BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(lo("mensaje").ToString(), "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                    End If
                Catch ex As Exception
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString(), "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                    ' Unlike Upload_Ssusrs, failures here are also written to RegistrarLog, with a
                    ' SACONF prefix.
                    RegistrarLog("SACONF " & ex.Message.ToString)
                End Try

            End If


        End If

    End Sub

    Private Sub Upload_Ssusrs(CadenaConexSuc As String)

        Dim dtSsusrs As New DataTable
        ' Neither ISNULL nor an ORDER BY is used here, so column values are passed on as they come
        ' from the database.
        dtSsusrs = BaseDatos.HacerQuery("SELECT TOP 1000 Id,CodUsua,Descrip,SData1,SData2,SData3,Evento FROM DsDashSsUsrs ", CadenaConexSuc)
        If dtSsusrs.Rows.Count > 0 Then
            Dim listDetails As New List(Of SsusrsDetails)
            For i As Integer = 0 To dtSsusrs.Rows.Count - 1
                listDetails.Add(New SsusrsDetails() With {
             .Serial = LicSucursal,
              .CodUsua = dtSsusrs.Rows(i)("CodUsua"),
              .Descrip = dtSsusrs.Rows(i)("Descrip"),
              .SData1 = dtSsusrs.Rows(i)("SData1"),
              .SData2 = dtSsusrs.Rows(i)("SData2"),
              .SData3 = dtSsusrs.Rows(i)("SData3"),
              .Evento = dtSsusrs.Rows(i)("Evento")
           })
            Next
            'SERIALIZAR
            Dim sr As StreamReader = Nothing
            Dim result As String = ""
            Dim datoss = JsonConvert.SerializeObject(listDetails)
            Try
                ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
                Dim serviceUrl As String = varUrl & "SsusrsWs"
                Dim encoding As New UTF8Encoding() 'Create a UTF8Encoding object so we can use the getBytes function
                Dim bytes As Byte() = encoding.GetBytes(datoss)

                'Create our request to the server
                Dim request As HttpWebRequest = HttpWebRequest.Create(serviceUrl)
                request.Method = "POST"
                request.KeepAlive = True
                request.Timeout = 1200000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = bytes.Length

                Dim writer As Stream = request.GetRequestStream() 'Request stream where we'll write the bytes to
                writer.Write(bytes, 0, bytes.Length)
                writer.Close()

                'Get the response from the server
                Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                sr = New StreamReader(response.GetResponseStream())
                result = sr.ReadToEnd()
                sr.Close()
                response.Close()

                Dim lo As JObject = JObject.Parse(result)

                ' Any value other than COD_000 keeps the rows queued and logs the reply's
                ' "mensaje".
                If lo("success") = "COD_000" Then
                    For i As Integer = 0 To dtSsusrs.Rows.Count - 1
                        ' One DELETE is run per sent row, so a failure partway leaves the
                        ' remaining rows to be sent again next time.
                        BaseDatos.NonQuery("DELETE DsDashSsUsrs WHERE Id='" & dtSsusrs.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SSUSRS','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(lo("mensaje").ToString(), "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' Here failures go only to the log table.
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString(), "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try

        End If


    End Sub
End Class
