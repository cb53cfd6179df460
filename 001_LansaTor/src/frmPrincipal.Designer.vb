Partial Public Class frmPrincipal

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripCanal = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripServerLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripServerName = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripBdLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripBdName = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripEmpresaName = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripSerialLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripSerialName = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripDiasLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripDiasName = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuSalir = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnCerrar = New System.Windows.Forms.PictureBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblEstado = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblDominio = New System.Windows.Forms.LinkLabel()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmdPlay = New System.Windows.Forms.Button()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.cmdLimpiar = New System.Windows.Forms.Button()
        Me.grpSincronizar = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbEmpresa = New System.Windows.Forms.ComboBox()
        Me.cmdConfig = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dtpInicio = New System.Windows.Forms.DateTimePicker()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dtpFin = New System.Windows.Forms.DateTimePicker()
        Me.btnSincronizar = New System.Windows.Forms.Button()
        Me.btnMaestro = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.Id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Descripcion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Fecha = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.grpSincronizar.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnCerrar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripCanal, Me.ToolStripServerLabel, Me.ToolStripServerName, Me.ToolStripBdLabel, Me.ToolStripBdName, Me.ToolStripEmpresaName, Me.ToolStripSerialLabel, Me.ToolStripSerialName, Me.ToolStripDiasLabel, Me.ToolStripDiasName, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 539)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(784, 22)
        '
        'ToolStripCanal
        '
        Me.ToolStripCanal.Name = "ToolStripCanal"
        Me.ToolStripCanal.Text = ""
        '
        'ToolStripServerLabel
        '
        Me.ToolStripServerLabel.Name = "ToolStripServerLabel"
        Me.ToolStripServerLabel.Text = "Servidor:"
        Me.ToolStripServerLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        '
        'ToolStripServerName
        '
        Me.ToolStripServerName.Name = "ToolStripServerName"
        Me.ToolStripServerName.Text = ""
        '
        'ToolStripBdLabel
        '
        Me.ToolStripBdLabel.Name = "ToolStripBdLabel"
        Me.ToolStripBdLabel.Text = "Base de Datos:"
        Me.ToolStripBdLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        '
        'ToolStripBdName
        '
        Me.ToolStripBdName.Name = "ToolStripBdName"
        Me.ToolStripBdName.Text = ""
        '
        'ToolStripEmpresaName
        '
        Me.ToolStripEmpresaName.Name = "ToolStripEmpresaName"
        Me.ToolStripEmpresaName.Text = ""
        '
        'ToolStripSerialLabel
        '
        Me.ToolStripSerialLabel.Name = "ToolStripSerialLabel"
        Me.ToolStripSerialLabel.Text = "Serial:"
        Me.ToolStripSerialLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        '
        'ToolStripSerialName
        '
        Me.ToolStripSerialName.Name = "ToolStripSerialName"
        Me.ToolStripSerialName.Text = ""
        '
        'ToolStripDiasLabel
        '
        Me.ToolStripDiasLabel.Name = "ToolStripDiasLabel"
        Me.ToolStripDiasLabel.Text = "Días:"
        Me.ToolStripDiasLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        '
        'ToolStripDiasName
        '
        Me.ToolStripDiasName.Name = "ToolStripDiasName"
        Me.ToolStripDiasName.Text = ""
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Text = "|"
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Text = "|"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSalir})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(784, 24)
        '
        'mnuSalir
        '
        Me.mnuSalir.Name = "mnuSalir"
        Me.mnuSalir.Text = "Salir"
        '
        'Panel1
        '
        Me.Panel1.Location = New System.Drawing.Point(0, 24)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(784, 56)
        Me.Panel1.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.btnCerrar)
        Me.Panel1.Controls.Add(Me.Panel3)
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(8, 4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(64, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(400, 24)
        Me.Label1.Text = "Sincronizador de Sucursales"
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        '
        'btnCerrar
        '
        Me.btnCerrar.Location = New System.Drawing.Point(748, 12)
        Me.btnCerrar.Name = "btnCerrar"
        Me.btnCerrar.Size = New System.Drawing.Size(28, 28)
        Me.btnCerrar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCerrar.BackColor = System.Drawing.Color.Firebrick
        Me.btnCerrar.TabStop = False
        '
        'Panel3
        '
        Me.Panel3.Location = New System.Drawing.Point(0, 52)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(784, 4)
        Me.Panel3.BackColor = System.Drawing.Color.LightSteelBlue
        '
        'Panel6
        '
        Me.Panel6.Location = New System.Drawing.Point(12, 88)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(4, 150)
        Me.Panel6.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel6.Controls.Add(Me.PictureBox3)
        '
        'PictureBox3
        '
        Me.PictureBox3.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(4, 4)
        Me.PictureBox3.TabStop = False
        '
        'grpSincronizar
        '
        Me.grpSincronizar.Location = New System.Drawing.Point(24, 84)
        Me.grpSincronizar.Name = "grpSincronizar"
        Me.grpSincronizar.Size = New System.Drawing.Size(440, 154)
        Me.grpSincronizar.Text = "Sincronización Manual"
        Me.grpSincronizar.Controls.Add(Me.Label4)
        Me.grpSincronizar.Controls.Add(Me.cmbEmpresa)
        Me.grpSincronizar.Controls.Add(Me.cmdConfig)
        Me.grpSincronizar.Controls.Add(Me.Label2)
        Me.grpSincronizar.Controls.Add(Me.dtpInicio)
        Me.grpSincronizar.Controls.Add(Me.Label3)
        Me.grpSincronizar.Controls.Add(Me.dtpFin)
        Me.grpSincronizar.Controls.Add(Me.btnSincronizar)
        Me.grpSincronizar.Controls.Add(Me.btnMaestro)
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(10, 26)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 13)
        Me.Label4.Text = "Sucursal"
        Me.Label4.AutoSize = True
        '
        'cmbEmpresa
        '
        Me.cmbEmpresa.Location = New System.Drawing.Point(80, 22)
        Me.cmbEmpresa.Name = "cmbEmpresa"
        Me.cmbEmpresa.Size = New System.Drawing.Size(260, 21)
        Me.cmbEmpresa.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmpresa.TabIndex = 0
        '
        'cmdConfig
        '
        Me.cmdConfig.Location = New System.Drawing.Point(348, 20)
        Me.cmdConfig.Name = "cmdConfig"
        Me.cmdConfig.Size = New System.Drawing.Size(84, 25)
        Me.cmdConfig.Text = "Configurar"
        Me.cmdConfig.TabIndex = 1
        Me.cmdConfig.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.Text = "Desde"
        Me.Label2.AutoSize = True
        '
        'dtpInicio
        '
        Me.dtpInicio.Location = New System.Drawing.Point(80, 58)
        Me.dtpInicio.Name = "dtpInicio"
        Me.dtpInicio.Size = New System.Drawing.Size(110, 20)
        Me.dtpInicio.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpInicio.CustomFormat = "dd/MM/yyyy"
        Me.dtpInicio.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(200, 62)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 13)
        Me.Label3.Text = "Hasta"
        Me.Label3.AutoSize = True
        '
        'dtpFin
        '
        Me.dtpFin.Location = New System.Drawing.Point(250, 58)
        Me.dtpFin.Name = "dtpFin"
        Me.dtpFin.Size = New System.Drawing.Size(110, 20)
        Me.dtpFin.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFin.CustomFormat = "dd/MM/yyyy"
        Me.dtpFin.TabIndex = 3
        '
        'btnSincronizar
        '
        Me.btnSincronizar.Location = New System.Drawing.Point(80, 100)
        Me.btnSincronizar.Name = "btnSincronizar"
        Me.btnSincronizar.Size = New System.Drawing.Size(170, 34)
        Me.btnSincronizar.Text = "Sincronizar Facturas y Compras"
        Me.btnSincronizar.TabIndex = 4
        Me.btnSincronizar.UseVisualStyleBackColor = True
        '
        'btnMaestro
        '
        Me.btnMaestro.Location = New System.Drawing.Point(258, 100)
        Me.btnMaestro.Name = "btnMaestro"
        Me.btnMaestro.Size = New System.Drawing.Size(174, 34)
        Me.btnMaestro.Text = "Sincronizar Maestros"
        Me.btnMaestro.TabIndex = 5
        Me.btnMaestro.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Location = New System.Drawing.Point(472, 84)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(300, 70)
        Me.GroupBox3.Text = "Servicio"
        Me.GroupBox3.Controls.Add(Me.cmdPlay)
        Me.GroupBox3.Controls.Add(Me.cmdStop)
        Me.GroupBox3.Controls.Add(Me.cmdLimpiar)
        '
        'cmdPlay
        '
        Me.cmdPlay.Location = New System.Drawing.Point(10, 24)
        Me.cmdPlay.Name = "cmdPlay"
        Me.cmdPlay.Size = New System.Drawing.Size(88, 32)
        Me.cmdPlay.Text = "Iniciar"
        Me.cmdPlay.UseVisualStyleBackColor = True
        '
        'cmdStop
        '
        Me.cmdStop.Location = New System.Drawing.Point(106, 24)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(88, 32)
        Me.cmdStop.Text = "Detener"
        Me.cmdStop.UseVisualStyleBackColor = True
        '
        'cmdLimpiar
        '
        Me.cmdLimpiar.Location = New System.Drawing.Point(202, 24)
        Me.cmdLimpiar.Name = "cmdLimpiar"
        Me.cmdLimpiar.Size = New System.Drawing.Size(88, 32)
        Me.cmdLimpiar.Text = "Limpiar"
        Me.cmdLimpiar.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(472, 160)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(300, 78)
        Me.GroupBox2.Text = "Estado"
        Me.GroupBox2.Controls.Add(Me.lblEstado)
        Me.GroupBox2.Controls.Add(Me.ProgressBar1)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.lblDominio)
        '
        'lblEstado
        '
        Me.lblEstado.Location = New System.Drawing.Point(10, 20)
        Me.lblEstado.Name = "lblEstado"
        Me.lblEstado.Size = New System.Drawing.Size(280, 13)
        Me.lblEstado.Text = ""
        Me.lblEstado.AutoSize = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(10, 36)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(280, 14)
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(10, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(50, 13)
        Me.Label5.Text = "Dominio:"
        Me.Label5.AutoSize = True
        '
        'lblDominio
        '
        Me.lblDominio.Location = New System.Drawing.Point(66, 56)
        Me.lblDominio.Name = "lblDominio"
        Me.lblDominio.Size = New System.Drawing.Size(220, 13)
        Me.lblDominio.Text = ""
        Me.lblDominio.AutoSize = True
        Me.lblDominio.TabStop = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(12, 244)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(760, 290)
        Me.GroupBox1.Text = "Registro de Actividad"
        Me.GroupBox1.Controls.Add(Me.DataGridView1)
        '
        'DataGridView1
        '
        Me.DataGridView1.Location = New System.Drawing.Point(8, 18)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(744, 264)
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Id, Me.Descripcion, Me.Fecha})
        '
        'Id
        '
        Me.Id.HeaderText = "Id"
        Me.Id.Name = "Id"
        Me.Id.ReadOnly = True
        Me.Id.Width = 50
        '
        'Descripcion
        '
        Me.Descripcion.HeaderText = "Descripción"
        Me.Descripcion.Name = "Descripcion"
        Me.Descripcion.ReadOnly = True
        Me.Descripcion.Width = 520
        '
        'Fecha
        '
        Me.Fecha.HeaderText = "Fecha"
        Me.Fecha.Name = "Fecha"
        Me.Fecha.ReadOnly = True
        Me.Fecha.Width = 150
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = System.Drawing.SystemIcons.Application
        Me.NotifyIcon1.Text = "Sincronizador de Sucursales"
        Me.NotifyIcon1.Visible = True
        '
        'frmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.grpSincronizar)
        Me.Controls.Add(Me.Panel6)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sincronizador de Sucursales"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnCerrar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.grpSincronizar.ResumeLayout(False)
        Me.grpSincronizar.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
