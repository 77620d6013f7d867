<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmComparacion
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
        components = New ComponentModel.Container()
        dgDifVacia = New DataGridView()
        SplitMain = New SplitContainer()
        SplitArboles = New SplitContainer()
        tvDestino = New TreeView()
        chkMostrarTodas = New CheckBox()
        tvOrigen = New TreeView()
        imgList = New ImageList(components)
        dgDifConflicto = New DataGridView()
        dgDifAplicar = New DataGridView()
        dgDifCliente = New DataGridView()
        lblCliente = New Label()
        lblVacia = New Label()
        CType(dgDifVacia, ComponentModel.ISupportInitialize).BeginInit()
        SplitMain.Panel1.SuspendLayout()
        SplitMain.Panel2.SuspendLayout()
        SplitMain.SuspendLayout()
        SplitArboles.Panel1.SuspendLayout()
        SplitArboles.Panel2.SuspendLayout()
        SplitArboles.SuspendLayout()
        CType(dgDifConflicto, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgDifAplicar, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgDifCliente, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' dgDifVacia
        ' 
        dgDifVacia.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgDifVacia.Location = New Point(3, 3)
        dgDifVacia.Name = "dgDifVacia"
        dgDifVacia.Size = New Size(106, 116)
        dgDifVacia.TabIndex = 2
        ' 
        ' SplitMain
        ' 
        SplitMain.Dock = DockStyle.Fill
        SplitMain.Location = New Point(0, 0)
        SplitMain.Name = "SplitMain"
        SplitMain.Orientation = Orientation.Horizontal
        ' 
        ' SplitMain.Panel1
        ' 
        SplitMain.Panel1.Controls.Add(SplitArboles)
        ' 
        ' SplitMain.Panel2
        ' 
        SplitMain.Panel2.Controls.Add(dgDifConflicto)
        SplitMain.Panel2.Controls.Add(dgDifAplicar)
        SplitMain.Panel2.Controls.Add(dgDifCliente)
        SplitMain.Panel2.Controls.Add(dgDifVacia)
        SplitMain.Panel2Collapsed = True
        SplitMain.Size = New Size(951, 700)
        SplitMain.SplitterDistance = 350
        SplitMain.TabIndex = 6
        ' 
        ' SplitArboles
        ' 
        SplitArboles.Dock = DockStyle.Fill
        SplitArboles.Location = New Point(0, 0)
        SplitArboles.Name = "SplitArboles"
        ' 
        ' SplitArboles.Panel1
        ' 
        SplitArboles.Panel1.Controls.Add(lblCliente)
        SplitArboles.Panel1.Controls.Add(tvDestino)
        ' 
        ' SplitArboles.Panel2
        ' 
        SplitArboles.Panel2.Controls.Add(lblVacia)
        SplitArboles.Panel2.Controls.Add(chkMostrarTodas)
        SplitArboles.Panel2.Controls.Add(tvOrigen)
        SplitArboles.Size = New Size(951, 700)
        SplitArboles.SplitterDistance = 477
        SplitArboles.TabIndex = 0
        ' 
        ' tvDestino
        ' 
        tvDestino.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tvDestino.CheckBoxes = True
        tvDestino.FullRowSelect = True
        tvDestino.HideSelection = False
        tvDestino.Location = New Point(3, 33)
        tvDestino.Name = "tvDestino"
        tvDestino.Size = New Size(471, 664)
        tvDestino.TabIndex = 2
        ' 
        ' chkMostrarTodas
        ' 
        chkMostrarTodas.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        chkMostrarTodas.AutoSize = True
        chkMostrarTodas.Checked = True
        chkMostrarTodas.CheckState = CheckState.Checked
        chkMostrarTodas.Location = New Point(307, 10)
        chkMostrarTodas.Name = "chkMostrarTodas"
        chkMostrarTodas.Size = New Size(160, 17)
        chkMostrarTodas.TabIndex = 2
        chkMostrarTodas.Text = "Mostrar todas las diferencias"
        chkMostrarTodas.UseVisualStyleBackColor = True
        ' 
        ' tvOrigen
        ' 
        tvOrigen.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tvOrigen.CheckBoxes = True
        tvOrigen.FullRowSelect = True
        tvOrigen.HideSelection = False
        tvOrigen.ImageIndex = 0
        tvOrigen.ImageList = imgList
        tvOrigen.Location = New Point(3, 33)
        tvOrigen.Name = "tvOrigen"
        tvOrigen.SelectedImageIndex = 0
        tvOrigen.Size = New Size(464, 664)
        tvOrigen.TabIndex = 1
        ' 
        ' imgList
        ' 
        imgList.ColorDepth = ColorDepth.Depth8Bit
        imgList.ImageSize = New Size(16, 16)
        imgList.TransparentColor = Color.Transparent
        ' 
        ' dgDifConflicto
        ' 
        dgDifConflicto.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgDifConflicto.Location = New Point(334, 2)
        dgDifConflicto.Name = "dgDifConflicto"
        dgDifConflicto.Size = New Size(106, 116)
        dgDifConflicto.TabIndex = 6
        ' 
        ' dgDifAplicar
        ' 
        dgDifAplicar.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgDifAplicar.Location = New Point(205, 3)
        dgDifAplicar.Name = "dgDifAplicar"
        dgDifAplicar.Size = New Size(123, 116)
        dgDifAplicar.TabIndex = 5
        ' 
        ' dgDifCliente
        ' 
        dgDifCliente.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgDifCliente.Location = New Point(115, 3)
        dgDifCliente.Name = "dgDifCliente"
        dgDifCliente.Size = New Size(84, 116)
        dgDifCliente.TabIndex = 4
        ' 
        ' lblCliente
        ' 
        lblCliente.AutoSize = True
        lblCliente.Location = New Point(3, 17)
        lblCliente.Name = "lblCliente"
        lblCliente.Size = New Size(146, 13)
        lblCliente.TabIndex = 3
        lblCliente.Text = "Diferencias en versión cliente"
        ' 
        ' lblVacia
        ' 
        lblVacia.AutoSize = True
        lblVacia.Location = New Point(3, 17)
        lblVacia.Name = "lblVacia"
        lblVacia.Size = New Size(143, 13)
        lblVacia.TabIndex = 4
        lblVacia.Text = "Diferencias en versión vacía"
        ' 
        ' frmComparacion
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(951, 700)
        Controls.Add(SplitMain)
        FormBorderStyle = FormBorderStyle.None
        Name = "frmComparacion"
        Text = "frmComparacion"
        CType(dgDifVacia, ComponentModel.ISupportInitialize).EndInit()
        SplitMain.Panel1.ResumeLayout(False)
        SplitMain.Panel2.ResumeLayout(False)
        SplitMain.ResumeLayout(False)
        SplitArboles.Panel1.ResumeLayout(False)
        SplitArboles.Panel1.PerformLayout()
        SplitArboles.Panel2.ResumeLayout(False)
        SplitArboles.Panel2.PerformLayout()
        SplitArboles.ResumeLayout(False)
        CType(dgDifConflicto, ComponentModel.ISupportInitialize).EndInit()
        CType(dgDifAplicar, ComponentModel.ISupportInitialize).EndInit()
        CType(dgDifCliente, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents dgDifVacia As DataGridView
    Friend WithEvents SplitMain As SplitContainer
    Friend WithEvents SplitArboles As SplitContainer
    Friend WithEvents tvDestino As TreeView
    Friend WithEvents tvOrigen As TreeView
    Friend WithEvents dgDifConflicto As DataGridView
    Friend WithEvents dgDifAplicar As DataGridView
    Friend WithEvents dgDifCliente As DataGridView
    Friend WithEvents imgList As ImageList
    Friend WithEvents chkMostrarTodas As CheckBox
    Friend WithEvents lblCliente As Label
    Friend WithEvents lblVacia As Label
End Class
