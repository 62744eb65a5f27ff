<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnInstalar As Button
    Friend WithEvents PanelSql As Panel
    Friend WithEvents lblSqlInfo As Label
    Friend WithEvents imgSql As PictureBox
    Friend WithEvents btnSqlTest As Button
    Friend WithEvents txtSqlClave As TextBox
    Friend WithEvents lblSqlClave As Label
    Friend WithEvents txtSqlUsuario As TextBox
    Friend WithEvents lblSqlUsuario As Label
    Friend WithEvents lblSqlServidor As Label
    Friend WithEvents CmbSqlServidor As ComboBox
    Friend WithEvents PanelInstalar As Panel
    Friend WithEvents lblInstalarInfo As Label
    Friend WithEvents imgInstalar As PictureBox
    Friend WithEvents flxInstalar As DataGridView
    Friend WithEvents imageList As ImageList
    Friend WithEvents btnCerrar As Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetup))
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.btnInstalar = New System.Windows.Forms.Button()
        Me.PanelSql = New System.Windows.Forms.Panel()
        Me.btnSqlEditor = New System.Windows.Forms.Button()
        Me.btnSqlActServer = New System.Windows.Forms.Button()
        Me.lblSqlInfo = New System.Windows.Forms.Label()
        Me.imgSql = New System.Windows.Forms.PictureBox()
        Me.btnSqlTest = New System.Windows.Forms.Button()
        Me.txtSqlClave = New System.Windows.Forms.TextBox()
        Me.lblSqlClave = New System.Windows.Forms.Label()
        Me.txtSqlUsuario = New System.Windows.Forms.TextBox()
        Me.lblSqlUsuario = New System.Windows.Forms.Label()
        Me.lblSqlServidor = New System.Windows.Forms.Label()
        Me.CmbSqlServidor = New System.Windows.Forms.ComboBox()
        Me.PanelInstalar = New System.Windows.Forms.Panel()
        Me.imgInstalar = New System.Windows.Forms.PictureBox()
        Me.lblInstalarInfo = New System.Windows.Forms.Label()
        Me.flxInstalar = New System.Windows.Forms.DataGridView()
        Me.flxColEstado = New System.Windows.Forms.DataGridViewImageColumn()
        Me.flxColProceso = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnCerrar = New System.Windows.Forms.Button()
        Me.pnlProceso = New System.Windows.Forms.Panel()
        Me.ImgProceso = New System.Windows.Forms.PictureBox()
        Me.lblProceso = New System.Windows.Forms.Label()
        Me.imageList = New System.Windows.Forms.ImageList(Me.components)
        Me.PanelSql.SuspendLayout()
        CType(Me.imgSql, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelInstalar.SuspendLayout()
        CType(Me.imgInstalar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.flxInstalar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlProceso.SuspendLayout()
        CType(Me.ImgProceso, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnInstalar
        '
        Me.btnInstalar.BackColor = System.Drawing.Color.Transparent
        Me.btnInstalar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnInstalar.Location = New System.Drawing.Point(340, 250)
        Me.btnInstalar.Name = "btnInstalar"
        Me.btnInstalar.Size = New System.Drawing.Size(100, 25)
        Me.btnInstalar.TabIndex = 5
        Me.btnInstalar.Text = "Instalar"
        Me.btnInstalar.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnInstalar.UseVisualStyleBackColor = False
        '
        'PanelSql
        '
        Me.PanelSql.Controls.Add(Me.btnSqlEditor)
        Me.PanelSql.Controls.Add(Me.btnSqlActServer)
        Me.PanelSql.Controls.Add(Me.lblSqlInfo)
        Me.PanelSql.Controls.Add(Me.btnInstalar)
        Me.PanelSql.Controls.Add(Me.imgSql)
        Me.PanelSql.Controls.Add(Me.btnSqlTest)
        Me.PanelSql.Controls.Add(Me.txtSqlClave)
        Me.PanelSql.Controls.Add(Me.lblSqlClave)
        Me.PanelSql.Controls.Add(Me.txtSqlUsuario)
        Me.PanelSql.Controls.Add(Me.lblSqlUsuario)
        Me.PanelSql.Controls.Add(Me.lblSqlServidor)
        Me.PanelSql.Controls.Add(Me.CmbSqlServidor)
        Me.PanelSql.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelSql.Location = New System.Drawing.Point(15, 15)
        Me.PanelSql.Name = "PanelSql"
        Me.PanelSql.Size = New System.Drawing.Size(440, 280)
        Me.PanelSql.TabIndex = 0
        Me.PanelSql.Visible = False
        '
        'btnSqlEditor
        '
        Me.btnSqlEditor.BackColor = System.Drawing.Color.Transparent
        Me.btnSqlEditor.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSqlEditor.Location = New System.Drawing.Point(0, 250)
        Me.btnSqlEditor.Name = "btnSqlEditor"
        Me.btnSqlEditor.Size = New System.Drawing.Size(100, 25)
        Me.btnSqlEditor.TabIndex = 3
        Me.btnSqlEditor.Text = "Editor"
        Me.btnSqlEditor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSqlEditor.UseVisualStyleBackColor = False
        '
        'btnSqlActServer
        '
        Me.btnSqlActServer.BackColor = System.Drawing.Color.Transparent
        Me.btnSqlActServer.Image = CType(resources.GetObject("btnSqlActServer.Image"), System.Drawing.Image)
        Me.btnSqlActServer.Location = New System.Drawing.Point(414, 85)
        Me.btnSqlActServer.Name = "btnSqlActServer"
        Me.btnSqlActServer.Size = New System.Drawing.Size(26, 26)
        Me.btnSqlActServer.TabIndex = 3
        Me.btnSqlActServer.UseVisualStyleBackColor = False
        '
        'lblSqlInfo
        '
        Me.lblSqlInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSqlInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblSqlInfo.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSqlInfo.Location = New System.Drawing.Point(83, 15)
        Me.lblSqlInfo.Name = "lblSqlInfo"
        Me.lblSqlInfo.Size = New System.Drawing.Size(354, 44)
        Me.lblSqlInfo.TabIndex = 0
        Me.lblSqlInfo.Text = "Por favor indique los datos de acceso al gestor de base de datos instalado en el e" &
    "quipo."
        '
        'imgSql
        '
        Me.imgSql.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.imgSql.BackColor = System.Drawing.Color.Transparent
        Me.imgSql.Image = CType(resources.GetObject("imgSql.Image"), System.Drawing.Image)
        Me.imgSql.Location = New System.Drawing.Point(0, 0)
        Me.imgSql.Name = "imgSql"
        Me.imgSql.Size = New System.Drawing.Size(64, 64)
        Me.imgSql.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.imgSql.TabIndex = 25
        Me.imgSql.TabStop = False
        '
        'btnSqlTest
        '
        Me.btnSqlTest.BackColor = System.Drawing.Color.Transparent
        Me.btnSqlTest.Location = New System.Drawing.Point(148, 250)
        Me.btnSqlTest.Name = "btnSqlTest"
        Me.btnSqlTest.Size = New System.Drawing.Size(150, 25)
        Me.btnSqlTest.TabIndex = 4
        Me.btnSqlTest.Text = "Test de conexión"
        Me.btnSqlTest.UseVisualStyleBackColor = False
        '
        'txtSqlClave
        '
        Me.txtSqlClave.Location = New System.Drawing.Point(148, 160)
        Me.txtSqlClave.Name = "txtSqlClave"
        Me.txtSqlClave.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSqlClave.Size = New System.Drawing.Size(260, 25)
        Me.txtSqlClave.TabIndex = 7
        '
        'lblSqlClave
        '
        Me.lblSqlClave.Location = New System.Drawing.Point(2, 162)
        Me.lblSqlClave.Name = "lblSqlClave"
        Me.lblSqlClave.Size = New System.Drawing.Size(140, 21)
        Me.lblSqlClave.TabIndex = 6
        Me.lblSqlClave.Text = "Clave de acceso"
        Me.lblSqlClave.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSqlUsuario
        '
        Me.txtSqlUsuario.Location = New System.Drawing.Point(148, 124)
        Me.txtSqlUsuario.Name = "txtSqlUsuario"
        Me.txtSqlUsuario.Size = New System.Drawing.Size(260, 25)
        Me.txtSqlUsuario.TabIndex = 5
        '
        'lblSqlUsuario
        '
        Me.lblSqlUsuario.Location = New System.Drawing.Point(2, 126)
        Me.lblSqlUsuario.Name = "lblSqlUsuario"
        Me.lblSqlUsuario.Size = New System.Drawing.Size(140, 21)
        Me.lblSqlUsuario.TabIndex = 4
        Me.lblSqlUsuario.Text = "Usuario"
        Me.lblSqlUsuario.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSqlServidor
        '
        Me.lblSqlServidor.Location = New System.Drawing.Point(2, 88)
        Me.lblSqlServidor.Name = "lblSqlServidor"
        Me.lblSqlServidor.Size = New System.Drawing.Size(140, 21)
        Me.lblSqlServidor.TabIndex = 1
        Me.lblSqlServidor.Text = "Servidor"
        Me.lblSqlServidor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CmbSqlServidor
        '
        Me.CmbSqlServidor.DropDownHeight = 100
        Me.CmbSqlServidor.FormattingEnabled = True
        Me.CmbSqlServidor.IntegralHeight = False
        Me.CmbSqlServidor.Location = New System.Drawing.Point(148, 86)
        Me.CmbSqlServidor.Name = "CmbSqlServidor"
        Me.CmbSqlServidor.Size = New System.Drawing.Size(260, 25)
        Me.CmbSqlServidor.TabIndex = 2
        '
        'PanelInstalar
        '
        Me.PanelInstalar.Controls.Add(Me.imgInstalar)
        Me.PanelInstalar.Controls.Add(Me.lblInstalarInfo)
        Me.PanelInstalar.Controls.Add(Me.flxInstalar)
        Me.PanelInstalar.Controls.Add(Me.btnCerrar)
        Me.PanelInstalar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelInstalar.Location = New System.Drawing.Point(15, 15)
        Me.PanelInstalar.Name = "PanelInstalar"
        Me.PanelInstalar.Size = New System.Drawing.Size(440, 306)
        Me.PanelInstalar.TabIndex = 1
        Me.PanelInstalar.Visible = False
        '
        'imgInstalar
        '
        Me.imgInstalar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.imgInstalar.BackColor = System.Drawing.Color.Transparent
        Me.imgInstalar.Image = CType(resources.GetObject("imgInstalar.Image"), System.Drawing.Image)
        Me.imgInstalar.Location = New System.Drawing.Point(13, 3)
        Me.imgInstalar.Name = "imgInstalar"
        Me.imgInstalar.Size = New System.Drawing.Size(64, 64)
        Me.imgInstalar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.imgInstalar.TabIndex = 26
        Me.imgInstalar.TabStop = False
        '
        'lblInstalarInfo
        '
        Me.lblInstalarInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInstalarInfo.AutoSize = True
        Me.lblInstalarInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblInstalarInfo.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalarInfo.Location = New System.Drawing.Point(108, 25)
        Me.lblInstalarInfo.Name = "lblInstalarInfo"
        Me.lblInstalarInfo.Size = New System.Drawing.Size(264, 14)
        Me.lblInstalarInfo.TabIndex = 0
        Me.lblInstalarInfo.Text = "Finalizando los procesos de instalación..."
        '
        'flxInstalar
        '
        Me.flxInstalar.AllowUserToAddRows = False
        Me.flxInstalar.AllowUserToDeleteRows = False
        Me.flxInstalar.AllowUserToOrderColumns = True
        Me.flxInstalar.AllowUserToResizeColumns = False
        Me.flxInstalar.AllowUserToResizeRows = False
        Me.flxInstalar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.flxInstalar.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.flxInstalar.BackgroundColor = System.Drawing.SystemColors.Window
        Me.flxInstalar.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.flxInstalar.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.flxInstalar.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.flxInstalar.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.flxInstalar.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.flxColEstado, Me.flxColProceso})
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.flxInstalar.DefaultCellStyle = DataGridViewCellStyle6
        Me.flxInstalar.Location = New System.Drawing.Point(4, 88)
        Me.flxInstalar.MultiSelect = False
        Me.flxInstalar.Name = "flxInstalar"
        Me.flxInstalar.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.flxInstalar.RowHeadersVisible = False
        Me.flxInstalar.Size = New System.Drawing.Size(425, 144)
        Me.flxInstalar.TabIndex = 0
        '
        'flxColEstado
        '
        Me.flxColEstado.FillWeight = 25.38071!
        Me.flxColEstado.HeaderText = "Estado"
        Me.flxColEstado.Name = "flxColEstado"
        Me.flxColEstado.ReadOnly = True
        '
        'flxColProceso
        '
        Me.flxColProceso.FillWeight = 174.6193!
        Me.flxColProceso.HeaderText = "Proceso"
        Me.flxColProceso.Name = "flxColProceso"
        Me.flxColProceso.ReadOnly = True
        '
        'btnCerrar
        '
        Me.btnCerrar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCerrar.BackColor = System.Drawing.Color.Transparent
        Me.btnCerrar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCerrar.Location = New System.Drawing.Point(340, 250)
        Me.btnCerrar.Name = "btnCerrar"
        Me.btnCerrar.Size = New System.Drawing.Size(100, 25)
        Me.btnCerrar.TabIndex = 2
        Me.btnCerrar.Text = "Cerrar"
        Me.btnCerrar.UseVisualStyleBackColor = False
        Me.btnCerrar.Visible = False
        '
        'pnlProceso
        '
        Me.pnlProceso.Controls.Add(Me.ImgProceso)
        Me.pnlProceso.Controls.Add(Me.lblProceso)
        Me.pnlProceso.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlProceso.Location = New System.Drawing.Point(15, 295)
        Me.pnlProceso.Name = "pnlProceso"
        Me.pnlProceso.Size = New System.Drawing.Size(440, 26)
        Me.pnlProceso.TabIndex = 1
        Me.pnlProceso.Visible = False
        '
        'ImgProceso
        '
        Me.ImgProceso.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ImgProceso.Image = CType(resources.GetObject("ImgProceso.Image"), System.Drawing.Image)
        Me.ImgProceso.Location = New System.Drawing.Point(2, 3)
        Me.ImgProceso.Name = "ImgProceso"
        Me.ImgProceso.Size = New System.Drawing.Size(20, 20)
        Me.ImgProceso.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.ImgProceso.TabIndex = 113
        Me.ImgProceso.TabStop = False
        Me.ImgProceso.UseWaitCursor = True
        '
        'lblProceso
        '
        Me.lblProceso.BackColor = System.Drawing.Color.Transparent
        Me.lblProceso.Location = New System.Drawing.Point(28, 4)
        Me.lblProceso.Name = "lblProceso"
        Me.lblProceso.Size = New System.Drawing.Size(409, 18)
        Me.lblProceso.TabIndex = 0
        Me.lblProceso.Text = "Descargando..."
        Me.lblProceso.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'imageList
        '
        Me.imageList.ImageStream = CType(resources.GetObject("imageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imageList.TransparentColor = System.Drawing.Color.Transparent
        Me.imageList.Images.SetKeyName(0, "circle_empty.png")
        Me.imageList.Images.SetKeyName(1, "circle_play.png")
        Me.imageList.Images.SetKeyName(2, "circle_check.png")
        Me.imageList.Images.SetKeyName(3, "circle_cancel.png")
        '
        'frmSetup
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 18)
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(470, 326)
        Me.Controls.Add(Me.PanelSql)
        Me.Controls.Add(Me.pnlProceso)
        Me.Controls.Add(Me.PanelInstalar)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmSetup"
        Me.Padding = New System.Windows.Forms.Padding(15, 15, 15, 5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuración Welvitia TPV"
        Me.PanelSql.ResumeLayout(False)
        Me.PanelSql.PerformLayout()
        CType(Me.imgSql, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelInstalar.ResumeLayout(False)
        Me.PanelInstalar.PerformLayout()
        CType(Me.imgInstalar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.flxInstalar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlProceso.ResumeLayout(False)
        CType(Me.ImgProceso, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnSqlActServer As Button
    Friend WithEvents pnlProceso As Panel
    Friend WithEvents lblProceso As Label
    Friend WithEvents ImgProceso As PictureBox
    Friend WithEvents btnSqlEditor As Button
    Friend WithEvents flxColEstado As DataGridViewImageColumn
    Friend WithEvents flxColProceso As DataGridViewTextBoxColumn
End Class
