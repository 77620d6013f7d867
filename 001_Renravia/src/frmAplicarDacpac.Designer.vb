<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAplicarDacpac
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAplicarDacpac))
        Me.Split = New System.Windows.Forms.SplitContainer()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pgVar = New System.Windows.Forms.PropertyGrid()
        Me.propGrid = New System.Windows.Forms.PropertyGrid()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.txtScript = New System.Windows.Forms.TextBox()
        Me.FileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.bwLoad = New System.ComponentModel.BackgroundWorker()
        Me.mnu_CargarFichero = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnu_Mensaje = New System.Windows.Forms.ToolStripLabel()
        Me.mnu_AplicarFichero = New System.Windows.Forms.ToolStripButton()
        Me.mnuLibrerias = New System.Windows.Forms.ToolStrip()
        Me.mnu_Report = New System.Windows.Forms.ToolStripButton()
        Me.mnu_ScriptFichero = New System.Windows.Forms.ToolStripButton()
        Me.progBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.bwApply = New System.ComponentModel.BackgroundWorker()
        Me.bwReport = New System.ComponentModel.BackgroundWorker()
        Me.tmrRun = New System.Windows.Forms.Timer(Me.components)
        CType(Me.Split, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split.Panel1.SuspendLayout()
        Me.Split.Panel2.SuspendLayout()
        Me.Split.SuspendLayout()
        Me.mnuLibrerias.SuspendLayout()
        Me.SuspendLayout()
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
        Me.Split.Panel1.Controls.Add(Me.Label3)
        Me.Split.Panel1.Controls.Add(Me.Label2)
        Me.Split.Panel1.Controls.Add(Me.Label1)
        Me.Split.Panel1.Controls.Add(Me.pgVar)
        Me.Split.Panel1.Controls.Add(Me.propGrid)
        Me.Split.Panel1.Controls.Add(Me.txtLog)
        '
        'Split.Panel2
        '
        Me.Split.Panel2.Controls.Add(Me.txtScript)
        Me.Split.Size = New System.Drawing.Size(1000, 575)
        Me.Split.SplitterDistance = 267
        Me.Split.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(561, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(25, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Log"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(322, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Variables SQLCMD"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(131, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Opciones de script/deploy"
        '
        'pgVar
        '
        Me.pgVar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pgVar.Location = New System.Drawing.Point(325, 27)
        Me.pgVar.Name = "pgVar"
        Me.pgVar.PropertySort = System.Windows.Forms.PropertySort.Alphabetical
        Me.pgVar.Size = New System.Drawing.Size(233, 240)
        Me.pgVar.TabIndex = 2
        Me.pgVar.ToolbarVisible = False
        '
        'propGrid
        '
        Me.propGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.propGrid.Location = New System.Drawing.Point(0, 27)
        Me.propGrid.Name = "propGrid"
        Me.propGrid.PropertySort = System.Windows.Forms.PropertySort.Alphabetical
        Me.propGrid.Size = New System.Drawing.Size(319, 240)
        Me.propGrid.TabIndex = 1
        Me.propGrid.ToolbarVisible = False
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(564, 27)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(433, 240)
        Me.txtLog.TabIndex = 0
        '
        'txtScript
        '
        Me.txtScript.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtScript.Location = New System.Drawing.Point(0, 0)
        Me.txtScript.Multiline = True
        Me.txtScript.Name = "txtScript"
        Me.txtScript.ReadOnly = True
        Me.txtScript.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtScript.Size = New System.Drawing.Size(1000, 304)
        Me.txtScript.TabIndex = 1
        '
        'FileDialog
        '
        Me.FileDialog.FileName = "OpenFileDialog1"
        '
        'bwLoad
        '
        Me.bwLoad.WorkerReportsProgress = True
        '
        'mnu_CargarFichero
        '
        Me.mnu_CargarFichero.Image = Global.Renravia.My.Resources.Resources.imgLibreria
        Me.mnu_CargarFichero.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnu_CargarFichero.Name = "mnu_CargarFichero"
        Me.mnu_CargarFichero.Size = New System.Drawing.Size(62, 22)
        Me.mnu_CargarFichero.Text = "Cargar"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'mnu_Mensaje
        '
        Me.mnu_Mensaje.Name = "mnu_Mensaje"
        Me.mnu_Mensaje.Size = New System.Drawing.Size(0, 22)
        '
        'mnu_AplicarFichero
        '
        Me.mnu_AplicarFichero.Image = Global.Renravia.My.Resources.Resources.imgLibreria
        Me.mnu_AplicarFichero.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnu_AplicarFichero.Name = "mnu_AplicarFichero"
        Me.mnu_AplicarFichero.Size = New System.Drawing.Size(64, 22)
        Me.mnu_AplicarFichero.Text = "Aplicar"
        '
        'mnuLibrerias
        '
        Me.mnuLibrerias.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.mnuLibrerias.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_CargarFichero, Me.ToolStripSeparator1, Me.mnu_Mensaje, Me.mnu_Report, Me.mnu_ScriptFichero, Me.mnu_AplicarFichero, Me.progBar})
        Me.mnuLibrerias.Location = New System.Drawing.Point(0, 575)
        Me.mnuLibrerias.Name = "mnuLibrerias"
        Me.mnuLibrerias.Size = New System.Drawing.Size(1000, 25)
        Me.mnuLibrerias.TabIndex = 5
        Me.mnuLibrerias.Text = "ToolStrip1"
        '
        'mnu_Report
        '
        Me.mnu_Report.Image = Global.Renravia.My.Resources.Resources.imgLibreria
        Me.mnu_Report.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnu_Report.Name = "mnu_Report"
        Me.mnu_Report.Size = New System.Drawing.Size(69, 22)
        Me.mnu_Report.Text = "Informe"
        '
        'mnu_ScriptFichero
        '
        Me.mnu_ScriptFichero.Image = Global.Renravia.My.Resources.Resources.imgLibreria
        Me.mnu_ScriptFichero.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnu_ScriptFichero.Name = "mnu_ScriptFichero"
        Me.mnu_ScriptFichero.Size = New System.Drawing.Size(67, 22)
        Me.mnu_ScriptFichero.Text = "Scriptar"
        '
        'progBar
        '
        Me.progBar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.progBar.Name = "progBar"
        Me.progBar.Size = New System.Drawing.Size(100, 22)
        Me.progBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        '
        'bwApply
        '
        Me.bwApply.WorkerReportsProgress = True
        '
        'bwReport
        '
        Me.bwReport.WorkerReportsProgress = True
        '
        'tmrRun
        '
        Me.tmrRun.Interval = 1000
        '
        'frmAplicarDacpac
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 600)
        Me.Controls.Add(Me.Split)
        Me.Controls.Add(Me.mnuLibrerias)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmAplicarDacpac"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Gestión DACPACs"
        Me.Split.Panel1.ResumeLayout(False)
        Me.Split.Panel1.PerformLayout()
        Me.Split.Panel2.ResumeLayout(False)
        Me.Split.Panel2.PerformLayout()
        CType(Me.Split, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split.ResumeLayout(False)
        Me.mnuLibrerias.ResumeLayout(False)
        Me.mnuLibrerias.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Split As SplitContainer
    Friend WithEvents FileDialog As OpenFileDialog
    Friend WithEvents txtLog As TextBox
    Friend WithEvents txtScript As TextBox
    Friend WithEvents bwLoad As System.ComponentModel.BackgroundWorker
    Friend WithEvents mnu_CargarFichero As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnu_Mensaje As ToolStripLabel
    Friend WithEvents mnu_AplicarFichero As ToolStripButton
    Friend WithEvents mnuLibrerias As ToolStrip
    Friend WithEvents progBar As ToolStripProgressBar
    Friend WithEvents bwApply As System.ComponentModel.BackgroundWorker
    Friend WithEvents propGrid As PropertyGrid
    Friend WithEvents mnu_ScriptFichero As ToolStripButton
    Friend WithEvents pgVar As PropertyGrid
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents mnu_Report As ToolStripButton
    Friend WithEvents bwReport As System.ComponentModel.BackgroundWorker
    Friend WithEvents tmrRun As Timer
End Class
