' Sends the rows of two branch tables, SAOPER and SAESTA, to a web service as JSON, one POST per
' table. Each upload method reads through the branch connection string it is given and builds a
' list of detail objects tagged with LicSucursal. It posts that list to varUrl plus a
' table-specific endpoint and writes the outcome into RalbeNia_Log through the main connection
' CadenaConex. Both methods end by calling dataRefresh, whether rows were found or the post failed
' and was caught. The close button only hides the form.
Imports System.IO
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class frmPrincipal

    'UPLOAD SAOPER

    Private Sub Upload_Saoper(CadenaConexSucursal As String)

        Dim dataTable As New DataTable

        ' IsNull turns a null Clase into an empty string, so the row never hands DBNull to that
        ' property; Evento is the constant 'I' for every row.
        dataTable = BaseDatos.HacerQuery("SELECT CodOper,Descrip,IsNull(Clase,'') As Clase,TipoOpe, Activo,'I' As Evento FROM SAOPER  ", CadenaConexSucursal)

        ' With an empty table no request is sent and nothing is logged; control goes straight to
        ' dataRefresh.
        If dataTable.Rows.Count > 0 Then
            Dim Lista As List(Of SaoperDetails) = New List(Of SaoperDetails)
            For i As Integer = 0 To dataTable.Rows.Count - 1 Step 1
                ' Serial is the same LicSucursal on every item, so the service receives the branch
                ' licence once per row.
                Lista.Add(New SaoperDetails() With {
                    .Serial = LicSucursal,
                .CodOper = dataTable.Rows(i).Item("CodOper"),
                .Descrip = dataTable.Rows(i).Item("Descrip"),
                .Clase = dataTable.Rows(i).Item("Clase"),
                .TipoOpe = dataTable.Rows(i).Item("TipoOpe"),
                .Activo = dataTable.Rows(i).Item("Activo"),
                .Evento = dataTable.Rows(i).Item("Evento")
            })
            Next

            Dim response As StreamReader = Nothing
            Dim respJSON As String = ""
            Dim data As String = JsonConvert.SerializeObject(Lista)
            Try

                ' This sets the allowed protocols for the whole process, so later web requests
                ' anywhere in the program use it too.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                Dim myURI As String
                myURI = varUrl + "SaoperWs"
                Dim utf8 As New UTF8Encoding()
                Dim arrBytes As [Byte]() = utf8.GetBytes(data)
                Dim request As HttpWebRequest = CType(WebRequest.Create(myURI), HttpWebRequest)
                request.Method = "POST"
                request.KeepAlive = True
                ' Timeout is in milliseconds: 1000000 ms is 1000 seconds, about 16.7 minutes
                ' before the call fails into the Catch.
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"

                ' The length is the UTF-8 byte count, not the character count: a description with
                ' "é" counts 1 character but 2 bytes, so data.Length would cut the body short.
                request.ContentLength = arrBytes.Length

                Dim requestWriter As Stream
                requestWriter = request.GetRequestStream()
                requestWriter.Write(arrBytes, 0, arrBytes.Length)
                ' The body must be fully written and the stream closed before GetResponse sends
                ' the request and waits for the reply.
                requestWriter.Close()

                ' GetResponse throws on an error HTTP status, so those cases are logged with the
                ' exception message rather than the service's own message.
                Dim resp As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                response = New StreamReader(resp.GetResponseStream())
                respJSON = response.ReadToEnd()
                response.Close()
                resp.Close()

                ' Only a "success" value of "COD_000" counts as accepted. Any other value logs the
                ' service's "mensaje". An unparsable body or a missing "mensaje" ends in the
                ' Catch.
                Dim res As JObject = JObject.Parse(respJSON)
                If CStr(res("success")) = "COD_000" Then
                    ' Single quotes are doubled to keep the SQL literal intact. The date is stored
                    ' as text like 05/03/2024 14:07:09.
                    Call BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" + Replace(LicSucursal, "'", "''") + " | UPLOAD TABLA SAOPER' ,'" + Format(Date.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)
                Else
                    Call BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" + Replace(res("mensaje").ToString(), "'", "''") + "' ,'" + Format(Date.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                End If

            Catch ex As Exception
                ' Network, HTTP and parsing failures are all logged here and not rethrown, so the
                ' caller carries on.
                Call BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" + Replace(ex.Message.ToString(), "'", "''") + "','" + Format(Date.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)
            End Try

        End If

        dataRefresh()

    End Sub

    'UPLOAD SAESTA

    Private Sub Upload_Saesta(CadenaConexSucursal As String)

        Dim dataTable As New DataTable

        ' Follows the same read, post and log sequence as Upload_Saoper, but reads only code,
        ' description and the constant 'I' event.
        dataTable = BaseDatos.HacerQuery("SELECT CodEsta,Descrip,'I' As Evento FROM SAESTA  ", CadenaConexSucursal)

        If dataTable.Rows.Count > 0 Then
            Dim Lista As List(Of SaestaDetails) = New List(Of SaestaDetails)
            For i As Integer = 0 To dataTable.Rows.Count - 1 Step 1
                Lista.Add(New SaestaDetails() With {
                    .Serial = LicSucursal,
                    .CodEsta = dataTable.Rows(i).Item("CodEsta"),
                    .Descrip = dataTable.Rows(i).Item("Descrip"),
                    .Evento = dataTable.Rows(i).Item("Evento")
                    })
            Next

            Dim response As StreamReader = Nothing
            Dim respJSON As String = ""
            Dim data As String = JsonConvert.SerializeObject(Lista)
            Try

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                Dim myURI As String
                ' Only the endpoint differs from Upload_Saoper; the request settings below match
                ' it line for line.
                myURI = varUrl + "SaestaWs"
                Dim utf8 As New UTF8Encoding()
                Dim arrBytes As [Byte]() = utf8.GetBytes(data)
                Dim request As HttpWebRequest = CType(WebRequest.Create(myURI), HttpWebRequest)
                request.Method = "POST"
                request.KeepAlive = True
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"

                request.ContentLength = arrBytes.Length

                Dim requestWriter As Stream
                requestWriter = request.GetRequestStream()
                requestWriter.Write(arrBytes, 0, arrBytes.Length)
                requestWriter.Close()

                Dim resp As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                response = New StreamReader(resp.GetResponseStream())
                respJSON = response.ReadToEnd()
                response.Close()
                resp.Close()

                Dim res As JObject = JObject.Parse(respJSON)
                If CStr(res("success")) = "COD_000" Then
                    ' The success entry names SAESTA, so the log tells apart which table upload
                    ' succeeded.
                    Call BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" + Replace(LicSucursal, "'", "''") + " | UPLOAD TABLA SAESTA' ,'" + Format(Date.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)
                Else
                    Call BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" + Replace(res("mensaje").ToString(), "'", "''") + "' ,'" + Format(Date.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                End If

            Catch ex As Exception
                Call BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" + Replace(ex.Message.ToString(), "'", "''") + "','" + Format(Date.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)
            End Try

        End If

        dataRefresh()

    End Sub


    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        ' Setting Visible to False hides the form without closing it, so the instance and its
        ' fields stay alive and it can be shown again.
        Me.Visible = False
    End Sub

End Class
