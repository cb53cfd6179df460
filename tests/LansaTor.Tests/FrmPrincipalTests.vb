''' <summary>
''' Opens frmPrincipal on a main catalog from Principal, with branch catalogs from Sucursal. It
''' checks the status strip, branch combo and log grid that Load fills, and what btnSincronizar and
''' btnMaestro post for the branch serial. Posts are read back through Recibidos and log lines
''' through Log. The last test covers an empty date range, a refused post and an unreachable varUrl,
''' each of which must leave its own log text.
''' </summary>
Public Class FrmPrincipalTests

    Private Function Abrir() As frmPrincipal
        Dim ventana As New frmPrincipal
        ventana.Show()
        ' Show raises Load, and DoEvents then runs the messages queued meanwhile before the test
        ' reads the form.
        Application.DoEvents()
        Return ventana
    End Function

    <Fact>
    Public Sub LoadFillsTheStatusStripTheActiveBranchesAndTheLog()
        Dim cadena As String = Principal()
        Sucursal(cadena, "CENTRO", "SUC-A")
        ' activo:=0 lists CERRADA in RalbeNia_Suc as inactive, so the combo must hold CENTRO
        ' alone.
        Sucursal(cadena, "CERRADA", "SUC-B", activo:=0)
        Insertar(cadena, "RalbeNia_Log", "Descripcion", "PRIMERA", "Fecha", "01/12/2026 10:00:00")
        Insertar(cadena, "RalbeNia_Log", "Descripcion", "SEGUNDA", "Fecha", "01/12/2026 11:00:00")
        ' Reset so the assertion below shows that Load set Date.MinValue rather than keeping an
        ' earlier test's value.
        FechaVencimientoWEB = Nothing

        Using ventana As frmPrincipal = Abrir()
            Assert.Equal("127.0.0.1,14330", ventana.ToolStripServerName.Text)
            Assert.Equal(BDName, ventana.ToolStripBdName.Text)
            Assert.Equal("EMPRESA PRINCIPAL", ventana.ToolStripEmpresaName.Text)
            Assert.Equal("PRI-1", ventana.ToolStripSerialName.Text)
            ' The licence server refused: no expiry date was taken.
            Assert.Equal(Date.MinValue, FechaVencimientoWEB)
            Assert.Equal(CStr(DateDiff(DateInterval.Day, FechaDiaWEB, FechaVencimientoWEB)), ventana.ToolStripDiasName.Text)
            Assert.Equal(1, ventana.cmbEmpresa.Items.Count)
            Assert.Equal("CENTRO", ventana.cmbEmpresa.GetItemText(ventana.cmbEmpresa.Items(0)))
            Assert.Equal(2, ventana.DataGridView1.Rows.Count)
            ' Row 0 holds SEGUNDA, the later of the two entries.
            Assert.Equal("SEGUNDA", ventana.DataGridView1.Rows(0).Cells(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub ManualSyncPostsOnlyTheInvoicesAndPurchasesOfThePickedRange()
        Dim cadena As String = Principal()
        Dim serial As String = "SUC-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sucursal As String = Preparar.Sucursal(cadena, "CENTRO", serial)
        For Each fecha In {"2026-12-02 10:00:00", "2026-11-20 10:00:00"}
            ' Characters 5 to 9 of the date give the month and day, so the documents are N12-02,
            ' inside the 1 to 3 December range, and N11-20, outside it.
            Dim numero As String = "N" & fecha.Substring(5, 5)
            Insertar(sucursal, "SAFACT", "TipoFac", "A", "NumeroD", numero, "FechaE", fecha)
            Insertar(sucursal, "SAITEMFAC", "TipoFac", "A", "NumeroD", numero, "FechaE", fecha)
            Insertar(sucursal, "SACOMP", "TipoCom", "H", "NumeroD", numero, "FechaE", fecha)
            Insertar(sucursal, "SAITEMCOM", "TipoCom", "H", "NumeroD", numero, "FechaE", fecha)
        Next

        Using ventana As frmPrincipal = Abrir()
            ventana.dtpInicio.Value = New Date(2026, 12, 1)
            ventana.dtpFin.Value = New Date(2026, 12, 3)
            Dim servidor As Net.ServicePoint = Net.ServicePointManager.FindServicePoint(New Uri(UrlWebLocal))
            Dim conexiones As Integer = servidor.CurrentConnections
            ventana.btnSincronizar.PerformClick()
            ' The grid shows RalbeNia_Log, so its four rows are the four upload lines checked at
            ' the end.
            Assert.Equal(4, ventana.DataGridView1.Rows.Count)
            ' Each upload gives its connection back, so the four posts need at most one more.
            Assert.InRange(servidor.CurrentConnections, 0, conexiones + 1)
        End Using

        For Each endpoint In {"SafactWs", "SaitemfacWs", "SacompWs", "SaitemcomWs"}
            Dim registros = Recibidos(endpoint, serial)
            Assert.Single(registros)
            ' Only the 2 December document reaches each endpoint, and the NumeroD key is matched
            ' ignoring case.
            Assert.Equal("N12-02", CStr(registros(0).GetValue("NumeroD", StringComparison.OrdinalIgnoreCase)))
        Next
        ' The date comes back under the key Fechae and must still parse to year 2026.
        Assert.Equal(2026, CDate(Recibidos("SafactWs", serial)(0)("Fechae")).Year)
        Assert.Equal({serial & " | MANUAL: UPLOAD SAFACT", serial & " | MANUAL: UPLOAD SAITEMFAC", serial & " | MANUAL: UPLOAD SACOMP", serial & " | MANUAL: UPLOAD SAITEMCOM"}, Log(cadena))
    End Sub

    <Fact>
    Public Sub MasterUploadPostsSaconfAndTheSixMasterTables()
        Dim cadena As String = Principal()
        Dim serial As String = "SUC-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sucursal As String = Preparar.Sucursal(cadena, "CENTRO", serial)
        Dim tablas As String() = {"SAACXC", "SAACXP", "SAPROV", "SATARJ", "SAOPER", "SAESTA"}
        For Each tabla In tablas
            ' With no name and value pairs, Insertar fills every column by its type, so each table
            ' gets two rows that are alike apart from Id.
            Insertar(sucursal, tabla)
            Insertar(sucursal, tabla)
        Next

        Using ventana As frmPrincipal = Abrir()
            ventana.btnMaestro.PerformClick()
        End Using

        Dim saconf = Recibidos("SaconfWs", serial)
        Assert.Single(saconf)
        Assert.Equal("CENTRO", CStr(saconf(0)("Descrip")))
        For Each tabla In tablas
            ' The endpoint is the table name in proper case plus Ws, for example SAACXC gives
            ' SaacxcWs.
            Assert.Equal(2, Recibidos(StrConv(tabla, VbStrConv.ProperCase) & "Ws", serial).Count)
        Next
        Assert.Equal({"SACONF"}.Concat(tablas).Select(Function(t) serial & " | UPLOAD TABLA " & t), Log(cadena))
    End Sub

    <Fact>
    Public Sub UploadFailuresAreLoggedAsTheyHappen()
        ' An empty range: nothing is posted, each table logs that there is nothing to send.
        Dim cadena As String = Principal()
        Preparar.Sucursal(cadena, "CENTRO", "SUC-VACIA")
        Using ventana As frmPrincipal = Abrir()
            ventana.btnSincronizar.PerformClick()
        End Using
        Assert.Contains("SUC-VACIA | MANUAL: SIN FACTURAS POR ACTUALIZAR", Log(cadena))
        Assert.Contains("SUC-VACIA | MANUAL: SIN COMPRAS POR ACTUALIZAR", Log(cadena))

        ' A branch without serial: the web service refuses and its mensaje is logged.
        cadena = Principal()
        Insertar(Preparar.Sucursal(cadena, "CENTRO", ""), "SAESTA")
        Using ventana As frmPrincipal = Abrir()
            ventana.btnMaestro.PerformClick()
        End Using
        ' Only the refusal is logged; the click adds no line for SACONF here.
        Assert.Equal({"SaestaWs: 1 de 1 registros sin Serial"}, Log(cadena))

        ' Nothing answers at varUrl: the exception's message is logged, for SACONF and SAESTA.
        cadena = Principal(url:="http://127.0.0.1:1/")
        Insertar(Preparar.Sucursal(cadena, "CENTRO", "SUC-SINRED"), "SAESTA")
        Using ventana As frmPrincipal = Abrir()
            ventana.btnMaestro.PerformClick()
        End Using
        ' The expected text comes from a real failed request to the same address, so the check
        ' follows the platform's own wording.
        Dim esperado As String = Assert.ThrowsAny(Of Net.WebException)(Function() Net.WebRequest.Create("http://127.0.0.1:1/SaestaWs").GetResponse()).Message
        Assert.Equal({esperado, esperado}, Log(cadena))
    End Sub

End Class
