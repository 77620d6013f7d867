<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLibrerias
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
		components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLibrerias))
		Me.mnuLibrerias = New System.Windows.Forms.ToolStrip
		Me.mnu_CargarVersion = New System.Windows.Forms.ToolStripButton
		Me.mnu_CargarFichero = New System.Windows.Forms.ToolStripButton
		Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnu_Progreso = New System.Windows.Forms.ToolStripProgressBar
		Me.mnu_Mensaje = New System.Windows.Forms.ToolStripLabel
		Me.Split = New System.Windows.Forms.SplitContainer
		Me.grdLibrerias = New System.Windows.Forms.DataGridView
		Me.LblLibrerias = New System.Windows.Forms.Label
		Me.grdErrores = New System.Windows.Forms.DataGridView
		Me.LblErrores = New System.Windows.Forms.Label
		Me.FolderBrowser = New System.Windows.Forms.FolderBrowserDialog
		Me.FileDialog = New System.Windows.Forms.OpenFileDialog
		Me.mnuContextual = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuEliminar = New System.Windows.Forms.ToolStripMenuItem
		Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
		Me.mnu_MarcarActualizable = New System.Windows.Forms.ToolStripMenuItem
		Me.mnu_DesmarcarActualizable = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuLibrerias.SuspendLayout()
		CType(Me.Split, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.Split.Panel1.SuspendLayout()
		Me.Split.Panel2.SuspendLayout()
		Me.Split.SuspendLayout()
		CType(Me.grdLibrerias, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.grdErrores, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.mnuContextual.SuspendLayout()
		Me.SuspendLayout()
		'
		'mnuLibrerias
		'
		Me.mnuLibrerias.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.mnuLibrerias.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_CargarVersion, Me.mnu_CargarFichero, Me.ToolStripSeparator1, Me.mnu_Progreso, Me.mnu_Mensaje})
		Me.mnuLibrerias.Location = New System.Drawing.Point(0, 442)
		Me.mnuLibrerias.Name = "mnuLibrerias"
		Me.mnuLibrerias.Size = New System.Drawing.Size(880, 25)
		Me.mnuLibrerias.TabIndex = 5
		Me.mnuLibrerias.Text = "ToolStrip1"
		'
		'mnu_CargarVersion
		'
		Me.mnu_CargarVersion.Image = Global.Renravia.My.Resources.Resources.imgLibreria
		Me.mnu_CargarVersion.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.mnu_CargarVersion.Name = "mnu_CargarVersion"
		Me.mnu_CargarVersion.Size = New System.Drawing.Size(103, 22)
		Me.mnu_CargarVersion.Text = "Cargar versión"
		'
		'mnu_CargarFichero
		'
		Me.mnu_CargarFichero.Image = Global.Renravia.My.Resources.Resources.imgLibreria
		Me.mnu_CargarFichero.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.mnu_CargarFichero.Name = "mnu_CargarFichero"
		Me.mnu_CargarFichero.Size = New System.Drawing.Size(102, 22)
		Me.mnu_CargarFichero.Text = "Cargar fichero"
		'
		'ToolStripSeparator1
		'
		Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
		Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
		'
		'mnu_Progreso
		'
		Me.mnu_Progreso.Name = "mnu_Progreso"
		Me.mnu_Progreso.Size = New System.Drawing.Size(400, 22)
		'
		'mnu_Mensaje
		'
		Me.mnu_Mensaje.Name = "mnu_Mensaje"
		Me.mnu_Mensaje.Size = New System.Drawing.Size(0, 22)
		'
		'Split
		'
		Me.Split.Dock = System.Windows.Forms.DockStyle.Fill
		Me.Split.Location = New System.Drawing.Point(0, 0)
		Me.Split.Name = "Split"
		Me.Split.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'Split.Panel1
		'
		Me.Split.Panel1.Controls.Add(Me.grdLibrerias)
		Me.Split.Panel1.Controls.Add(Me.LblLibrerias)
		'
		'Split.Panel2
		'
		Me.Split.Panel2.Controls.Add(Me.grdErrores)
		Me.Split.Panel2.Controls.Add(Me.LblErrores)
		Me.Split.Size = New System.Drawing.Size(880, 442)
		Me.Split.SplitterDistance = 252
		Me.Split.TabIndex = 6
		'
		'grdLibrerias
		'
		Me.grdLibrerias.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.grdLibrerias.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.grdLibrerias.Location = New System.Drawing.Point(0, 17)
		Me.grdLibrerias.Name = "grdLibrerias"
		Me.grdLibrerias.Size = New System.Drawing.Size(880, 233)
		Me.grdLibrerias.TabIndex = 1
		'
		'LblLibrerias
		'
		Me.LblLibrerias.Location = New System.Drawing.Point(0, 0)
		Me.LblLibrerias.Name = "LblLibrerias"
		Me.LblLibrerias.Size = New System.Drawing.Size(875, 13)
		Me.LblLibrerias.TabIndex = 0
		Me.LblLibrerias.Text = "Librerías"
		Me.LblLibrerias.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'grdErrores
		'
		Me.grdErrores.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.grdErrores.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.grdErrores.Location = New System.Drawing.Point(0, 17)
		Me.grdErrores.Name = "grdErrores"
		Me.grdErrores.Size = New System.Drawing.Size(880, 166)
		Me.grdErrores.TabIndex = 3
		'
		'LblErrores
		'
		Me.LblErrores.Location = New System.Drawing.Point(0, 0)
		Me.LblErrores.Name = "LblErrores"
		Me.LblErrores.Size = New System.Drawing.Size(875, 13)
		Me.LblErrores.TabIndex = 2
		Me.LblErrores.Text = "Errores"
		Me.LblErrores.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'FileDialog
		'
		Me.FileDialog.FileName = "OpenFileDialog1"
		'
		'mnuContextual
		'
		Me.mnuContextual.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEliminar, Me.ToolStripSeparator2, Me.mnu_MarcarActualizable, Me.mnu_DesmarcarActualizable})
		Me.mnuContextual.Name = "mnuContextual"
		Me.mnuContextual.Size = New System.Drawing.Size(224, 76)
		'
		'mnuEliminar
		'
		Me.mnuEliminar.Name = "mnuEliminar"
		Me.mnuEliminar.Size = New System.Drawing.Size(223, 22)
		Me.mnuEliminar.Text = "&Eliminar"
		'
		'ToolStripSeparator2
		'
		Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
		Me.ToolStripSeparator2.Size = New System.Drawing.Size(220, 6)
		'
		'mnu_MarcarActualizable
		'
		Me.mnu_MarcarActualizable.Name = "mnu_MarcarActualizable"
		Me.mnu_MarcarActualizable.Size = New System.Drawing.Size(223, 22)
		Me.mnu_MarcarActualizable.Text = "Marcar actualizable todo"
		'
		'mnu_DesmarcarActualizable
		'
		Me.mnu_DesmarcarActualizable.Name = "mnu_DesmarcarActualizable"
		Me.mnu_DesmarcarActualizable.Size = New System.Drawing.Size(223, 22)
		Me.mnu_DesmarcarActualizable.Text = "Desmarcar actualizable todo"
		'
		'frmLibrerias
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(880, 467)
		Me.Controls.Add(Me.Split)
		Me.Controls.Add(Me.mnuLibrerias)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "frmLibrerias"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Librerías"
		Me.mnuLibrerias.ResumeLayout(False)
		Me.mnuLibrerias.PerformLayout()
		Me.Split.Panel1.ResumeLayout(False)
		Me.Split.Panel2.ResumeLayout(False)
		CType(Me.Split, System.ComponentModel.ISupportInitialize).EndInit()
		Me.Split.ResumeLayout(False)
		CType(Me.grdLibrerias, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.grdErrores, System.ComponentModel.ISupportInitialize).EndInit()
		Me.mnuContextual.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents mnuLibrerias As System.Windows.Forms.ToolStrip
	Friend WithEvents mnu_CargarVersion As System.Windows.Forms.ToolStripButton
	Friend WithEvents Split As System.Windows.Forms.SplitContainer
	Friend WithEvents LblLibrerias As System.Windows.Forms.Label
	Friend WithEvents grdLibrerias As System.Windows.Forms.DataGridView
	Friend WithEvents grdErrores As System.Windows.Forms.DataGridView
	Friend WithEvents LblErrores As System.Windows.Forms.Label
	Friend WithEvents mnu_CargarFichero As System.Windows.Forms.ToolStripButton
	Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents mnu_Progreso As System.Windows.Forms.ToolStripProgressBar
	Friend WithEvents mnu_Mensaje As System.Windows.Forms.ToolStripLabel
	Friend WithEvents FolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents FileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents mnuContextual As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuEliminar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnu_MarcarActualizable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_DesmarcarActualizable As System.Windows.Forms.ToolStripMenuItem
End Class
