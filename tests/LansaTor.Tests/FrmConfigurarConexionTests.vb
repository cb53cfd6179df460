''' <summary>
''' Drives frmConfigurarConexion through its buttons against a main catalog from Principal and a
''' separate branch catalog. Probar must report success and put the serial into NroSerialDs, and
''' Agregar, Editar and Eliminar must change RalbeNia_Suc. A grid double-click must load a row back
''' into the fields. Each click runs inside ResponderMensajes, so its message boxes are closed and
''' their texts can be compared.
''' </summary>
Public Class FrmConfigurarConexionTests

    ''' <summary>A double-click on a row of the grid, raised as Mono's grid raises it (CellDoubleClick only).</summary>
    Private Sub DobleClic(grid As DataGridView, fila As Integer)
        ' OnCellDoubleClick is protected, so it is reached by reflection, and cell 1 of the given
        ' row is passed as the clicked cell.
        Dim metodo = GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        metodo.Invoke(grid, New Object() {New DataGridViewCellEventArgs(1, fila)})
    End Sub

    <Fact>
    Public Sub BranchesAreTestedAddedEditedAndDeleted()
        Dim cadena As String = Principal()
        ' As frmPrincipal's Load leaves it before this form opens: the licence server is the stand-in.
        UrlWeb = BuscarUrlConex()
        Dim sucursal As String = NuevoCatalogo("tSucursal")
        Insertar(sucursal, "SACONF", "Descrip", "SUCURSAL NORTE", "NroSerial", "NORTE-1")
        Using ventana As New frmConfigurarConexion
            ventana.Show()
            ventana.txtServer.Text = "127.0.0.1,14330"
            ventana.txtBd.Text = New SqlClient.SqlConnectionStringBuilder(sucursal).InitialCatalog
            ventana.txtUser.Text = "sa"
            ventana.txtPassword.Text = "clave"
            Assert.Equal({"CONEXION: éxitosa con la base de datos."}, ResponderMensajes(Sub() ventana.cmdProbar.PerformClick()))
            ' Insertar added no NroSerialDs column, and a fresh catalog has none, so the probe
            ' must have added the column and copied NroSerial into it.
            Assert.Equal("NORTE-1", BaseDatos.HacerQuery("SELECT NroSerialDs FROM SACONF", sucursal).Rows(0)(0))

            ventana.txtEmpresa.Text = "NORTE"
            ventana.chkActivo.Checked = True
            Assert.Equal({"Registro ingresado con exito..."}, ResponderMensajes(Sub() ventana.cmdAgregar.PerformClick()))
            Dim filas As DataTable = BaseDatos.HacerQuery("SELECT Sucursal,Servidor,Activo FROM RalbeNia_Suc", cadena)
            Assert.Equal(1, filas.Rows.Count)
            Assert.Equal("NORTE", filas.Rows(0)("Sucursal"))
            Assert.Equal(True, filas.Rows(0)("Activo"))
            Assert.Equal(1, ventana.DataGridView1.Rows.Count)

            DobleClic(ventana.DataGridView1, 0)
            Assert.Equal("NORTE", ventana.txtEmpresa.Text)
            ResponderMensajes(Sub() ventana.cmdProbar.PerformClick())
            ventana.txtEmpresa.Text = "NORTE II"
            ventana.chkActivo.Checked = False
            Assert.Equal({"Registro actualizado con exito..."}, ResponderMensajes(Sub() ventana.cmdEditar.PerformClick()))
            filas = BaseDatos.HacerQuery("SELECT Sucursal,Activo FROM RalbeNia_Suc", cadena)
            Assert.Equal("NORTE II", filas.Rows(0)("Sucursal"))
            Assert.Equal(False, filas.Rows(0)("Activo"))

            DobleClic(ventana.DataGridView1, 0)
            ' Every message box of Eliminar is answered whatever its text, and the table must end
            ' up empty.
            ResponderMensajes(Sub() ventana.cmdEliminar.PerformClick())
            Assert.Equal(0, BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc", cadena).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ABranchStoredWithoutActivoIsListedAsInactive()
        Dim cadena As String = Principal()
        Insertar(cadena, "RalbeNia_Suc", "Sucursal", "SIN ESTADO", "Activo", Nothing)
        Insertar(cadena, "RalbeNia_Suc", "Sucursal", "OTRA", "Activo", Nothing)
        Using ventana As New frmConfigurarConexion
            ventana.Show()
            ' Cell 6 holds "0" for both rows whose Activo was stored as NULL, so a missing state
            ' is listed as inactive.
            Assert.Equal({"0", "0"}, ventana.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(f) f.Cells(6).Value))
        End Using
    End Sub

End Class
