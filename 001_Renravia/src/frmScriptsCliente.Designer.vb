<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScriptsCliente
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmScriptsCliente))
        Me.grdScripts = New System.Windows.Forms.DataGridView()
        Me.txtScript = New System.Windows.Forms.TextBox()
        Me.lblFiltro = New System.Windows.Forms.Label()
        Me.txtFiltro = New System.Windows.Forms.TextBox()
        Me.mnuScripts = New System.Windows.Forms.ToolStrip()
        Me.mnuScripts_Guardar = New System.Windows.Forms.ToolStripButton()
        Me.splitScripts = New System.Windows.Forms.SplitContainer()
        CType(Me.grdScripts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuScripts.SuspendLayout()
        Me.splitScripts.Panel1.SuspendLayout()
        Me.splitScripts.Panel2.SuspendLayout()
        Me.splitScripts.SuspendLayout()
        Me.SuspendLayout()
        '
        'grdScripts
        '
        Me.grdScripts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdScripts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdScripts.Location = New System.Drawing.Point(3, 32)
        Me.grdScripts.Name = "grdScripts"
        Me.grdScripts.Size = New System.Drawing.Size(691, 243)
        Me.grdScripts.TabIndex = 0
        '
        'txtScript
        '
        Me.txtScript.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtScript.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtScript.Location = New System.Drawing.Point(0, 0)
        Me.txtScript.Multiline = True
        Me.txtScript.Name = "txtScript"
        Me.txtScript.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtScript.Size = New System.Drawing.Size(697, 167)
        Me.txtScript.TabIndex = 1
        '
        'lblFiltro
        '
        Me.lblFiltro.AutoSize = True
        Me.lblFiltro.Location = New System.Drawing.Point(12, 9)
        Me.lblFiltro.Name = "lblFiltro"
        Me.lblFiltro.Size = New System.Drawing.Size(32, 13)
        Me.lblFiltro.TabIndex = 2
        Me.lblFiltro.Text = "Filtro:"
        '
        'txtFiltro
        '
        Me.txtFiltro.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFiltro.Location = New System.Drawing.Point(50, 6)
        Me.txtFiltro.Name = "txtFiltro"
        Me.txtFiltro.Size = New System.Drawing.Size(644, 20)
        Me.txtFiltro.TabIndex = 3
        '
        'mnuScripts
        '
        Me.mnuScripts.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.mnuScripts.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuScripts_Guardar})
        Me.mnuScripts.Location = New System.Drawing.Point(0, 449)
        Me.mnuScripts.Name = "mnuScripts"
        Me.mnuScripts.Size = New System.Drawing.Size(697, 25)
        Me.mnuScripts.TabIndex = 4
        Me.mnuScripts.Text = "ToolStrip1"
        '
        'mnuScripts_Guardar
        '
        Me.mnuScripts_Guardar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuScripts_Guardar.Image = CType(resources.GetObject("mnuScripts_Guardar.Image"), System.Drawing.Image)
        Me.mnuScripts_Guardar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuScripts_Guardar.Name = "mnuScripts_Guardar"
        Me.mnuScripts_Guardar.Size = New System.Drawing.Size(53, 22)
        Me.mnuScripts_Guardar.Text = "Guardar"
        '
        'splitScripts
        '
        Me.splitScripts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitScripts.Location = New System.Drawing.Point(0, 0)
        Me.splitScripts.Name = "splitScripts"
        Me.splitScripts.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitScripts.Panel1
        '
        Me.splitScripts.Panel1.Controls.Add(Me.txtFiltro)
        Me.splitScripts.Panel1.Controls.Add(Me.lblFiltro)
        Me.splitScripts.Panel1.Controls.Add(Me.grdScripts)
        '
        'splitScripts.Panel2
        '
        Me.splitScripts.Panel2.Controls.Add(Me.txtScript)
        Me.splitScripts.Size = New System.Drawing.Size(697, 449)
        Me.splitScripts.SplitterDistance = 278
        Me.splitScripts.TabIndex = 5
        '
        'frmScriptsCliente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(697, 474)
        Me.Controls.Add(Me.splitScripts)
        Me.Controls.Add(Me.mnuScripts)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmScriptsCliente"
        Me.Text = "Scripts Personalizados"
        CType(Me.grdScripts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuScripts.ResumeLayout(False)
        Me.mnuScripts.PerformLayout()
        Me.splitScripts.Panel1.ResumeLayout(False)
        Me.splitScripts.Panel1.PerformLayout()
        Me.splitScripts.Panel2.ResumeLayout(False)
        Me.splitScripts.Panel2.PerformLayout()
        Me.splitScripts.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grdScripts As System.Windows.Forms.DataGridView
    Friend WithEvents txtScript As System.Windows.Forms.TextBox
    Friend WithEvents lblFiltro As System.Windows.Forms.Label
    Friend WithEvents txtFiltro As System.Windows.Forms.TextBox
    Friend WithEvents mnuScripts As System.Windows.Forms.ToolStrip
    Friend WithEvents mnuScripts_Guardar As System.Windows.Forms.ToolStripButton
    Friend WithEvents splitScripts As System.Windows.Forms.SplitContainer
End Class
