<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        Me.notifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.lblMessages = New System.Windows.Forms.Label()
        Me.timerClosed = New System.Windows.Forms.Timer(Me.components)
        Me.progressBar = New System.Windows.Forms.ProgressBar()
        Me.imgMain = New System.Windows.Forms.PictureBox()
        Me.timerWait = New System.Windows.Forms.Timer(Me.components)
        CType(Me.imgMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'notifyIcon
        '
        Me.notifyIcon.Icon = CType(resources.GetObject("notifyIcon.Icon"), System.Drawing.Icon)
        Me.notifyIcon.Text = "Iniciando..."
        Me.notifyIcon.Visible = True
        '
        'lblMessages
        '
        Me.lblMessages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMessages.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessages.Location = New System.Drawing.Point(68, 9)
        Me.lblMessages.Name = "lblMessages"
        Me.lblMessages.Size = New System.Drawing.Size(257, 53)
        Me.lblMessages.TabIndex = 0
        Me.lblMessages.Text = "Conectando..."
        Me.lblMessages.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'timerClosed
        '
        Me.timerClosed.Interval = 5000
        '
        'progressBar
        '
        Me.progressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progressBar.Location = New System.Drawing.Point(11, 68)
        Me.progressBar.Name = "progressBar"
        Me.progressBar.Size = New System.Drawing.Size(314, 16)
        Me.progressBar.Step = 5
        Me.progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.progressBar.TabIndex = 1
        '
        'imgMain
        '
        Me.imgMain.Image = CType(resources.GetObject("imgMain.Image"), System.Drawing.Image)
        Me.imgMain.Location = New System.Drawing.Point(11, 15)
        Me.imgMain.Name = "imgMain"
        Me.imgMain.Size = New System.Drawing.Size(51, 41)
        Me.imgMain.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.imgMain.TabIndex = 2
        Me.imgMain.TabStop = False
        '
        'timerWait
        '
        Me.timerWait.Enabled = True
        Me.timerWait.Interval = 1000
        '
        'frmUpdate
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(334, 90)
        Me.ControlBox = False
        Me.Controls.Add(Me.imgMain)
        Me.Controls.Add(Me.progressBar)
        Me.Controls.Add(Me.lblMessages)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmUpdate"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Actualización Welvitia TPV"
        Me.TopMost = True
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.imgMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents notifyIcon As NotifyIcon
    Friend WithEvents lblMessages As Label
    Friend WithEvents timerClosed As Timer
    Friend WithEvents progressBar As ProgressBar
    Friend WithEvents imgMain As PictureBox
    Friend WithEvents timerWait As Timer
End Class
