Imports ValdeRel

Public Class Service1Tests

    ''' <summary>The queue table and the web endpoint of each of Service1's uploads.</summary>
    Private Shared ReadOnly Colas As String(,) = {
        {"Saconf", "DsDashSaConf"}, {"Ssusrs", "DsDashSsUsrs"}, {"Sainsta", "DsDashSaInsta"}, {"Sadepo", "DsDashSaDepo"},
        {"Satarj", "DsDashSaTarj"}, {"Saoper", "DsDashSaOper"}, {"Saesta", "DsDashSaEsta"}, {"Saclie", "DsDashSaClie"},
        {"Saexis", "DsDashSaExis"}, {"Saprod", "DsDashSaProd"}, {"Saserv", "DsDashSaServ"}, {"Safact", "DsDashSaFact"},
        {"Saitemfac", "DsDashSaItemFac"}, {"Sacomp", "DsDashSaComp"}, {"Saitemcom", "DsDashSaItemCom"}, {"Saopei", "DsDashSaOpeI"},
        {"Taspipavtav2", "DsDashTaSpIpaVtaV2"}, {"Saipavta", "DsDashSaIpaVta"}, {"Saprov", "DsDashSaProv"},
        {"Saacxc", "DsDashSaaCxC"}, {"Saacxp", "DsDashSaaCxP"}}

    Private Sub Llamar(servicio As Service1, metodo As String, ParamArray argumentos As Object())
        ' The handlers and uploads are non-public instance members, so they are found by name and
        ' invoked through reflection. An argument count that does not match the method makes
        ' Invoke throw.
        GetType(Service1).GetMethod(metodo, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(servicio, argumentos)
    End Sub

    ''' <summary>The service's module state as OnStart and a pass leave it.</summary>
    Private Sub PrepararServicio(principal As String, serial As String, url As String)
        ' Service1 works from these ValdeRel.ModulePrincipal fields. It reads the branches from
        ' the main catalog's RalbeNia_Suc and writes its log there, while varUrl is where the
        ' posts go.
        ValdeRel.ModulePrincipal.CadenaConex = principal
        ValdeRel.ModulePrincipal.UrlWeb = UrlWebLocal
        ValdeRel.ModulePrincipal.varUrl = url
        ValdeRel.ModulePrincipal.LicSucursal = serial
        ValdeRel.ModulePrincipal.NombreSucursal = "CENTRO"
    End Sub

    <Fact>
    Public Sub ATimerPassWithTheLicenceRefusedUploadsNothing()
        Dim cadena As String = LansaTor.Tests.Preparar.Principal()
        Dim serial As String = "SRV-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sucursal As String = LansaTor.Tests.Preparar.Sucursal(cadena, "CENTRO", serial)
        ' CERRADA is inactive, and the log check below shows that the pass never reaches it.
        LansaTor.Tests.Preparar.Sucursal(cadena, "CERRADA", "SRV-CERRADA", activo:=0)
        ' A stored licence with days left does not open the way without the licence server.
        Insertar(sucursal, "DsDashCon", "date_now", "2026-01-01", "date_exp", "2027-01-01", "day", 30)
        ' A queued SaConf row that must still be there after the pass, which shows that nothing
        ' was uploaded.
        Insertar(sucursal, "DsDashSaConf", "NroSerial", serial)
        PrepararServicio(cadena, "", UrlWebLocal)

        ' The pass turns its timer back on: an hour's interval keeps it from running again here.
        Dim servicio As New Service1
        ' tim_Reg_Syncher is a non-public property holding a System.Timers.Timer, reached by
        ' reflection.
        Dim temporizador = GetType(Service1).GetProperty("tim_Reg_Syncher", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        CType(temporizador.GetValue(servicio), Timers.Timer).Interval = 3600000
        ' The Elapsed handler is called directly, with Nothing as sender and as event arguments.
        Llamar(servicio, "tim_Reg_Syncher_Elapsed", Nothing, Nothing)
        Llamar(servicio, "OnStop")

        ' DiasDisponibles ends at 0 although DsDashCon stores 30 days, and that row keeps its date
        ' and day. The pass neither relies on nor rewrites the stored licence when the licence
        ' server refuses.
        Assert.Equal(0, ValdeRel.funciones.DiasDisponibles)
        ' The text has no space after the bar, unlike the upload lines, and must match exactly.
        Assert.Equal(serial & " |LIC VENCIDA o SIN CONEXION", Log(cadena).Last())
        Assert.DoesNotContain(Log(cadena), Function(l) l.Contains("SRV-CERRADA"))
        Dim licencia As DataRow = BaseDatos.HacerQuery("SELECT date_now,day FROM DsDashCon", sucursal).Rows(0)
        Assert.Equal("2026-01-01", licencia("date_now"))
        Assert.Equal(30, licencia("day"))
        Assert.Equal(1, BaseDatos.HacerQuery("SELECT * FROM DsDashSaConf", sucursal).Rows.Count)
        Assert.Empty(Recibidos("SaconfWs", serial))

        ' A branch whose database can't be read ends the pass, and its error is logged.
        Dim sinPreparar As String = NuevoCatalogo("tSucursal")
        ' This row points at a catalog that nothing prepared, so its SACONF has no NroSerialDs
        ' column.
        Insertar(cadena, "RalbeNia_Suc", "Sucursal", "SIN PREPARAR", "Servidor", "127.0.0.1,14330", "BaseDatos", New SqlClient.SqlConnectionStringBuilder(sinPreparar).InitialCatalog, "Usuario", "sa", "Clave", "clave", "Activo", 1)
        Llamar(servicio, "tim_Reg_Syncher_Elapsed", Nothing, Nothing)
        Llamar(servicio, "OnStop")
        ' The expected message comes from the same query run against that catalog, not from a
        ' fixed string.
        Dim esperado As String = Assert.ThrowsAny(Of Exception)(Function() BaseDatos.HacerQuery("SELECT NroSerialDs FROM SACONF", sinPreparar)).Message
        Assert.Equal(esperado, Log(cadena).Last())
    End Sub

    <Fact>
    Public Sub EachUploadPostsItsQueueAndEmptiesIt()
        Dim cadena As String = LansaTor.Tests.Preparar.Principal()
        Dim serial As String = "SRV-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sucursal As String = LansaTor.Tests.Preparar.Sucursal(cadena, "CENTRO", serial)
        For i As Integer = 0 To Colas.GetLength(0) - 1
            ' Two rows per queue, each with the branch serial; the other columns take Insertar's
            ' defaults by type.
            Insertar(sucursal, Colas(i, 1), "NroSerial", serial)
            Insertar(sucursal, Colas(i, 1), "NroSerial", serial)
        Next
        PrepararServicio(cadena, serial, UrlWebLocal)
        Dim servicio As New Service1
        Dim servidor As Net.ServicePoint = Net.ServicePointManager.FindServicePoint(New Uri(UrlWebLocal))
        Dim conexiones As Integer = servidor.CurrentConnections

        For i As Integer = 0 To Colas.GetLength(0) - 1
            ' Upload_ plus the first column gives the method name, for example Upload_Safact, and
            ' the method is called with the branch's connection string.
            Llamar(servicio, "Upload_" & Colas(i, 0), sucursal)
        Next

        ' Each upload gives its connection back, so the 21 posts need at most one more.
        Assert.InRange(servidor.CurrentConnections, 0, conexiones + 1)
        For i As Integer = 0 To Colas.GetLength(0) - 1
            ' The endpoint is the first column plus Ws, for example SafactWs, and the queue name
            ' is the assertion message, so a failure names its queue.
            Assert.True(2 = Recibidos(Colas(i, 0) & "Ws", serial).Count, Colas(i, 0))
            Assert.True(0 = BaseDatos.HacerQuery("SELECT * FROM " & Colas(i, 1), sucursal).Rows.Count, Colas(i, 1))
        Next
        Assert.Equal("CENTRO", CStr(Recibidos("SaconfWs", serial)(0)("Descrip")))
        Dim registro = Log(cadena)
        ' One log line per upload: 21 queues give 21 lines.
        Assert.Equal(Colas.GetLength(0), registro.Count)
        Assert.All(registro, Sub(l) Assert.StartsWith(serial & " | UPLOAD ", l))

        ' Empty queues post nothing more and log nothing more.
        For i As Integer = 0 To Colas.GetLength(0) - 1
            Llamar(servicio, "Upload_" & Colas(i, 0), sucursal)
        Next
        ' SafactWs still holds only the two records of the first round.
        Assert.Equal(2, Recibidos("SafactWs", serial).Count)
        Assert.Equal(Colas.GetLength(0), Log(cadena).Count)
    End Sub

    <Fact>
    Public Sub RefusedAndUnreachablePostsAreLogged()
        Dim cadena As String = LansaTor.Tests.Preparar.Principal()
        Dim sucursal As String = LansaTor.Tests.Preparar.Sucursal(cadena, "CENTRO", "SRV-ERR")
        ' The only difference from the second case below, apart from the URL, is the empty serial
        ' given to PrepararServicio, which is what the web side refuses.
        Insertar(sucursal, "DsDashSaEsta")
        PrepararServicio(cadena, "", UrlWebLocal)
        Llamar(New Service1, "Upload_Saesta", sucursal)
        Assert.Equal({"SaestaWs: 1 de 1 registros sin Serial"}, Log(cadena))

        Insertar(sucursal, "DsDashSaEsta")
        ' Nothing listens on port 1, so the post fails before any answer comes back.
        PrepararServicio(cadena, "SRV-ERR", "http://127.0.0.1:1/")
        Llamar(New Service1, "Upload_Saesta", sucursal)
        ' Compared as a fixed string, unlike the form test, which takes the text from a real
        ' failed request.
        Assert.Equal("Error: ConnectFailure (Connection refused)", Log(cadena).Last())
        ' Neither batch was taken, so both rows stay queued for the next pass.
        Assert.Equal(2, BaseDatos.HacerQuery("SELECT * FROM DsDashSaEsta", sucursal).Rows.Count)
    End Sub

End Class
