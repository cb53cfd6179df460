' The form loads the settings, the licence and the active branches at startup, shows them in the
' status strip and fills the log grid. The two sync buttons each depend on PrepararSucursal: it
' reads the branch row picked in cmbEmpresa and stores that branch's connection string and name in
' the shared CadenaConexSucursal and NombreSucursal values. They then pass that connection string
' to a fixed sequence of Upload_ routines. The tray icon can bring the hidden form back, and the
' menu ends the application.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmPrincipal
    Inherits Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Friend WithEvents StatusStrip As StatusStrip
    Friend WithEvents ToolStripCanal As ToolStripStatusLabel
    Friend WithEvents ToolStripServerLabel As ToolStripStatusLabel
    Friend WithEvents ToolStripServerName As ToolStripStatusLabel
    Friend WithEvents ToolStripBdLabel As ToolStripStatusLabel
    Friend WithEvents ToolStripBdName As ToolStripStatusLabel
    Friend WithEvents ToolStripEmpresaName As ToolStripStatusLabel
    Friend WithEvents ToolStripSerialLabel As ToolStripStatusLabel
    Friend WithEvents ToolStripSerialName As ToolStripStatusLabel
    Friend WithEvents ToolStripDiasLabel As ToolStripStatusLabel
    Friend WithEvents ToolStripDiasName As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel3 As ToolStripStatusLabel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents lblEstado As Label
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents cmdLimpiar As Button
    Friend WithEvents cmdStop As Button
    Friend WithEvents cmdPlay As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents mnuSalir As ToolStripMenuItem
    Friend WithEvents grpSincronizar As GroupBox
    Friend WithEvents btnSincronizar As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents dtpFin As DateTimePicker
    Friend WithEvents Label2 As Label
    Friend WithEvents dtpInicio As DateTimePicker
    Friend WithEvents Label4 As Label
    Friend WithEvents cmbEmpresa As ComboBox
    Friend WithEvents cmdConfig As Button
    Friend WithEvents Id As DataGridViewTextBoxColumn
    Friend WithEvents Descripcion As DataGridViewTextBoxColumn
    Friend WithEvents Fecha As DataGridViewTextBoxColumn
    Friend WithEvents btnMaestro As Button
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents lblDominio As LinkLabel
    Friend WithEvents Label5 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents btnCerrar As PictureBox
    Friend WithEvents Panel6 As Panel
    Private WithEvents NotifyIcon1 As NotifyIcon = New NotifyIcon()

    Public ContextMenu1 As ContextMenu = New ContextMenu()

    Dim varId As Integer = 0
    Dim iteraciones As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmPrincipal_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' These four calls run first and in this order, because the status-strip labels below are
        ' filled from the values they set.
        LeerArchivoConfiguracionBD()
        UrlWeb = BuscarUrlConex()
        BuscarDatosSaint()
        VerificarSerial()
        ' DateDiff counts the day boundaries from FechaDiaWEB to FechaVencimientoWEB. An expiry 30
        ' days after the current date gives 30, and an expiry already passed gives a negative
        ' count.
        varDiasActivos = DateDiff(DateInterval.Day, FechaDiaWEB, FechaVencimientoWEB)
        ToolStripServerName.Text = BDServer
        ToolStripBdName.Text = BDName
        ToolStripEmpresaName.Text = NombreSaint
        ToolStripSerialName.Text = LicSaint
        ToolStripDiasName.Text = varDiasActivos
        ToolStripCanal.Text = CanalInstalador
        CargarSucursales()
        dataRefresh()
    End Sub

    ''' <summary>
    ''' Lists the active branches in cmbEmpresa, as the service walks them.
    ''' </summary>
    Private Sub CargarSucursales()
        ' DisplayMember is set before DataSource so the branch name shows as soon as the rows
        ' bind. Each item is a DataRowView, and PrepararSucursal depends on that.
        cmbEmpresa.DisplayMember = "Sucursal"
        cmbEmpresa.DataSource = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
    End Sub

    ''' <summary>
    ''' Sets the picked branch's connection, name and licence for the uploads; False when no branch
    ''' is picked.
    ''' </summary>
    Private Function PrepararSucursal() As Boolean
        ' TryCast yields Nothing when nothing is selected, for example when the query returned no
        ' active branches, so the method shows a message instead of throwing.
        Dim fila As DataRowView = TryCast(cmbEmpresa.SelectedItem, DataRowView)
        If fila Is Nothing Then
            MessageBox.Show("Seleccione una Sucursal.", "Sistemas", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The string is built from the selected row's Servidor, BaseDatos, Usuario and Clave
        ' columns, so it uses SQL Server login credentials rather than Windows authentication.
        CadenaConexSucursal = "Data Source=" & fila("Servidor") & ";Initial Catalog=" & fila("BaseDatos") & ";User ID =" & fila("Usuario") & ";Password=" & fila("Clave") & ""
        NombreSucursal = fila("Sucursal")
        ' This call runs only after CadenaConexSucursal is set, so it works against the newly
        ' chosen branch.
        BuscarDatosSaintSucursal(CadenaConexSucursal)
        Return True
    End Function

    Private Sub btnSincronizar_Click(sender As Object, e As EventArgs) Handles btnSincronizar.Click
        ' Nothing is uploaded unless a branch is picked. The four uploads then run one after
        ' another on the UI thread, all using the same branch connection.
        If PrepararSucursal() Then
            Upload_Safact(CadenaConexSucursal)
            Upload_Saitemfac(CadenaConexSucursal)
            Upload_Sacomp(CadenaConexSucursal)
            Upload_Saitemcom(CadenaConexSucursal)
        End If
    End Sub

    Private Sub btnMaestro_Click(sender As Object, e As EventArgs) Handles btnMaestro.Click
        ' This is the same guard as the sync button, followed by a separate fixed sequence of
        ' seven uploads.
        If PrepararSucursal() Then
            Upload_Saconf(CadenaConexSucursal)
            Upload_Saacxc(CadenaConexSucursal)
            Upload_Saacxp(CadenaConexSucursal)
            Upload_Saprov(CadenaConexSucursal)
            Upload_Satarj(CadenaConexSucursal)
            Upload_Saoper(CadenaConexSucursal)
            Upload_Saesta(CadenaConexSucursal)
        End If
    End Sub

    Private Sub cmdConfig_Click(sender As Object, e As EventArgs) Handles cmdConfig.Click
        Dim configurar As New frmConfigurarConexion
        ' ShowDialog blocks until the dialog closes, so the branch list reloads only after any
        ' changes are made there.
        configurar.ShowDialog()
        CargarSucursales()
    End Sub

    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon1.DoubleClick
        ' Setting Visible back to True restores the form from the tray.
        Me.Visible = True
    End Sub

    Private Sub mnuSalir_Click(sender As Object, e As EventArgs) Handles mnuSalir.Click
        ' The tray icon is hidden before Application.Exit so it does not stay in the notification
        ' area after the process ends.
        NotifyIcon1.Visible = False
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Reloads the log grid from RalbeNia_Log, newest first.
    ''' </summary>
    Private Sub dataRefresh()
        Dim tabla As DataTable = BaseDatos.HacerQuery("SELECT Id,Descripcion,Fecha FROM RalbeNia_Log ORDER BY Id DESC", CadenaConex)
        ' The grid is unbound and refilled by hand, so clearing it first stops each refresh from
        ' duplicating the rows already shown.
        DataGridView1.Rows.Clear()
        For Each fila As DataRow In tabla.Rows
            ' The values are passed in the same order as the Id, Descripcion and Fecha columns.
            DataGridView1.Rows.Add(fila("Id"), fila("Descripcion"), fila("Fecha"))
        Next
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The Finally block makes sure the base Form is disposed even if disposing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
