''' <summary>
''' Asks for the connection when configuracion.ini is missing or unreadable, and writes it.
''' </summary>
Public Class frmBdConex
    ''' <summary>
    ''' Becomes True only after a working connection is saved, and FormClosed reads it.
    ''' </summary>
    Private Guardado As Boolean = False

    ''' <summary>
    ''' Checks run in order and stop at the first empty required field, while the password may be
    ''' left empty.
    ''' </summary>
    Private Sub cmdGuardar_Click(sender As Object, e As EventArgs) Handles cmdGuardar.Click
        If txtServer.Text = "" Then
            MessageBox.Show(("El Nombre del Servidor es Requerido."), "DsPrecios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtServer.Focus()
        ElseIf txtBd.Text = "" Then
            MessageBox.Show(("El Nombre de la Base de Datos es Requerido."), "DsPrecios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtBd.Focus()
        ElseIf txtUser.Text = "" Then
            MessageBox.Show(("El Nombre del Usuario es Requerido."), "DsPrecios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtUser.Focus()
        ElseIf Not BaseDatos.ProbarConexion("Data Source=" & txtServer.Text & ";Initial Catalog=" & txtBd.Text & ";User ID =" & txtUser.Text & ";Password=" & txtPassword.Text & "") Then
            MsgBox("ERROR: conectando con la base de datos. Verifique.", vbCritical)
        Else
            CrearArchivoConfiguracionBD(txtServer.Text, txtBd.Text, txtUser.Text, txtPassword.Text, txtUrl.Text)
            LeerArchivoConfiguracionBD()
            ' Must be set before Close, because Close raises FormClosed at once.
            Guardado = True
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        Me.Close()
    End Sub

    Private Sub frmBdConex_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Any close without a save, whether by Cancel or the window's close button, ends the whole
        ' program with End.
        If Not Guardado Then
            End
        End If
    End Sub
End Class
