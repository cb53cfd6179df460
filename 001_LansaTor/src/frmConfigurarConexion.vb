' Manages the rows of RalbeNia_Suc through a grid and a set of edit fields. Each row holds a
' Sucursal name plus the server, database, user and password of a SQL Server connection. Loading
' the form fills the grid from CadenaConex, and double-clicking a row copies it into the fields.
' Saving follows a fixed order: cmdProbar must first succeed against the typed connection, which
' also prepares NroSerialDs in that database's SACONF table. Only then is cmdAgregar enabled for a
' new entry or cmdEditar for a loaded one, and Limpiar resets every control and reloads the grid
' after each successful change.
Imports System.Net

Public Class frmConfigurarConexion
    Public valor As Integer = 0

    Private Sub frmConfigurarConexion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The link shows whatever BuscarUrlConex returns, and linkUrlWeb_LinkClicked later opens
        ' that same text.
        linkUrlWeb.Text = BuscarUrlConex()
        CargarGrid()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from every row of RalbeNia_Suc. Columns 0 to 6 hold Id, Sucursal,
    ''' Servidor, BaseDatos, Usuario, Clave and an Activo flag stored as the text "0" or "1".
    ''' </summary>
    Private Sub CargarGrid()
        Dim tabla As New DataTable
        Dim sConsul As String = "SELECT * FROM RalbeNia_Suc "
        ' .Copy gives the loop its own DataTable, independent of the one HacerQuery returned.
        tabla = BaseDatos.HacerQuery(sConsul, CadenaConex).Copy

        DataGridView1.Rows.Clear()
        If tabla.Rows.Count > 0 Then
            For i As Integer = 0 To tabla.Rows.Count - 1
                ' While the grid is still empty, the Else branch adds a row, makes it current by
                ' selecting its cell 1, and writes through CurrentRow. Later rows are written by
                ' index to the last row, which is the one just added.
                If DataGridView1.Rows.Count > 0 Then
                    DataGridView1.Rows.Add()
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(0).Value = tabla.Rows(i)("Id")
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(1).Value = tabla.Rows(i)("Sucursal")
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(2).Value = tabla.Rows(i)("Servidor")
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(3).Value = tabla.Rows(i)("BaseDatos")
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(4).Value = tabla.Rows(i)("Usuario")
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(5).Value = tabla.Rows(i)("Clave")
                    ' Activo maps DBNull to "0", False to "0" and anything else to "1", so a NULL
                    ' flag looks the same as an inactive one. The double-click handler compares
                    ' against the text "1".
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(6).Value = If(IsDBNull(tabla.Rows(i)("Activo")), "0", IIf(tabla.Rows(i)("Activo") = False, "0", "1"))
                Else
                    DataGridView1.Rows.Add()
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(1).Selected = True
                    DataGridView1.CurrentRow.Cells(0).Value = tabla.Rows(i)("Id")
                    DataGridView1.CurrentRow.Cells(1).Value = tabla.Rows(i)("Sucursal")
                    DataGridView1.CurrentRow.Cells(2).Value = tabla.Rows(i)("Servidor")
                    DataGridView1.CurrentRow.Cells(3).Value = tabla.Rows(i)("BaseDatos")
                    DataGridView1.CurrentRow.Cells(4).Value = tabla.Rows(i)("Usuario")
                    DataGridView1.CurrentRow.Cells(5).Value = tabla.Rows(i)("Clave")
                    DataGridView1.CurrentRow.Cells(6).Value = If(IsDBNull(tabla.Rows(i)("Activo")), "0", IIf(tabla.Rows(i)("Activo") = False, "0", "1"))
                End If

            Next
        End If

    End Sub

    Private Sub cmdCerrar_Click(sender As Object, e As EventArgs) Handles cmdCerrar.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Bound to both double-click events of the grid, so one double-click can run it twice. It
    ''' copies the first selected row into the edit fields.
    ''' </summary>
    Private Sub DataGridView1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick, DataGridView1.CellDoubleClick
        If DataGridView1.SelectedRows.Count > 0 Then
            txtId.Text = DataGridView1.SelectedRows(0).Cells(0).Value
            txtEmpresa.Text = DataGridView1.SelectedRows(0).Cells(1).Value
            txtServer.Text = DataGridView1.SelectedRows(0).Cells(2).Value
            txtBd.Text = DataGridView1.SelectedRows(0).Cells(3).Value
            txtUser.Text = DataGridView1.SelectedRows(0).Cells(4).Value
            txtPassword.Text = DataGridView1.SelectedRows(0).Cells(5).Value

            ' A row with an empty Id leaves chkActivo and cmdEliminar as they were, so such a row
            ' can't be deleted from here.
            If txtId.Text = "" Then

            Else
                ' BDActivo is declared outside this form and keeps the "0" or "1" text of the
                ' loaded row.
                BDActivo = DataGridView1.SelectedRows(0).Cells(6).Value
                If BDActivo = "1" Then
                    chkActivo.Checked = True
                Else
                    chkActivo.Checked = False
                End If
                cmdEliminar.Enabled = True
            End If


        End If

    End Sub

    ''' <summary>
    ''' Checks server, database and user in that order and focuses the first empty one. The password
    ''' may be left empty.
    ''' </summary>
    Private Sub cmdProbar_Click(sender As Object, e As EventArgs) Handles cmdProbar.Click
        If txtServer.Text = "" Then
            MessageBox.Show(("El Nombre del Servidor es Requerido."), "DsPrecios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtServer.Focus()
        ElseIf txtBd.Text = "" Then
            MessageBox.Show(("El Nombre de la Base de Datos es Requerido."), "DsPrecios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtBd.Focus()
        ElseIf txtUser.Text = "" Then
            MessageBox.Show(("El Nombre del Usuario es Requerido."), "DsPrecios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtUser.Focus()
        Else
            Cursor.Current = Cursors.WaitCursor
            ' After a successful test the connection fields and grid stay locked, so the tested
            ' values are the ones saved; only Limpiar unlocks them.
            txtServer.Enabled = False
            txtBd.Enabled = False
            txtUser.Enabled = False
            txtPassword.Enabled = False
            DataGridView1.Enabled = False

            ' Example: server SRV1, database DB1, user U1 and an empty password give "Data
            ' Source=SRV1;Initial Catalog=DB1;User ID =U1;Password=".
            CadenaConexProbar = "Data Source=" & txtServer.Text & ";Initial Catalog=" & txtBd.Text & ";User ID =" & txtUser.Text & ";Password=" & txtPassword.Text & ""
            ' On failure the fields are unlocked for correction but the grid stays disabled.
            ' chkActivo is cleared and disabled, since Activo can only be chosen after a passing
            ' test.
            If Not BaseDatos.ProbarConexion(CadenaConexProbar) Then
                MsgBox("ERROR: conectando con la base de datos. Verifique.", vbCritical)
                cmdProbar.Enabled = True
                txtServer.Enabled = True
                txtBd.Enabled = True
                txtUser.Enabled = True
                txtPassword.Enabled = True
                chkActivo.Enabled = False
                chkActivo.Checked = False

            Else
                MsgBox("CONEXION: éxitosa con la base de datos.", vbInformation)
                cmdProbar.Enabled = False
                chkActivo.Enabled = True

                ' Runs on every successful test, against the tested database rather than
                ' CadenaConex. When NroSerialDs already exists SQL Server rejects the ALTER, and
                ' the result of NonQuery is not checked.
                BaseDatos.NonQuery("ALTER TABLE [dbo].[SACONF] ADD NroSerialDs varchar(25) null ", CadenaConexProbar)
                Dim tablaDs As New DataTable
                Dim sConsulDs As String = "SELECT IsNull(NroSerialDs,'') as NroSerialDs FROM SACONF "
                tablaDs = BaseDatos.HacerQuery(sConsulDs, CadenaConexProbar)

                ' Only the first SACONF row is checked. When its NroSerialDs is empty, NroSerial
                ' is copied into NroSerialDs for every row of the table.
                If tablaDs.Rows.Count > 0 Then
                    If tablaDs.Rows(0)("NroSerialDs") = "" Then
                        BaseDatos.NonQuery("UPDATE SACONF SET NroSerialDs = NroSerial ", CadenaConexProbar)
                    End If
                End If

                ' An empty txtId means the fields hold a new entry, so cmdAgregar is enabled;
                ' otherwise the loaded row is saved through cmdEditar.
                If txtId.Text = "" Then
                    cmdAgregar.Enabled = True
                Else
                    cmdEditar.Enabled = True
                End If

                txtEmpresa.SelectAll()
                txtEmpresa.Focus()
            End If
            Cursor.Current = Cursors.Default

        End If
    End Sub

    Private Sub cmdLimpiar_Click(sender As Object, e As EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' Returns the form to its starting state: cmdProbar is the only action button enabled, the
    ''' fields are empty and editable, chkActivo is off and disabled, and the grid is reloaded.
    ''' </summary>
    Private Sub Limpiar()
        DataGridView1.Enabled = True
        cmdProbar.Enabled = True
        cmdAgregar.Enabled = False
        cmdEditar.Enabled = False
        cmdEliminar.Enabled = False

        txtServer.Enabled = True
        txtBd.Enabled = True
        txtUser.Enabled = True
        txtPassword.Enabled = True

        txtId.Text = ""
        txtServer.Text = ""
        txtBd.Text = ""
        txtUser.Text = ""
        txtPassword.Text = ""
        txtEmpresa.Text = ""
        chkActivo.Checked = False
        chkActivo.Enabled = False
        CargarGrid()
    End Sub

    ''' <summary>
    ''' Also requires txtEmpresa, which cmdProbar does not check.
    ''' </summary>
    Private Sub cmdEditar_Click(sender As Object, e As EventArgs) Handles cmdEditar.Click
        If txtServer.Text = "" Then
            MessageBox.Show("Debe Agregar el nombre del Servidor.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf txtBd.Text = "" Then
            MessageBox.Show("Debe Agregar el nombre de la Base de Datos.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf txtUser.Text = "" Then
            MessageBox.Show("Debe Agregar el Usuario del SQL.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf txtEmpresa.Text = "" Then
            MessageBox.Show("Debe Agregar el nombre de la Conexión.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Cursor.Current = Cursors.WaitCursor
            ' Each value passes through TextoSql before being placed between single quotes.
            ' proceso keeps the result of this first UPDATE only, and the branch taken when it is
            ' False reports success.
            Dim proceso = BaseDatos.NonQuery("UPDATE RalbeNia_Suc SET Sucursal='" & TextoSql(txtEmpresa.Text) & "',Servidor='" & TextoSql(txtServer.Text) & "',BaseDatos='" & TextoSql(txtBd.Text) & "', Usuario='" & TextoSql(txtUser.Text) & "', Clave='" & TextoSql(txtPassword.Text) & "' WHERE Id='" & TextoSql(txtId.Text) & "' ", CadenaConex)

            ' Activo is written by a second UPDATE whose result is not checked.
            If chkActivo.Checked = True Then
                BaseDatos.NonQuery("UPDATE RalbeNia_Suc SET Activo=1 WHERE Id='" & TextoSql(txtId.Text) & "' ", CadenaConex)
            Else
                BaseDatos.NonQuery("UPDATE RalbeNia_Suc SET Activo=0 WHERE Id='" & TextoSql(txtId.Text) & "' ", CadenaConex)
            End If

            ' Called after both updates, whether or not they succeeded.
            LeerArchivoConfiguracionBD()
            If proceso = False Then
                MessageBox.Show("Registro actualizado con exito...", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Limpiar()
            Else
                MessageBox.Show("Ocurrio un error al actualizar el registro.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Cursor.Current = Cursors.Default
        End If
    End Sub

    Private Sub cmdEliminar_Click(sender As Object, e As EventArgs) Handles cmdEliminar.Click
        ' Deletes by txtId, which holds a value only after a row with an Id was double-clicked. A
        ' False result shows the message and then calls Limpiar.
        Dim proceso = BaseDatos.NonQuery("DELETE FROM RalbeNia_Suc  WHERE Id='" & TextoSql(txtId.Text) & "' ", CadenaConex)
        If proceso = False Then
            MessageBox.Show("Registro actualizado con exito...", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Limpiar()
        Else
            MessageBox.Show("Ocurrio un error al eliminar el registro.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub cmdAgregar_Click(sender As Object, e As EventArgs) Handles cmdAgregar.Click
        If txtServer.Text = "" Then
            MessageBox.Show("Debe Agregar el nombre del Servidor.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf txtBd.Text = "" Then
            MessageBox.Show("Debe Agregar el nombre de la Base de Datos.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf txtUser.Text = "" Then
            MessageBox.Show("Debe Agregar el Usuario del SQL.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf txtEmpresa.Text = "" Then
            MessageBox.Show("Debe Agregar el nombre de la Conexión.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else

            Dim activo = False
            If chkActivo.Checked = True Then
                activo = True
            Else
                activo = False
            End If

            ' activo is concatenated as a Boolean, so the literal becomes the text 'True' or
            ' 'False'. Id is not listed, so its value comes from the table itself.
            Dim proceso = BaseDatos.NonQuery("INSERT INTO RalbeNia_Suc (Sucursal,Servidor,BaseDatos,Usuario,Clave,Activo) VALUES ('" & TextoSql(txtEmpresa.Text) & "','" & TextoSql(txtServer.Text) & "','" & TextoSql(txtBd.Text) & "','" & TextoSql(txtUser.Text) & "','" & TextoSql(txtPassword.Text) & "','" & activo & "' ) ", CadenaConex)

            If proceso = False Then
                ' After a successful insert, the typed connection is rebuilt into
                ' CadenaConexSucursal and passed to BuscarDatosSaintSucursal. That call comes
                ' first because RegistrarLicenciaWEB then receives NombreSaintSucursal and
                ' LicSucursal; the Boolean result of the registration is ignored.
                CadenaConexSucursal = "Data Source=" & txtServer.Text & ";Initial Catalog=" & txtBd.Text & ";User ID =" & txtUser.Text & ";Password=" & txtPassword.Text & ""
                BuscarDatosSaintSucursal(CadenaConexSucursal)
                RegistrarLicenciaWEB(NombreSaintSucursal, LicSucursal)
                MessageBox.Show("Registro ingresado con exito...", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Limpiar()
            Else
                MessageBox.Show("Ocurrio un error al eliminar el registro.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Doubles each single quote, so Rio's becomes Rio''s, which SQL Server reads back as one quote
    ''' inside a quoted literal.
    ''' </summary>
    Private Function TextoSql(valorTexto As String) As String
        Return valorTexto.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Leaves valor unchanged when no row is loaded; otherwise it sets valor to 0.
    ''' </summary>
    Private Sub chkBD_CheckedChanged(sender As Object, e As EventArgs)
        If txtId.Text = "" Then
            Exit Sub
        End If
        valor = 0
    End Sub

    Private Sub linkUrlWeb_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles linkUrlWeb.LinkClicked
        linkUrlWeb.LinkVisited = True
        ' Process.Start hands the text to the shell, so a URL opens in the default browser.
        System.Diagnostics.Process.Start(linkUrlWeb.Text)
    End Sub

    ''' <summary>
    ''' Registrar la licencia en la bd de la pagina web
    ''' </summary>
    Private Function RegistrarLicenciaWEB(Empresa As String, Licencia As String)
        Dim oDes As New Simple3Des("DsPrecios")
        Try

            ' Empresa and Licencia are appended to the query as given, and codsistema is fixed at
            ' 6.
            Dim UrlApi As String = UrlWeb & "GuardarLicencia?id_usuario=" & CodUsuarioWEB & "&codsistema=6&cliente=" & Empresa & "&serial=" & Licencia

            Dim MsgJson As String = ""
            Dim jsonWEBToken As String

            Dim arrJson(0) As String
            Dim clienteWeb As New System.Net.WebClient
            clienteWeb.Encoding = System.Text.Encoding.UTF8

            Dim solicitudWeb As WebRequest = WebRequest.Create(UrlApi)
            ' The request goes through the system proxy settings.
            solicitudWeb.Proxy = WebRequest.GetSystemWebProxy
            solicitudWeb.Method = "GET"
            Dim objStreamWEB As IO.Stream = solicitudWeb.GetResponse.GetResponseStream()
            Dim objReaderWeb As New IO.StreamReader(objStreamWEB)
            Dim linea_actualWeb As String = ""
            Dim lineaWeb As String = ""
            Dim ind2 As Integer = 0

            ' Only the first line of the response is read, so the whole JSON reply has to arrive
            ' on that line to be parsed.
            linea_actualWeb = objReaderWeb.ReadLine()
            Dim resultadoWEBToken = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(linea_actualWeb)

            Dim product As Newtonsoft.Json.Linq.JToken
            Dim Error1 As String = ""
            Dim ErrorMensaje As String = ""
            Dim fecha_act As String = ""
            Dim fecha_venc As String = ""
            Dim ind As Integer = 0

            ' Each element is parsed as an object, and its fields overwrite those of the previous
            ' one, so only the last element decides the result. An empty array leaves Error1 as
            ' empty text.
            For Each JsonObj In resultadoWEBToken
                product = Newtonsoft.Json.Linq.JObject.Parse(JsonObj.ToString())
                Error1 = product.SelectToken("Error")
                ErrorMensaje = product.SelectToken("ErrorMensaje")
                fecha_act = product.SelectToken("fecha_act")
                fecha_venc = product.SelectToken("fecha_venc")
                ind = ind + 1
            Next

            ' Only the text "True" in Error counts as a failure. A missing or empty Error returns
            ' True.
            If Error1 = "True" Then
                Return False
            Else

                Return True
            End If


        Catch ex As Exception
            ' Any exception, including a network error or unparsable JSON, shows one message and
            ' returns False.
            MessageBox.Show("Error al registrar en la web.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
End Class
