' Stand-in for the web service and the licence server (part of stubs/): HTTP on 127.0.0.1.
' POST /<Name>Ws keeps a JSON array whose objects all carry a Serial (one line per request in
' <data>/<Name>Ws.json) and answers COD_000; anything else is refused with a mensaje.
' GET /GuardarLicencia and /VerificarLicencia always refuse.
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Takes each request on a listener thread and handles it on a pool thread. Recibir checks the
''' whole array before writing, so a refused batch stores nothing. The lock on the instance keeps
''' appends from concurrent requests from mixing their lines.
''' </summary>
Class ServidorWeb
    Private ReadOnly Puerto As Integer
    Private ReadOnly CarpetaDatos As String

    Public Sub New(puerto As Integer, carpetaDatos As String)
        Me.Puerto = puerto
        Me.CarpetaDatos = carpetaDatos
        Directory.CreateDirectory(carpetaDatos)
    End Sub

    Public Sub Iniciar()
        Dim escucha As New HttpListener
        escucha.Prefixes.Add("http://127.0.0.1:" & Puerto & "/")
        escucha.Start()
        Dim hilo As New Thread(Sub()
                                   Do
                                       Dim contexto As HttpListenerContext = escucha.GetContext()
                                       ThreadPool.QueueUserWorkItem(Sub() Atender(contexto))
                                   Loop
                               End Sub)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Private Sub Atender(contexto As HttpListenerContext)
        Try
            Dim nombre As String = contexto.Request.Url.AbsolutePath.Trim("/"c)
            Dim estado As Integer = 200
            Dim respuesta As String
            If contexto.Request.HttpMethod = "GET" AndAlso (nombre = "GuardarLicencia" OrElse nombre = "VerificarLicencia") Then
                respuesta = New JArray(New JObject(New JProperty("Error", "True"), New JProperty("ErrorMensaje", "Licencia no registrada"))).ToString(Newtonsoft.Json.Formatting.None)
            ElseIf contexto.Request.HttpMethod = "POST" AndAlso nombre.EndsWith("Ws") AndAlso nombre.Length > 2 AndAlso Not nombre.Contains("/") Then
                Dim cuerpo As String
                Using lector As New StreamReader(contexto.Request.InputStream, Encoding.UTF8)
                    cuerpo = lector.ReadToEnd()
                End Using
                respuesta = Recibir(nombre, cuerpo).ToString(Newtonsoft.Json.Formatting.None)
            Else
                estado = 404
                respuesta = "{""success"":""COD_404"",""mensaje"":""No existe " & nombre & """}"
            End If
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(respuesta)
            contexto.Response.StatusCode = estado
            contexto.Response.ContentType = "application/json"
            contexto.Response.ContentLength64 = bytes.Length
            contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
            contexto.Response.Close()
        Catch ex As Exception
            Console.Error.WriteLine("web: " & ex.Message)
        End Try
    End Sub

    Private Function Recibir(nombre As String, cuerpo As String) As JObject
        Dim registros As JArray
        Try
            registros = JArray.Parse(cuerpo)
        Catch ex As Exception
            Return Respuesta("COD_002", nombre & ": el cuerpo no es un arreglo JSON")
        End Try
        Dim sinSerial As Integer = 0
        For Each registro As JToken In registros
            Dim serial As JToken = If(TypeOf registro Is JObject, registro("Serial"), Nothing)
            If serial Is Nothing OrElse serial.Type <> JTokenType.String OrElse CStr(serial) = "" Then sinSerial += 1
        Next
        If registros.Count = 0 Then Return Respuesta("COD_003", nombre & ": no se recibieron registros")
        If sinSerial > 0 Then Return Respuesta("COD_001", nombre & ": " & sinSerial & " de " & registros.Count & " registros sin Serial")
        SyncLock Me
            File.AppendAllText(Path.Combine(CarpetaDatos, nombre & ".json"), registros.ToString(Newtonsoft.Json.Formatting.None) & vbLf)
        End SyncLock
        Return Respuesta("COD_000", registros.Count & " registros recibidos")
    End Function

    Private Function Respuesta(codigo As String, mensaje As String) As JObject
        Return New JObject(New JProperty("success", codigo), New JProperty("mensaje", mensaje))
    End Function
End Class
