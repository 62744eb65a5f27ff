<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditorSql
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditorSql))
        Me.spContenedor = New System.Windows.Forms.SplitContainer()
        Me.txtSentencia = New System.Windows.Forms.TextBox()
        Me.tctrResultado = New System.Windows.Forms.TabControl()
        Me.tpagResultados = New System.Windows.Forms.TabPage()
        Me.gridResultado = New System.Windows.Forms.DataGridView()
        Me.tpagMensajes = New System.Windows.Forms.TabPage()
        Me.txtResultado = New System.Windows.Forms.TextBox()
        Me.tsOpciones = New System.Windows.Forms.ToolStrip()
        Me.cmbBaseDatos = New System.Windows.Forms.ToolStripComboBox()
        Me.tbtnEjecutar = New System.Windows.Forms.ToolStripButton()
        Me.tSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tbtnVaciar = New System.Windows.Forms.ToolStripButton()
        CType(Me.spContenedor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spContenedor.Panel1.SuspendLayout()
        Me.spContenedor.Panel2.SuspendLayout()
        Me.spContenedor.SuspendLayout()
        Me.tctrResultado.SuspendLayout()
        Me.tpagResultados.SuspendLayout()
        CType(Me.gridResultado, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpagMensajes.SuspendLayout()
        Me.tsOpciones.SuspendLayout()
        Me.SuspendLayout()
        '
        'spContenedor
        '
        Me.spContenedor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spContenedor.Location = New System.Drawing.Point(0, 28)
        Me.spContenedor.Margin = New System.Windows.Forms.Padding(4)
        Me.spContenedor.Name = "spContenedor"
        Me.spContenedor.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spContenedor.Panel1
        '
        Me.spContenedor.Panel1.Controls.Add(Me.txtSentencia)
        Me.spContenedor.Panel1.Padding = New System.Windows.Forms.Padding(10, 10, 10, 5)
        Me.spContenedor.Panel1MinSize = 50
        '
        'spContenedor.Panel2
        '
        Me.spContenedor.Panel2.Controls.Add(Me.tctrResultado)
        Me.spContenedor.Panel2.Padding = New System.Windows.Forms.Padding(10, 5, 10, 10)
        Me.spContenedor.Panel2MinSize = 50
        Me.spContenedor.Size = New System.Drawing.Size(784, 533)
        Me.spContenedor.SplitterDistance = 223
        Me.spContenedor.SplitterWidth = 5
        Me.spContenedor.TabIndex = 1
        '
        'txtSentencia
        '
        Me.txtSentencia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSentencia.Location = New System.Drawing.Point(10, 10)
        Me.txtSentencia.Margin = New System.Windows.Forms.Padding(4)
        Me.txtSentencia.Multiline = True
        Me.txtSentencia.Name = "txtSentencia"
        Me.txtSentencia.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSentencia.Size = New System.Drawing.Size(764, 208)
        Me.txtSentencia.TabIndex = 0
        '
        'tctrResultado
        '
        Me.tctrResultado.Controls.Add(Me.tpagResultados)
        Me.tctrResultado.Controls.Add(Me.tpagMensajes)
        Me.tctrResultado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tctrResultado.Location = New System.Drawing.Point(10, 5)
        Me.tctrResultado.Margin = New System.Windows.Forms.Padding(4)
        Me.tctrResultado.Name = "tctrResultado"
        Me.tctrResultado.SelectedIndex = 0
        Me.tctrResultado.Size = New System.Drawing.Size(764, 290)
        Me.tctrResultado.TabIndex = 0
        '
        'tpagResultados
        '
        Me.tpagResultados.Controls.Add(Me.gridResultado)
        Me.tpagResultados.Location = New System.Drawing.Point(4, 26)
        Me.tpagResultados.Margin = New System.Windows.Forms.Padding(4)
        Me.tpagResultados.Name = "tpagResultados"
        Me.tpagResultados.Padding = New System.Windows.Forms.Padding(4)
        Me.tpagResultados.Size = New System.Drawing.Size(756, 260)
        Me.tpagResultados.TabIndex = 1
        Me.tpagResultados.Text = "Resultados"
        Me.tpagResultados.UseVisualStyleBackColor = True
        '
        'gridResultado
        '
        Me.gridResultado.AllowUserToAddRows = False
        Me.gridResultado.AllowUserToDeleteRows = False
        Me.gridResultado.AllowUserToOrderColumns = True
        Me.gridResultado.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridResultado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridResultado.Location = New System.Drawing.Point(4, 4)
        Me.gridResultado.Margin = New System.Windows.Forms.Padding(4)
        Me.gridResultado.Name = "gridResultado"
        Me.gridResultado.ReadOnly = True
        Me.gridResultado.Size = New System.Drawing.Size(748, 252)
        Me.gridResultado.TabIndex = 0
        '
        'tpagMensajes
        '
        Me.tpagMensajes.Controls.Add(Me.txtResultado)
        Me.tpagMensajes.Location = New System.Drawing.Point(4, 26)
        Me.tpagMensajes.Margin = New System.Windows.Forms.Padding(4)
        Me.tpagMensajes.Name = "tpagMensajes"
        Me.tpagMensajes.Padding = New System.Windows.Forms.Padding(4)
        Me.tpagMensajes.Size = New System.Drawing.Size(756, 260)
        Me.tpagMensajes.TabIndex = 0
        Me.tpagMensajes.Text = "Mensajes"
        Me.tpagMensajes.UseVisualStyleBackColor = True
        '
        'txtResultado
        '
        Me.txtResultado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtResultado.Location = New System.Drawing.Point(4, 4)
        Me.txtResultado.Margin = New System.Windows.Forms.Padding(4)
        Me.txtResultado.Multiline = True
        Me.txtResultado.Name = "txtResultado"
        Me.txtResultado.ReadOnly = True
        Me.txtResultado.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResultado.Size = New System.Drawing.Size(748, 252)
        Me.txtResultado.TabIndex = 0
        '
        'tsOpciones
        '
        Me.tsOpciones.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsOpciones.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmbBaseDatos, Me.tbtnEjecutar, Me.tSep1, Me.tbtnVaciar})
        Me.tsOpciones.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsOpciones.Location = New System.Drawing.Point(0, 0)
        Me.tsOpciones.Name = "tsOpciones"
        Me.tsOpciones.Padding = New System.Windows.Forms.Padding(2)
        Me.tsOpciones.Size = New System.Drawing.Size(784, 28)
        Me.tsOpciones.TabIndex = 0
        Me.tsOpciones.Text = "ToolStrip1"
        '
        'cmbBaseDatos
        '
        Me.cmbBaseDatos.Margin = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.cmbBaseDatos.Name = "cmbBaseDatos"
        Me.cmbBaseDatos.Size = New System.Drawing.Size(200, 23)
        Me.cmbBaseDatos.Sorted = True
        '
        'tbtnEjecutar
        '
        Me.tbtnEjecutar.Image = CType(resources.GetObject("tbtnEjecutar.Image"), System.Drawing.Image)
        Me.tbtnEjecutar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnEjecutar.Name = "tbtnEjecutar"
        Me.tbtnEjecutar.Size = New System.Drawing.Size(74, 21)
        Me.tbtnEjecutar.Text = "Ejecutar"
        '
        'tSep1
        '
        Me.tSep1.Name = "tSep1"
        Me.tSep1.Size = New System.Drawing.Size(6, 23)
        '
        'tbtnVaciar
        '
        Me.tbtnVaciar.Image = CType(resources.GetObject("tbtnVaciar.Image"), System.Drawing.Image)
        Me.tbtnVaciar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnVaciar.Name = "tbtnVaciar"
        Me.tbtnVaciar.Size = New System.Drawing.Size(63, 21)
        Me.tbtnVaciar.Text = "Vaciar"
        '
        'frmEditorSql
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.spContenedor)
        Me.Controls.Add(Me.tsOpciones)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmEditorSql"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Editor de consultas"
        Me.spContenedor.Panel1.ResumeLayout(False)
        Me.spContenedor.Panel1.PerformLayout()
        Me.spContenedor.Panel2.ResumeLayout(False)
        CType(Me.spContenedor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spContenedor.ResumeLayout(False)
        Me.tctrResultado.ResumeLayout(False)
        Me.tpagResultados.ResumeLayout(False)
        CType(Me.gridResultado, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpagMensajes.ResumeLayout(False)
        Me.tpagMensajes.PerformLayout()
        Me.tsOpciones.ResumeLayout(False)
        Me.tsOpciones.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents spContenedor As SplitContainer
    Friend WithEvents txtSentencia As TextBox
    Friend WithEvents tctrResultado As TabControl
    Friend WithEvents tpagMensajes As TabPage
    Friend WithEvents tpagResultados As TabPage
    Friend WithEvents txtResultado As TextBox
    Friend WithEvents gridResultado As DataGridView
    Friend WithEvents tsOpciones As ToolStrip
    Friend WithEvents tbtnEjecutar As ToolStripButton
    Friend WithEvents tSep1 As ToolStripSeparator
    Friend WithEvents tbtnVaciar As ToolStripButton
    Friend WithEvents cmbBaseDatos As ToolStripComboBox
End Class
