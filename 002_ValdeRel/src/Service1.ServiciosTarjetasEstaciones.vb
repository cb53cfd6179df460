' Part of the Service1 Windows service that pushes pending rows from four local staging tables
' (DsDashSaServ, DsDashSaTarj, DsDashSaOper, DsDashSaEsta) to a remote JSON web service. Each
' Upload_ method reads up to 1000 rows through HacerQuery on the connection string it is given,
' maps them to a Details record stamped with LicSucursal, POSTs the list to varUrl plus an
' endpoint name, and deletes the sent rows only when the reply's "success" field is "COD_000".
' Every outcome, including failures, is written to RalbeNia_Log through the separate CadenaConex
' connection. The file also holds the service entry point, disposal, and the record classes whose
' property names become the JSON keys.
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net

Imports Newtonsoft.Json.Linq
Imports System.Text

Partial Public Class Service1

    'Requerido por el Diseñador de componentes

    Private Sub Upload_Saserv(CadenaConexSuc As String)
        Dim dtRegistro As New Data.DataTable
        ' TOP 1000 caps one batch, so a larger backlog is drained over several calls, each taking
        ' whatever 1000 rows the server returns first.
        dtRegistro = HacerQuery("SELECT TOP 1000 Id,CodServ,CodInst,Descrip,Descrip2,Descrip3,Clase,Activo,Unidad,Precio1,Precio2,Precio3,Costo,EsExento,UsaServ,EsVenta,Evento FROM DsDashSaServ ", CadenaConexSuc)
        If dtRegistro.Rows.Count > 0 Then
            Dim ListaRegistros As New List(Of SaservDetails)
            For i = 0 To dtRegistro.Rows.Count - 1
                ' Every record gets the same Serial from LicSucursal. Only Descrip2, Descrip3,
                ' Clase and Unidad are checked for DBNull and turned into ""; the other columns
                ' are assigned as read.
                ListaRegistros.Add(New SaservDetails With {
                .Serial = LicSucursal,
                .CodServ = dtRegistro.Rows(i)("CodServ"),
                .CodInst = dtRegistro.Rows(i)("CodInst"),
                .Descrip = dtRegistro.Rows(i)("Descrip"),
                .Descrip2 = IIf(IsDBNull(dtRegistro.Rows(i)("Descrip2")), "", dtRegistro.Rows(i)("Descrip2")),
                .Descrip3 = IIf(IsDBNull(dtRegistro.Rows(i)("Descrip3")), "", dtRegistro.Rows(i)("Descrip3")),
                .Clase = IIf(IsDBNull(dtRegistro.Rows(i)("Clase")), "", dtRegistro.Rows(i)("Clase")),
                .Activo = dtRegistro.Rows(i)("Activo"),
                .Unidad = IIf(IsDBNull(dtRegistro.Rows(i)("Unidad")), "", dtRegistro.Rows(i)("Unidad")),
                .Precio1 = dtRegistro.Rows(i)("Precio1"),
                .Precio2 = dtRegistro.Rows(i)("Precio2"),
                .Precio3 = dtRegistro.Rows(i)("Precio3"),
                .Costo = dtRegistro.Rows(i)("Costo"),
                .EsExento = dtRegistro.Rows(i)("EsExento"),
                .UsaServ = dtRegistro.Rows(i)("UsaServ"),
                .EsVenta = dtRegistro.Rows(i)("EsVenta"),
                .Evento = dtRegistro.Rows(i)("Evento")
                    })
            Next
            Dim reader As StreamReader = Nothing
            Dim datastring As String = ""
            Dim postdata As String
            ' Serialization runs before the Try, so an exception here reaches the caller instead
            ' of being written to the log.
            postdata = JsonConvert.SerializeObject(ListaRegistros)
            Try
                ' SecurityProtocol is a process-wide setting, so this assignment also applies to
                ' any other request the service makes afterwards.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                ' The endpoint name is appended with no separator, so varUrl has to end with
                ' whatever separator the service expects.
                Dim serviceUrl As String = (varUrl & "SaservWs")
                Dim encoding As UTF8Encoding = New UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(postdata)
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(serviceUrl), HttpWebRequest)
                request.Method = "POST"
                request.KeepAlive = True
                ' HttpWebRequest.Timeout is in milliseconds, so 1000000 allows about 1000 seconds,
                ' roughly 16.7 minutes, for the response.
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                ' ContentLength must match the byte count written below and must be set before
                ' GetRequestStream is called.
                request.ContentLength = postByteArray.Length

                Dim requestStream As Stream = request.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                ' A non-success HTTP status makes GetResponse throw a WebException, which goes to
                ' the Catch. The rows are then not deleted and are sent again on the next call.
                Dim response As HttpWebResponse = request.GetResponse
                reader = New StreamReader(response.GetResponseStream())
                datastring = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Dim responseData As JObject = JObject.Parse(datastring)
                ' If "success" is absent, CStr(Nothing) gives "", so the Else branch runs. If
                ' "mensaje" is then also absent, its ToString throws, and the Catch logs that
                ' exception message instead.
                If CStr(responseData("success")) = "COD_000" Then
                    For i As Integer = 0 To dtRegistro.Rows.Count - 1
                        ' Rows are deleted one by one by the Ids that were actually sent, so rows
                        ' added to the staging table after the SELECT are kept for the next batch.
                        ' If a DELETE throws partway through, the remaining sent rows stay and
                        ' will be posted again.
                        NonQuery("DELETE DsDashSaServ WHERE Id='" & dtRegistro.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    ' Success is logged to the CadenaConex database, not the branch connection, as
                    ' "<LicSucursal> | UPLOAD TABLA SASERV". Single quotes are doubled so the text
                    ' stays inside the SQL literal. The date is written as dd/MM/yyyy HH:mm:ss
                    ' text.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | " & "UPLOAD TABLA SASERV" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' On a rejection, the service's own "mensaje" text becomes the log
                    ' description, with no table name or serial added.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(responseData("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' Any failure in the request, the parsing, the deletes or the success log ends
                ' here, and the undeleted rows remain for a later call.
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Upload_Saserv, but for DsDashSaTarj, posted to "SatarjWs". At most 1000 rows
    ''' are sent per call, and the rows are deleted once the service accepts them.
    ''' </summary>
    Private Sub Upload_Satarj(CadenaConexSuc As String)
        Dim dtRegistro As New Data.DataTable
        ' Clase is made non-null in SQL with IsNull, so the mapping below needs no DBNull check
        ' for it. Descrip, TipoIns, Activo and Evento are still assigned directly.
        dtRegistro = HacerQuery("SELECT TOP 1000 Id,CodTarj,Descrip,IsNull(Clase,'') As Clase,TipoIns, Activo,Evento FROM DsDashSaTarj  ", CadenaConexSuc)
        If dtRegistro.Rows.Count > 0 Then
            Dim ListaRegistros As New List(Of SatarjDetails)
            For i = 0 To dtRegistro.Rows.Count - 1
                ListaRegistros.Add(New SatarjDetails With {
                .Serial = LicSucursal,
                .CodTarj = dtRegistro.Rows(i)("CodTarj"),
                .Descrip = dtRegistro.Rows(i)("Descrip"),
                .Clase = dtRegistro.Rows(i)("Clase"),
                .TipoIns = dtRegistro.Rows(i)("TipoIns"),
                .Activo = dtRegistro.Rows(i)("Activo"),
                .Evento = dtRegistro.Rows(i)("Evento")
                    })
            Next
            Dim reader As StreamReader = Nothing
            Dim datastring As String = ""
            Dim postdata As String
            postdata = JsonConvert.SerializeObject(ListaRegistros)
            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                Dim serviceUrl As String = (varUrl & "SatarjWs")
                Dim encoding As UTF8Encoding = New UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(postdata)
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(serviceUrl), HttpWebRequest)
                request.Method = "POST"
                request.KeepAlive = True
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = postByteArray.Length

                Dim requestStream As Stream = request.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim response As HttpWebResponse = request.GetResponse
                reader = New StreamReader(response.GetResponseStream())
                datastring = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Dim responseData As JObject = JObject.Parse(datastring)
                If CStr(responseData("success")) = "COD_000" Then
                    For i As Integer = 0 To dtRegistro.Rows.Count - 1
                        NonQuery("DELETE DsDashSaTarj WHERE Id='" & dtRegistro.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | " & "UPLOAD TABLA SATARJ" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(responseData("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Upload_Satarj, but it reads DsDashSaOper, posts to "SaoperWs", and carries
    ''' TipoOpe and CodOper.
    ''' </summary>
    Private Sub Upload_Saoper(CadenaConexSuc As String)
        Dim dtRegistro As New Data.DataTable
        ' Evento is not read from the table. The query returns the constant 'I' for every row, so
        ' each record is sent with Evento "I".
        dtRegistro = HacerQuery("SELECT TOP 1000 Id,CodOper,Descrip,IsNull(Clase,'') As Clase,TipoOpe, Activo,'I' As Evento FROM DsDashSaOper  ", CadenaConexSuc)
        If dtRegistro.Rows.Count > 0 Then
            Dim ListaRegistros As New List(Of SaoperDetails)
            For i = 0 To dtRegistro.Rows.Count - 1
                ListaRegistros.Add(New SaoperDetails With {
                .Serial = LicSucursal,
                .CodOper = dtRegistro.Rows(i)("CodOper"),
                .Descrip = dtRegistro.Rows(i)("Descrip"),
                .Clase = dtRegistro.Rows(i)("Clase"),
                .TipoOpe = dtRegistro.Rows(i)("TipoOpe"),
                .Activo = dtRegistro.Rows(i)("Activo"),
                .Evento = dtRegistro.Rows(i)("Evento")
                    })
            Next
            Dim reader As StreamReader = Nothing
            Dim datastring As String = ""
            Dim postdata As String
            postdata = JsonConvert.SerializeObject(ListaRegistros)
            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                Dim serviceUrl As String = (varUrl & "SaoperWs")
                Dim encoding As UTF8Encoding = New UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(postdata)
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(serviceUrl), HttpWebRequest)
                request.Method = "POST"
                request.KeepAlive = True
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = postByteArray.Length

                Dim requestStream As Stream = request.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim response As HttpWebResponse = request.GetResponse
                reader = New StreamReader(response.GetResponseStream())
                datastring = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Dim responseData As JObject = JObject.Parse(datastring)
                If CStr(responseData("success")) = "COD_000" Then
                    For i As Integer = 0 To dtRegistro.Rows.Count - 1
                        ' Only the rows whose Ids were in this batch are removed, and only after
                        ' the service answers "COD_000".
                        NonQuery("DELETE DsDashSaOper WHERE Id='" & dtRegistro.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | " & "UPLOAD TABLA SAOPER" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(responseData("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This is the smallest payload of the four, with only CodEsta, Descrip and a constant Evento
    ''' of 'I' produced by the query. It follows the same send, delete-on-COD_000 and log sequence.
    ''' </summary>
    Private Sub Upload_Saesta(CadenaConexSuc As String)
        Dim dtRegistro As New Data.DataTable
        dtRegistro = HacerQuery("SELECT TOP 1000 Id,CodEsta,Descrip,'I' As Evento FROM DsDashSaEsta  ", CadenaConexSuc)
        If dtRegistro.Rows.Count > 0 Then
            Dim ListaRegistros As New List(Of SaestaDetails)
            For i = 0 To dtRegistro.Rows.Count - 1
                ListaRegistros.Add(New SaestaDetails With {
                .Serial = LicSucursal,
                .CodEsta = dtRegistro.Rows(i)("CodEsta"),
                .Descrip = dtRegistro.Rows(i)("Descrip"),
                .Evento = dtRegistro.Rows(i)("Evento")
                    })
            Next
            Dim reader As StreamReader = Nothing
            Dim datastring As String = ""
            Dim postdata As String
            postdata = JsonConvert.SerializeObject(ListaRegistros)
            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                Dim serviceUrl As String = (varUrl & "SaestaWs")
                Dim encoding As UTF8Encoding = New UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(postdata)
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(serviceUrl), HttpWebRequest)
                request.Method = "POST"
                request.KeepAlive = True
                request.Timeout = 1000000
                request.ContentType = "application/json"
                request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                request.ContentLength = postByteArray.Length

                Dim requestStream As Stream = request.GetRequestStream()
                requestStream.Write(postByteArray, 0, postByteArray.Length)
                requestStream.Close()
                Dim response As HttpWebResponse = request.GetResponse
                reader = New StreamReader(response.GetResponseStream())
                datastring = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Dim responseData As JObject = JObject.Parse(datastring)
                If CStr(responseData("success")) = "COD_000" Then
                    For i As Integer = 0 To dtRegistro.Rows.Count - 1
                        ' The table name is DsDashSaEsta, matching the SELECT above, so only rows
                        ' from this staging table are removed.
                        NonQuery("DELETE DsDashSaEsta WHERE Id='" & dtRegistro.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    ' The log text identifies the batch as "UPLOAD TABLA SAESTA" together with the
                    ' license serial.
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " | " & "UPLOAD TABLA SAESTA" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(responseData("mensaje").ToString, "'", "''") & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub

    'Limpiar los recursos que se estén usando.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer-held components are released only on an explicit dispose. The Finally makes
        ' sure the base ServiceBase disposal runs even if that throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Punto de entrada principal del proceso
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Process entry point. It builds the array of services hosted in this executable, here a
        ' single Service1 instance.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' ServiceBase.Run hands control to the Service Control Manager and blocks until the hosted
        ' services stop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Requerido por el Diseñador de componentes
    ' NOTA: el siguiente procedimiento es necesario para el Diseñador de componentes
    ' Se puede modificar en el Diseñador de componentes.  
    ' No lo modifique en el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
''' <summary>
''' Newtonsoft serializes each public property under its own name, so renaming a property changes
''' the JSON key the receiving service sees.
''' </summary>
Public Class SaconfDetails
    Public Property Serial As String
    Public Property Descrip As String
    Public Property Direc1 As String
    Public Property Direc2 As String
    Public Property Email As String
    Public Property Telef As String
    Public Property RIF As String
    ''' <summary>
    ''' Factor is the only numeric field in this record and is emitted as a JSON number.
    ''' </summary>
    Public Property Factor As Double
    ''' <summary>
    ''' Newtonsoft writes a Byte() as a base64 string, and Nothing is written as null.
    ''' </summary>
    Public Property Imagen As Byte()
    Public Property Evento As String
End Class
''' <summary>
''' A record with the same Serial and Evento pair as the others, keyed here by CodUsua and carrying
''' three free-form SData text fields.
''' </summary>
Public Class SsusrsDetails
    Public Property Serial As String
    Public Property CodUsua As String
    Public Property Descrip As String
    Public Property SData1 As String
    Public Property SData2 As String
    Public Property SData3 As String
    Public Property Evento As String
End Class
''' <summary>
''' Activo is Boolean here and is serialized as true/false. Every other field is text.
''' </summary>
Public Class SaclieDetails
    Public Property Serial As String
    Public Property CodClie As String
    Public Property Descrip As String
    Public Property Activo As Boolean
    Public Property Direc1 As String
    Public Property Direc2 As String
    Public Property Rif As String
    Public Property Email As String
    Public Property Telef As String
    Public Property CodZona As String
    Public Property CodVend As String
    Public Property Evento As String
End Class
''' <summary>
''' Depot record keyed by CodUbic, which is the same key name that SaexisDetails uses for its
''' location.
''' </summary>
Public Class SadepoDetails
    Public Property Serial As String
    Public Property CodUbic As String
    Public Property Descrip As String
    Public Property Activo As Boolean
    Public Property Evento As String
End Class
''' <summary>
''' Nivel and InsPadre are declared as String, so they go out as JSON strings even when they hold
''' numbers.
''' </summary>
Public Class SainstaDetails
    Public Property Serial As String
    Public Property CodInst As String
    Public Property Descrip As String
    Public Property Nivel As String
    Public Property InsPadre As String
    Public Property TipoIns As String
    Public Property Evento As String
End Class
''' <summary>
''' All quantity fields are declared as String, so they are serialized as JSON strings rather than
''' numbers. Any numeric formatting is whatever the value held when it was assigned.
''' </summary>
Public Class SaexisDetails
    Public Property Serial As String
    Public Property CodProd As String
    Public Property CodUbic As String
    Public Property PuestoI As String
    Public Property Existen As String
    Public Property ExUnidad As String
    Public Property CantPed As String
    Public Property UnidPed As String
    Public Property CantCom As String
    Public Property UnidCom As String
    Public Property Evento As String
End Class
