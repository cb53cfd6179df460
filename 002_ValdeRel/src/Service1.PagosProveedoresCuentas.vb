' Drains five local queue tables on a branch database (DsDashTaSpIpaVtaV2, DsDashSaIpaVta,
' DsDashSaProv, DsDashSaaCxC, DsDashSaaCxP) by posting their rows as JSON to matching endpoints
' under varUrl. Each Upload_ method follows one path: it reads up to 1000 queued rows in Id order
' through CadenaConexSuc, maps each row into a details object with LicSucursal as Serial,
' serializes the list, POSTs it and parses the JSON reply. Only a reply whose success value is
' COD_000 causes the sent rows to be deleted from the queue. Every outcome (success, rejection by
' the service or an exception) writes one row to RalbeNia_Log through CadenaConex rather than the
' branch connection. Three of the methods set the process-wide
' ServicePointManager.SecurityProtocol, which then also governs requests sent afterwards by the
' other two.
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.IO

Partial Public Class Service1

    ''' <summary>
    ''' Sends one batch of DsDashTaSpIpaVtaV2 rows to the Taspipavtav2Ws endpoint and clears them
    ''' from the queue only after the service answers COD_000; with an empty queue it does nothing,
    ''' not even a log entry.
    ''' </summary>
    Private Sub Upload_Taspipavtav2(ByVal CadenaConexSuc As String)
        Dim SqlString As String = ""

        ' TOP 1000 with order by Id takes the oldest queued rows first, so a backlog drains over
        ' several calls: 2500 queued rows need three runs of 1000, 1000 and 500 if each is
        ' accepted. IsNull gives text columns '' and numbers 0, and CONVERT style 20 turns FechaE
        ' into yyyy-mm-dd hh:mi:ss text, or '' when null; Id and Evento are passed through as
        ' read.
        SqlString = "SELECT TOP 1000 Id,IsNull(NroUnico,0) As NroUnico, IsNull(TipoFac,'') As TipoFac, IsNull(NumeroD,'') As NumeroD, " &
                    "IsNull(CodTarj,'') As CodTarj, IsNull(Descrip,'') As Descrip, IsNull(Monto,0) As Monto, IsNull(CONVERT(varchar,FechaE,20),'') as FechaE, " &
                    "IsNull(IdCurrency,0) As IdCurrency, Evento " &
                    "FROM DsDashTaSpIpaVtaV2 order by Id ASC "

        Dim dt As New DataTable
        dt = HacerQuery(SqlString, CadenaConexSuc)
        ' The New DataTable from the line above has already been replaced by HacerQuery's result,
        ' so this count is taken on the queried rows.
        If dt.Rows.Count > 0 Then
            Dim lista As New List(Of Taspipavtav2Details)
            For i = 0 To dt.Rows.Count - 1
                ' Each value is read by column name, so the aliases in the SELECT must match these
                ' keys; a renamed alias makes the DataRow indexer throw before any request is
                ' sent, and because this loop is outside the Try that exception reaches the caller
                ' unlogged.
                lista.Add(New Taspipavtav2Details With {
                    .Serial = LicSucursal,
                    .Nrounico = dt.Rows(i)("NroUnico"),
                    .Tipofac = dt.Rows(i)("TipoFac"),
                    .Numerod = dt.Rows(i)("NumeroD"),
                    .Codtarj = dt.Rows(i)("CodTarj"),
                    .Descrip = dt.Rows(i)("Descrip"),
                    .Monto = dt.Rows(i)("Monto"),
                    .Fechae = dt.Rows(i)("FechaE"),
                    .IdCurrency = dt.Rows(i)("IdCurrency"),
                    .Evento = dt.Rows(i)("Evento")
                })
            Next

            Dim objReader As StreamReader = Nothing
            Dim sLine As String = ""
            ' Serialization also happens before the Try, so a failure here escapes to the caller
            ' instead of being written to RalbeNia_Log.
            Dim jsonString As String = JsonConvert.SerializeObject(lista)
            Try
                ' The endpoint name is appended directly to varUrl, so varUrl must already end
                ' with whatever separator the service path needs.
                Dim Cadena As String = varUrl + "Taspipavtav2Ws"
                Dim encodedData As New UTF8Encoding
                ' ContentLength is set from this UTF-8 byte count, not from the string length;
                ' accented text makes them differ, e.g. 'Ñ' is one character but two bytes.
                Dim byteData As Byte() = encodedData.GetBytes(jsonString)
                ' No Timeout is set here, so this request uses the HttpWebRequest default, unlike
                ' the Saprov, Saacxc and Saacxp uploads; it also runs under whatever
                ' SecurityProtocol an earlier call in the process left in ServicePointManager.
                Dim postReq As HttpWebRequest = WebRequest.Create(Cadena)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                Dim postStream As Stream = postReq.GetRequestStream()
                postStream.Write(byteData, 0, byteData.Length)
                postStream.Close()
                ' GetResponse throws a WebException for a non-success HTTP status or a network
                ' failure; the Catch then logs the message and the queued rows stay for the next
                ' run.
                Dim Response As HttpWebResponse = postReq.GetResponse()
                objReader = New StreamReader(Response.GetResponseStream)
                sLine = objReader.ReadToEnd()
                objReader.Close()
                Response.Close()
                ' JObject.Parse throws if the body is not a JSON object, which the Catch also logs
                ' without deleting anything.
                Dim respuesta As JObject = JObject.Parse(sLine)
                ' Any success value other than COD_000, including a missing one, leaves every
                ' queued row in place, so the same batch is sent again on the next call.
                If CStr(respuesta("success")) = "COD_000" Then
                    ' Each queued row is removed by its Id once the service has accepted the batch.
                    ' The Id goes into a quoted literal with any single quote doubled.
                    For i As Integer = 0 To dt.Rows.Count - 1
                        NonQuery("DELETE DsDashTaSpIpaVtaV2 WHERE Id='" & Replace(dt.Rows(i)("Id").ToString, "'", "''") & "' ", CadenaConexSuc)
                    Next
                    ' The success entry goes to CadenaConex, not the branch connection, and
                    ' records the license with the table name; Fecha is sent as a dd/MM/yyyy
                    ' HH:mm:ss string built from local time.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA TaSpIpaVtaV2' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' On rejection the service's mensaje text is logged; if the reply has no
                    ' mensaje member, respuesta("mensaje") is Nothing and calling ToString on it
                    ' throws, so the Catch logs that exception instead.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(respuesta("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' Any exception from the send, parse, delete or log steps ends here as a single
                ' log row holding only ex.Message, so the exception type and stack trace are not
                ' kept.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs the same batch-upload cycle as Upload_Taspipavtav2 for DsDashSaIpaVta, posting to
    ''' SaipavtaWs; its rows carry no IdCurrency.
    ''' </summary>
    Private Sub Upload_Saipavta(ByVal CadenaConexSuc As String)
        Dim SqlString As String = ""

        ' CodTarj is read under the alias CodPago, which is the key the mapping below uses for the
        ' Codpago property; FechaE gets the same style-20 text conversion, and Evento is not
        ' defaulted.
        SqlString = "SELECT TOP 1000 Id,IsNull(NroUnico,0) as NroUnico,IsNull(TipoFac,'') As TipoFac,IsNull(NumeroD,'') As NumeroD,IsNull(CodTarj,'') As CodPago,IsNull(Descrip,'') As Descrip," &
                    "IsNull(Monto,0) As Monto, IsNull(CONVERT(varchar,FechaE,20),'') as FechaE, Evento " &
                    "FROM DsDashSaIpaVta order by Id ASC"

        Dim dt As New DataTable
        dt = HacerQuery(SqlString, CadenaConexSuc)
        If dt.Rows.Count > 0 Then
            Dim lista As New List(Of SaipavtaDetails)
            For i = 0 To dt.Rows.Count - 1
                lista.Add(New SaipavtaDetails With {
                    .Serial = LicSucursal,
                    .Nrounico = dt.Rows(i)("NroUnico"),
                    .Tipofac = dt.Rows(i)("TipoFac"),
                    .Numerod = dt.Rows(i)("NumeroD"),
                    .Codpago = dt.Rows(i)("CodPago"),
                    .Descrip = dt.Rows(i)("Descrip"),
                    .Monto = dt.Rows(i)("Monto"),
                    .Fechae = dt.Rows(i)("FechaE"),
                    .Evento = dt.Rows(i)("Evento")
                })
            Next

            Dim objReader As StreamReader = Nothing
            Dim sLine As String = ""
            Dim jsonString As String = JsonConvert.SerializeObject(lista)
            Try
                ' This method sets neither Timeout nor SecurityProtocol, so both depend on
                ' defaults or on an earlier Upload_Saprov, Upload_Saacxc or Upload_Saacxp call in
                ' the same process.
                Dim Cadena As String = varUrl + "SaipavtaWs"
                Dim encodedData As New UTF8Encoding
                Dim byteData As Byte() = encodedData.GetBytes(jsonString)
                Dim postReq As HttpWebRequest = WebRequest.Create(Cadena)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                Dim postStream As Stream = postReq.GetRequestStream()
                postStream.Write(byteData, 0, byteData.Length)
                postStream.Close()
                Dim Response As HttpWebResponse = postReq.GetResponse()
                objReader = New StreamReader(Response.GetResponseStream)
                sLine = objReader.ReadToEnd()
                objReader.Close()
                Response.Close()
                Dim respuesta As JObject = JObject.Parse(sLine)
                ' Rows are deleted one statement per Id, so an accepted batch of 1000 costs 1000
                ' round trips to the branch database after the single POST.
                If CStr(respuesta("success")) = "COD_000" Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        NonQuery("DELETE DsDashSaIpaVta WHERE Id='" & Replace(dt.Rows(i)("Id").ToString, "'", "''") & "' ", CadenaConexSuc)
                    Next
                    ' The log text names SAIPAVTA so entries from the five uploads can be told
                    ' apart in RalbeNia_Log.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAIPAVTA' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(respuesta("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Uploads queued DsDashSaProv rows to SaprovWs with the same select, post, delete-on-COD_000
    ''' and log cycle, plus an explicit TLS setting and a long timeout.
    ''' </summary>
    Private Sub Upload_Saprov(ByVal CadenaConexSuc As String)
        Dim dt As New DataTable
        ' Text columns are defaulted to '' with IsNull, but TipoPrv, Activo and Evento are copied
        ' as stored; a NULL in them reaches the property as DBNull.Value, and whether that
        ' assignment succeeds depends on the property's type. Order By Id with no direction sorts
        ' ascending.
        dt = HacerQuery("SELECT TOP 1000 Id,IsNull(CodProv,'') As CodProv,IsNull(Descrip,'') As Descrip,TipoPrv,IsNull(ID3,'') As ID3,IsNull(Clase,'') As Clase," &
                        "IsNull(Represent,'') As Represent,IsNull(Direc1,'') As Direc1,IsNull(Direc2,'') As Direc2,IsNull(Telef,'') As Telef,IsNull(Movil,'') As Movil," &
                        " Activo,Evento FROM DsDashSaProv Order By Id  ", CadenaConexSuc)

        If dt.Rows.Count > 0 Then
            Dim lista As New List(Of SaprovDetails)
            For i = 0 To dt.Rows.Count - 1
                lista.Add(New SaprovDetails With {
                    .Serial = LicSucursal,
                    .CodProv = dt.Rows(i)("CodProv"),
                    .Descrip = dt.Rows(i)("Descrip"),
                    .TipoPrv = dt.Rows(i)("TipoPrv"),
                    .ID3 = dt.Rows(i)("ID3"),
                    .Clase = dt.Rows(i)("Clase"),
                    .Represent = dt.Rows(i)("Represent"),
                    .Direc1 = dt.Rows(i)("Direc1"),
                    .Direc2 = dt.Rows(i)("Direc2"),
                    .Telef = dt.Rows(i)("Telef"),
                    .Movil = dt.Rows(i)("Movil"),
                    .Activo = dt.Rows(i)("Activo"),
                    .Evento = dt.Rows(i)("Evento")
                })
            Next

            Dim objReader As StreamReader = Nothing
            Dim sLine As String = ""
            Dim jsonString As String = JsonConvert.SerializeObject(lista)
            Try
                ' SecurityProtocol is a static ServicePointManager setting: assigning it here
                ' enables TLS 1.0, 1.1 and 1.2 for this request and for every later request in the
                ' process, including uploads that do not set it themselves.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or
                    System.Net.SecurityProtocolType.Tls11 Or
                    System.Net.SecurityProtocolType.Tls12
                Dim Cadena As String = varUrl + "SaprovWs"
                Dim encodedData As New UTF8Encoding
                Dim byteData As Byte() = encodedData.GetBytes(jsonString)
                Dim postReq As HttpWebRequest = WebRequest.Create(Cadena)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                ' Timeout is in milliseconds, so 1000000 allows up to 1000 seconds, about 16.7
                ' minutes, for the request before a WebException is raised and logged.
                postReq.Timeout = 1000000
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                Dim postStream As Stream = postReq.GetRequestStream()
                postStream.Write(byteData, 0, byteData.Length)
                postStream.Close()
                Dim Response As HttpWebResponse = postReq.GetResponse()
                objReader = New StreamReader(Response.GetResponseStream)
                sLine = objReader.ReadToEnd()
                objReader.Close()
                Response.Close()
                Dim respuesta As JObject = JObject.Parse(sLine)

                ' The delete loop runs only after the reply has been fully read and parsed, so a
                ' dropped connection never removes rows whose acceptance was not confirmed.
                If CStr(respuesta("success")) = "COD_000" Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        NonQuery("DELETE DsDashSaProv WHERE Id='" & Replace(dt.Rows(i)("Id").ToString, "'", "''") & "' ", CadenaConexSuc)
                    Next
                    ' Written only after every delete statement in the loop above has been issued.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAPROV' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(respuesta("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Uploads queued DsDashSaaCxC rows to SaacxcWs using the same cycle as Upload_Saprov,
    ''' including its TLS setting and timeout.
    ''' </summary>
    Private Sub Upload_Saacxc(ByVal CadenaConexSuc As String)
        Dim dt As New DataTable
        ' Only FechaE and Document are defaulted when null; CodClie, NroUnico, the amount and
        ' balance columns and Evento are passed through as stored, so the service receives them
        ' with whatever values and types the table holds.
        dt = HacerQuery("SELECT TOP 1000 Id,CodClie,NroUnico,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,NumeroD,FromTran,TipoCxc," &
                        "Factor,MontoMEx,SaldoMEx,IsNull(Document,'') As Document,Monto,MontoNeto,MtoTax,RetenIva,OrgTax,Saldo,SaldoOrg,SaldoAct,Evento " &
                        "FROM DsDashSaaCxC Order By Id Asc ", CadenaConexSuc)

        If dt.Rows.Count > 0 Then
            Dim lista As New List(Of SaacxcDetails)
            For i = 0 To dt.Rows.Count - 1
                lista.Add(New SaacxcDetails With {
                    .Serial = LicSucursal,
                    .CodClie = dt.Rows(i)("CodClie"),
                    .NroUnico = dt.Rows(i)("NroUnico"),
                    .FechaE = dt.Rows(i)("FechaE"),
                    .NumeroD = dt.Rows(i)("NumeroD"),
                    .FromTran = dt.Rows(i)("FromTran"),
                    .TipoCxc = dt.Rows(i)("TipoCxc"),
                    .Factor = dt.Rows(i)("Factor"),
                    .MontoMEx = dt.Rows(i)("MontoMEx"),
                    .SaldoMEx = dt.Rows(i)("SaldoMEx"),
                    .Document = dt.Rows(i)("Document"),
                    .Monto = dt.Rows(i)("Monto"),
                    .MontoNeto = dt.Rows(i)("MontoNeto"),
                    .MtoTax = dt.Rows(i)("MtoTax"),
                    .RetenIva = dt.Rows(i)("RetenIva"),
                    .OrgTax = dt.Rows(i)("OrgTax"),
                    .Saldo = dt.Rows(i)("Saldo"),
                    .SaldoOrg = dt.Rows(i)("SaldoOrg"),
                    .SaldoAct = dt.Rows(i)("SaldoAct"),
                    .Evento = dt.Rows(i)("Evento")
                 })
            Next

            Dim objReader As StreamReader = Nothing
            Dim sLine As String = ""
            Dim jsonString As String = JsonConvert.SerializeObject(lista)
            Try
                ' Repeated here so this upload gets TLS 1.2 even when it runs before Upload_Saprov
                ' in a fresh process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or
                    System.Net.SecurityProtocolType.Tls11 Or
                    System.Net.SecurityProtocolType.Tls12
                Dim Cadena As String = varUrl + "SaacxcWs"
                Dim encodedData As New UTF8Encoding
                Dim byteData As Byte() = encodedData.GetBytes(jsonString)
                Dim postReq As HttpWebRequest = WebRequest.Create(Cadena)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                postReq.Timeout = 1000000
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                Dim postStream As Stream = postReq.GetRequestStream()
                postStream.Write(byteData, 0, byteData.Length)
                postStream.Close()
                Dim Response As HttpWebResponse = postReq.GetResponse()
                objReader = New StreamReader(Response.GetResponseStream)
                sLine = objReader.ReadToEnd()
                objReader.Close()
                Response.Close()
                Dim respuesta As JObject = JObject.Parse(sLine)

                ' Success is recognized only by the exact text COD_000; the comparison is
                ' case-sensitive under the default Option Compare Binary.
                If CStr(respuesta("success")) = "COD_000" Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        NonQuery("DELETE DsDashSaaCxC WHERE Id='" & Replace(dt.Rows(i)("Id").ToString, "'", "''") & "' ", CadenaConexSuc)
                    Next
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAACXC' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(respuesta("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs the same cycle for DsDashSaaCxP rows sent to SaacxpWs; compared with Upload_Saacxc it
    ''' carries CodProv instead of CodClie and adds NumeroN and NroCtrol.
    ''' </summary>
    Private Sub Upload_Saacxp(ByVal CadenaConexSuc As String)
        Dim dt As New DataTable
        ' CodProv, NumeroD, NumeroN, NroCtrol, TipoCxP and Document are defaulted to '' and FechaE
        ' to style-20 text, while NroUnico, Factor, the amount and balance columns and Evento come
        ' through unchanged.
        dt = HacerQuery("SELECT TOP 1000 Id,IsNull(CodProv,'') As CodProv,NroUnico,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(NumeroD,'') As NumeroD," &
                        "IsNull(NumeroN,'') As NumeroN,IsNull(NroCtrol,'') As NroCtrol,IsNull(TipoCxP,'') As TipoCxP,Factor,MontoMEx,SaldoMEx," &
                        "IsNull(Document,'') As Document,Monto,MontoNeto,MtoTax,RetenIva,OrgTax,Saldo,SaldoOrg,SaldoAct,Evento FROM DsDashSaaCxP Order By Id Asc ", CadenaConexSuc)

        If dt.Rows.Count > 0 Then
            Dim lista As New List(Of SaacxpDetails)
            For i = 0 To dt.Rows.Count - 1
                lista.Add(New SaacxpDetails With {
                    .Serial = LicSucursal,
                    .CodProv = dt.Rows(i)("CodProv"),
                    .NroUnico = dt.Rows(i)("NroUnico"),
                    .FechaE = dt.Rows(i)("FechaE"),
                    .NumeroD = dt.Rows(i)("NumeroD"),
                    .NumeroN = dt.Rows(i)("NumeroN"),
                    .NroCtrol = dt.Rows(i)("NroCtrol"),
                    .TipoCxP = dt.Rows(i)("TipoCxP"),
                    .Factor = dt.Rows(i)("Factor"),
                    .MontoMEx = dt.Rows(i)("MontoMEx"),
                    .SaldoMEx = dt.Rows(i)("SaldoMEx"),
                    .Document = dt.Rows(i)("Document"),
                    .Monto = dt.Rows(i)("Monto"),
                    .MontoNeto = dt.Rows(i)("MontoNeto"),
                    .MtoTax = dt.Rows(i)("MtoTax"),
                    .RetenIva = dt.Rows(i)("RetenIva"),
                    .OrgTax = dt.Rows(i)("OrgTax"),
                    .Saldo = dt.Rows(i)("Saldo"),
                    .SaldoOrg = dt.Rows(i)("SaldoOrg"),
                    .SaldoAct = dt.Rows(i)("SaldoAct"),
                    .Evento = dt.Rows(i)("Evento")
                 })
            Next

            Dim objReader As StreamReader = Nothing
            Dim sLine As String = ""
            Dim jsonString As String = JsonConvert.SerializeObject(lista)
            Try
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or
                    System.Net.SecurityProtocolType.Tls11 Or
                    System.Net.SecurityProtocolType.Tls12
                Dim Cadena As String = varUrl + "SaacxpWs"
                Dim encodedData As New UTF8Encoding
                Dim byteData As Byte() = encodedData.GetBytes(jsonString)
                Dim postReq As HttpWebRequest = WebRequest.Create(Cadena)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                ' The same 1000-second limit as the Saprov and Saacxc uploads, ten times the
                ' HttpWebRequest default of 100 seconds.
                postReq.Timeout = 1000000
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                Dim postStream As Stream = postReq.GetRequestStream()
                postStream.Write(byteData, 0, byteData.Length)
                postStream.Close()
                Dim Response As HttpWebResponse = postReq.GetResponse()
                objReader = New StreamReader(Response.GetResponseStream)
                sLine = objReader.ReadToEnd()
                objReader.Close()
                Response.Close()
                Dim respuesta As JObject = JObject.Parse(sLine)

                If CStr(respuesta("success")) = "COD_000" Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        ' Ids are taken from the DataTable read at the start, so rows queued while
                        ' the request was in flight are not deleted and will go in a later batch.
                        NonQuery("DELETE DsDashSaaCxP WHERE Id='" & Replace(dt.Rows(i)("Id").ToString, "'", "''") & "' ", CadenaConexSuc)
                    Next
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | UPLOAD TABLA SAACXP' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(respuesta("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' If this logging call itself fails, its exception leaves the method, because
                ' nothing catches errors raised inside the Catch block.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If

    End Sub

End Class
