<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActualizacion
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.SplitHorizontal = New System.Windows.Forms.SplitContainer()
        Me.grdMensajes = New System.Windows.Forms.DataGridView()
        Me.Tipo = New System.Windows.Forms.DataGridViewImageColumn()
        Me.Paso = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Objeto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Mensaje = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Script = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblScript = New System.Windows.Forms.Label()
        Me.lblMensaje = New System.Windows.Forms.Label()
        Me.txtScript = New System.Windows.Forms.TextBox()
        Me.txtMensaje = New System.Windows.Forms.TextBox()
        Me.SplitHorizontal.Panel1.SuspendLayout()
        Me.SplitHorizontal.Panel2.SuspendLayout()
        Me.SplitHorizontal.SuspendLayout()
        CType(Me.grdMensajes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitHorizontal
        '
        Me.SplitHorizontal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitHorizontal.Location = New System.Drawing.Point(0, 0)
        Me.SplitHorizontal.Name = "SplitHorizontal"
        Me.SplitHorizontal.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitHorizontal.Panel1
        '
        Me.SplitHorizontal.Panel1.Controls.Add(Me.grdMensajes)
        '
        'SplitHorizontal.Panel2
        '
        Me.SplitHorizontal.Panel2.Controls.Add(Me.lblScript)
        Me.SplitHorizontal.Panel2.Controls.Add(Me.lblMensaje)
        Me.SplitHorizontal.Panel2.Controls.Add(Me.txtScript)
        Me.SplitHorizontal.Panel2.Controls.Add(Me.txtMensaje)
        Me.SplitHorizontal.Size = New System.Drawing.Size(637, 471)
        Me.SplitHorizontal.SplitterDistance = 231
        Me.SplitHorizontal.TabIndex = 4
        '
        'grdMensajes
        '
        Me.grdMensajes.AllowUserToAddRows = False
        Me.grdMensajes.AllowUserToDeleteRows = False
        Me.grdMensajes.AllowUserToResizeRows = False
        Me.grdMensajes.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        Me.grdMensajes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMensajes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Tipo, Me.Paso, Me.Objeto, Me.Mensaje, Me.Script})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdMensajes.DefaultCellStyle = DataGridViewCellStyle1
        Me.grdMensajes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMensajes.Location = New System.Drawing.Point(0, 0)
        Me.grdMensajes.Name = "grdMensajes"
        Me.grdMensajes.ReadOnly = True
        Me.grdMensajes.RowHeadersVisible = False
        Me.grdMensajes.RowTemplate.Height = 34
        Me.grdMensajes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdMensajes.Size = New System.Drawing.Size(637, 231)
        Me.grdMensajes.TabIndex = 4
        '
        'Tipo
        '
        Me.Tipo.HeaderText = ""
        Me.Tipo.MinimumWidth = 32
        Me.Tipo.Name = "Tipo"
        Me.Tipo.ReadOnly = True
        Me.Tipo.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Tipo.Width = 32
        '
        'Paso
        '
        Me.Paso.HeaderText = "Paso"
        Me.Paso.Name = "Paso"
        Me.Paso.ReadOnly = True
        Me.Paso.Width = 150
        '
        'Objeto
        '
        Me.Objeto.HeaderText = "Objeto"
        Me.Objeto.Name = "Objeto"
        Me.Objeto.ReadOnly = True
        Me.Objeto.Width = 150
        '
        'Mensaje
        '
        Me.Mensaje.HeaderText = "Mensaje"
        Me.Mensaje.Name = "Mensaje"
        Me.Mensaje.ReadOnly = True
        Me.Mensaje.Width = 300
        '
        'Script
        '
        Me.Script.HeaderText = "Script"
        Me.Script.Name = "Script"
        Me.Script.ReadOnly = True
        '
        'lblScript
        '
        Me.lblScript.AutoSize = True
        Me.lblScript.Location = New System.Drawing.Point(8, 116)
        Me.lblScript.Name = "lblScript"
        Me.lblScript.Size = New System.Drawing.Size(34, 13)
        Me.lblScript.TabIndex = 3
        Me.lblScript.Text = "Script"
        '
        'lblMensaje
        '
        Me.lblMensaje.AutoSize = True
        Me.lblMensaje.Location = New System.Drawing.Point(8, 6)
        Me.lblMensaje.Name = "lblMensaje"
        Me.lblMensaje.Size = New System.Drawing.Size(47, 13)
        Me.lblMensaje.TabIndex = 2
        Me.lblMensaje.Text = "Mensaje"
        '
        'txtScript
        '
        Me.txtScript.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtScript.Location = New System.Drawing.Point(8, 134)
        Me.txtScript.Multiline = True
        Me.txtScript.Name = "txtScript"
        Me.txtScript.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtScript.Size = New System.Drawing.Size(617, 89)
        Me.txtScript.TabIndex = 1
        '
        'txtMensaje
        '
        Me.txtMensaje.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMensaje.Location = New System.Drawing.Point(8, 25)
        Me.txtMensaje.Multiline = True
        Me.txtMensaje.Name = "txtMensaje"
        Me.txtMensaje.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMensaje.Size = New System.Drawing.Size(617, 88)
        Me.txtMensaje.TabIndex = 0
        '
        'frmActualizacion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(637, 471)
        Me.Controls.Add(Me.SplitHorizontal)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmActualizacion"
        Me.Text = "frmActualizacion"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.SplitHorizontal.Panel1.ResumeLayout(False)
        Me.SplitHorizontal.Panel2.ResumeLayout(False)
        Me.SplitHorizontal.Panel2.PerformLayout()
        Me.SplitHorizontal.ResumeLayout(False)
        CType(Me.grdMensajes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitHorizontal As System.Windows.Forms.SplitContainer
    Friend WithEvents grdMensajes As System.Windows.Forms.DataGridView
    Friend WithEvents Tipo As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Paso As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Objeto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Mensaje As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Script As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtMensaje As System.Windows.Forms.TextBox
    Friend WithEvents lblScript As System.Windows.Forms.Label
    Friend WithEvents lblMensaje As System.Windows.Forms.Label
    Friend WithEvents txtScript As System.Windows.Forms.TextBox
End Class
