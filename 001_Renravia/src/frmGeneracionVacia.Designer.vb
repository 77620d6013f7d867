<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGeneracionVacia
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
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tabGenerar = New System.Windows.Forms.TabControl()
        Me.tabItmObjetos = New System.Windows.Forms.TabPage()
        Me.SplitObjPrincipal = New System.Windows.Forms.SplitContainer()
        Me.pnlChecks = New System.Windows.Forms.Panel()
        Me.chkBorrarSiExiste = New System.Windows.Forms.CheckBox()
        Me.chkNoCrear = New System.Windows.Forms.CheckBox()
        Me.chkNoActualizar = New System.Windows.Forms.CheckBox()
        Me.chkActualizarCoincidentes = New System.Windows.Forms.CheckBox()
        Me.chkRellenarSiVacia = New System.Windows.Forms.CheckBox()
        Me.chkEliminarNoCoincidentes = New System.Windows.Forms.CheckBox()
        Me.chkReemplazarDatos = New System.Windows.Forms.CheckBox()
        Me.chkAnexarDatos = New System.Windows.Forms.CheckBox()
        Me.cboFiltroTipo = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.grdObjetos = New System.Windows.Forms.DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFiltroNombre = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.grdErrores = New System.Windows.Forms.DataGridView()
        Me.tabItmControlVersiones = New System.Windows.Forms.TabPage()
        Me.splitCVPrincipal = New System.Windows.Forms.SplitContainer()
        Me.grdVersiones = New System.Windows.Forms.DataGridView()
        Me.splitCVDerecho = New System.Windows.Forms.SplitContainer()
        Me.splitCVSuperior = New System.Windows.Forms.SplitContainer()
        Me.lblComentariosAntes = New System.Windows.Forms.Label()
        Me.txtComentariosAntes = New System.Windows.Forms.TextBox()
        Me.grdScriptsAntes = New System.Windows.Forms.DataGridView()
        Me.splitCVInferior = New System.Windows.Forms.SplitContainer()
        Me.lblComentariosDespues = New System.Windows.Forms.Label()
        Me.txtComentariosDespues = New System.Windows.Forms.TextBox()
        Me.grdScriptsDespues = New System.Windows.Forms.DataGridView()
        Me.tabGIT = New System.Windows.Forms.TabPage()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtRamaBD = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtRamaCodigo = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtNuevaVersion = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtVersionBD = New System.Windows.Forms.TextBox()
        Me.txtVersionCodigo = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRepoBD = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtRepoCodigo = New System.Windows.Forms.TextBox()
        Me.chkPush = New System.Windows.Forms.CheckBox()
        Me.tabGenerar.SuspendLayout()
        Me.tabItmObjetos.SuspendLayout()
        CType(Me.SplitObjPrincipal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitObjPrincipal.Panel1.SuspendLayout()
        Me.SplitObjPrincipal.Panel2.SuspendLayout()
        Me.SplitObjPrincipal.SuspendLayout()
        Me.pnlChecks.SuspendLayout()
        CType(Me.grdObjetos, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdErrores, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabItmControlVersiones.SuspendLayout()
        CType(Me.splitCVPrincipal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitCVPrincipal.Panel1.SuspendLayout()
        Me.splitCVPrincipal.Panel2.SuspendLayout()
        Me.splitCVPrincipal.SuspendLayout()
        CType(Me.grdVersiones, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splitCVDerecho, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitCVDerecho.Panel1.SuspendLayout()
        Me.splitCVDerecho.Panel2.SuspendLayout()
        Me.splitCVDerecho.SuspendLayout()
        CType(Me.splitCVSuperior, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitCVSuperior.Panel1.SuspendLayout()
        Me.splitCVSuperior.Panel2.SuspendLayout()
        Me.splitCVSuperior.SuspendLayout()
        CType(Me.grdScriptsAntes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splitCVInferior, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitCVInferior.Panel1.SuspendLayout()
        Me.splitCVInferior.Panel2.SuspendLayout()
        Me.splitCVInferior.SuspendLayout()
        CType(Me.grdScriptsDespues, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabGIT.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabGenerar
        '
        Me.tabGenerar.Controls.Add(Me.tabItmObjetos)
        Me.tabGenerar.Controls.Add(Me.tabItmControlVersiones)
        Me.tabGenerar.Controls.Add(Me.tabGIT)
        Me.tabGenerar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabGenerar.Location = New System.Drawing.Point(0, 0)
        Me.tabGenerar.Name = "tabGenerar"
        Me.tabGenerar.SelectedIndex = 0
        Me.tabGenerar.Size = New System.Drawing.Size(722, 472)
        Me.tabGenerar.TabIndex = 1
        '
        'tabItmObjetos
        '
        Me.tabItmObjetos.Controls.Add(Me.SplitObjPrincipal)
        Me.tabItmObjetos.Location = New System.Drawing.Point(4, 22)
        Me.tabItmObjetos.Name = "tabItmObjetos"
        Me.tabItmObjetos.Padding = New System.Windows.Forms.Padding(3)
        Me.tabItmObjetos.Size = New System.Drawing.Size(714, 446)
        Me.tabItmObjetos.TabIndex = 1
        Me.tabItmObjetos.Text = "Objetos"
        Me.tabItmObjetos.UseVisualStyleBackColor = True
        '
        'SplitObjPrincipal
        '
        Me.SplitObjPrincipal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitObjPrincipal.Location = New System.Drawing.Point(3, 3)
        Me.SplitObjPrincipal.Name = "SplitObjPrincipal"
        Me.SplitObjPrincipal.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitObjPrincipal.Panel1
        '
        Me.SplitObjPrincipal.Panel1.Controls.Add(Me.pnlChecks)
        Me.SplitObjPrincipal.Panel1.Controls.Add(Me.cboFiltroTipo)
        Me.SplitObjPrincipal.Panel1.Controls.Add(Me.Label2)
        Me.SplitObjPrincipal.Panel1.Controls.Add(Me.grdObjetos)
        Me.SplitObjPrincipal.Panel1.Controls.Add(Me.Label1)
        Me.SplitObjPrincipal.Panel1.Controls.Add(Me.txtFiltroNombre)
        '
        'SplitObjPrincipal.Panel2
        '
        Me.SplitObjPrincipal.Panel2.Controls.Add(Me.Label3)
        Me.SplitObjPrincipal.Panel2.Controls.Add(Me.grdErrores)
        Me.SplitObjPrincipal.Size = New System.Drawing.Size(708, 440)
        Me.SplitObjPrincipal.SplitterDistance = 205
        Me.SplitObjPrincipal.TabIndex = 4
        '
        'pnlChecks
        '
        Me.pnlChecks.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlChecks.Controls.Add(Me.chkBorrarSiExiste)
        Me.pnlChecks.Controls.Add(Me.chkNoCrear)
        Me.pnlChecks.Controls.Add(Me.chkNoActualizar)
        Me.pnlChecks.Controls.Add(Me.chkActualizarCoincidentes)
        Me.pnlChecks.Controls.Add(Me.chkRellenarSiVacia)
        Me.pnlChecks.Controls.Add(Me.chkEliminarNoCoincidentes)
        Me.pnlChecks.Controls.Add(Me.chkReemplazarDatos)
        Me.pnlChecks.Controls.Add(Me.chkAnexarDatos)
        Me.pnlChecks.Location = New System.Drawing.Point(519, 6)
        Me.pnlChecks.Name = "pnlChecks"
        Me.pnlChecks.Size = New System.Drawing.Size(186, 196)
        Me.pnlChecks.TabIndex = 11
        '
        'chkBorrarSiExiste
        '
        Me.chkBorrarSiExiste.AutoSize = True
        Me.chkBorrarSiExiste.Location = New System.Drawing.Point(8, 169)
        Me.chkBorrarSiExiste.Name = "chkBorrarSiExiste"
        Me.chkBorrarSiExiste.Size = New System.Drawing.Size(94, 17)
        Me.chkBorrarSiExiste.TabIndex = 9
        Me.chkBorrarSiExiste.Text = "Borrar si existe"
        Me.chkBorrarSiExiste.UseVisualStyleBackColor = True
        '
        'chkNoCrear
        '
        Me.chkNoCrear.AutoSize = True
        Me.chkNoCrear.Location = New System.Drawing.Point(8, 8)
        Me.chkNoCrear.Name = "chkNoCrear"
        Me.chkNoCrear.Size = New System.Drawing.Size(68, 17)
        Me.chkNoCrear.TabIndex = 2
        Me.chkNoCrear.Text = "No Crear"
        Me.chkNoCrear.UseVisualStyleBackColor = True
        '
        'chkNoActualizar
        '
        Me.chkNoActualizar.AutoSize = True
        Me.chkNoActualizar.Location = New System.Drawing.Point(8, 31)
        Me.chkNoActualizar.Name = "chkNoActualizar"
        Me.chkNoActualizar.Size = New System.Drawing.Size(89, 17)
        Me.chkNoActualizar.TabIndex = 3
        Me.chkNoActualizar.Text = "No Actualizar"
        Me.chkNoActualizar.UseVisualStyleBackColor = True
        '
        'chkActualizarCoincidentes
        '
        Me.chkActualizarCoincidentes.AutoSize = True
        Me.chkActualizarCoincidentes.Location = New System.Drawing.Point(8, 146)
        Me.chkActualizarCoincidentes.Name = "chkActualizarCoincidentes"
        Me.chkActualizarCoincidentes.Size = New System.Drawing.Size(136, 17)
        Me.chkActualizarCoincidentes.TabIndex = 8
        Me.chkActualizarCoincidentes.Text = "Actualizar Coincidentes"
        Me.chkActualizarCoincidentes.UseVisualStyleBackColor = True
        '
        'chkRellenarSiVacia
        '
        Me.chkRellenarSiVacia.AutoSize = True
        Me.chkRellenarSiVacia.Location = New System.Drawing.Point(8, 54)
        Me.chkRellenarSiVacia.Name = "chkRellenarSiVacia"
        Me.chkRellenarSiVacia.Size = New System.Drawing.Size(107, 17)
        Me.chkRellenarSiVacia.TabIndex = 4
        Me.chkRellenarSiVacia.Text = "Rellenar Si Vacia"
        Me.chkRellenarSiVacia.UseVisualStyleBackColor = True
        '
        'chkEliminarNoCoincidentes
        '
        Me.chkEliminarNoCoincidentes.AutoSize = True
        Me.chkEliminarNoCoincidentes.Location = New System.Drawing.Point(8, 123)
        Me.chkEliminarNoCoincidentes.Name = "chkEliminarNoCoincidentes"
        Me.chkEliminarNoCoincidentes.Size = New System.Drawing.Size(143, 17)
        Me.chkEliminarNoCoincidentes.TabIndex = 7
        Me.chkEliminarNoCoincidentes.Text = "Eliminar No Coincidentes"
        Me.chkEliminarNoCoincidentes.UseVisualStyleBackColor = True
        '
        'chkReemplazarDatos
        '
        Me.chkReemplazarDatos.AutoSize = True
        Me.chkReemplazarDatos.Location = New System.Drawing.Point(8, 77)
        Me.chkReemplazarDatos.Name = "chkReemplazarDatos"
        Me.chkReemplazarDatos.Size = New System.Drawing.Size(113, 17)
        Me.chkReemplazarDatos.TabIndex = 5
        Me.chkReemplazarDatos.Text = "Reemplazar Datos"
        Me.chkReemplazarDatos.UseVisualStyleBackColor = True
        '
        'chkAnexarDatos
        '
        Me.chkAnexarDatos.AutoSize = True
        Me.chkAnexarDatos.Location = New System.Drawing.Point(8, 100)
        Me.chkAnexarDatos.Name = "chkAnexarDatos"
        Me.chkAnexarDatos.Size = New System.Drawing.Size(90, 17)
        Me.chkAnexarDatos.TabIndex = 6
        Me.chkAnexarDatos.Text = "Anexar Datos"
        Me.chkAnexarDatos.UseVisualStyleBackColor = True
        '
        'cboFiltroTipo
        '
        Me.cboFiltroTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFiltroTipo.FormattingEnabled = True
        Me.cboFiltroTipo.Location = New System.Drawing.Point(92, 8)
        Me.cboFiltroTipo.Name = "cboFiltroTipo"
        Me.cboFiltroTipo.Size = New System.Drawing.Size(61, 21)
        Me.cboFiltroTipo.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(49, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(31, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Tipo:"
        '
        'grdObjetos
        '
        Me.grdObjetos.AllowUserToAddRows = False
        Me.grdObjetos.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdObjetos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdObjetos.DefaultCellStyle = DataGridViewCellStyle1
        Me.grdObjetos.Location = New System.Drawing.Point(8, 32)
        Me.grdObjetos.Name = "grdObjetos"
        Me.grdObjetos.ReadOnly = True
        Me.grdObjetos.RowHeadersWidth = 20
        Me.grdObjetos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdObjetos.Size = New System.Drawing.Size(505, 170)
        Me.grdObjetos.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(180, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Nombre:"
        '
        'txtFiltroNombre
        '
        Me.txtFiltroNombre.Location = New System.Drawing.Point(233, 6)
        Me.txtFiltroNombre.Name = "txtFiltroNombre"
        Me.txtFiltroNombre.Size = New System.Drawing.Size(235, 20)
        Me.txtFiltroNombre.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 12)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(99, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Errores detectados:"
        '
        'grdErrores
        '
        Me.grdErrores.AllowUserToAddRows = False
        Me.grdErrores.AllowUserToDeleteRows = False
        Me.grdErrores.AllowUserToResizeRows = False
        Me.grdErrores.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdErrores.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdErrores.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdErrores.Location = New System.Drawing.Point(8, 42)
        Me.grdErrores.Name = "grdErrores"
        Me.grdErrores.ReadOnly = True
        Me.grdErrores.RowHeadersVisible = False
        Me.grdErrores.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdErrores.Size = New System.Drawing.Size(695, 184)
        Me.grdErrores.TabIndex = 4
        '
        'tabItmControlVersiones
        '
        Me.tabItmControlVersiones.Controls.Add(Me.splitCVPrincipal)
        Me.tabItmControlVersiones.Location = New System.Drawing.Point(4, 22)
        Me.tabItmControlVersiones.Name = "tabItmControlVersiones"
        Me.tabItmControlVersiones.Padding = New System.Windows.Forms.Padding(3)
        Me.tabItmControlVersiones.Size = New System.Drawing.Size(714, 446)
        Me.tabItmControlVersiones.TabIndex = 0
        Me.tabItmControlVersiones.Text = "Scripts y Versiones"
        Me.tabItmControlVersiones.UseVisualStyleBackColor = True
        '
        'splitCVPrincipal
        '
        Me.splitCVPrincipal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitCVPrincipal.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitCVPrincipal.Location = New System.Drawing.Point(3, 3)
        Me.splitCVPrincipal.Name = "splitCVPrincipal"
        '
        'splitCVPrincipal.Panel1
        '
        Me.splitCVPrincipal.Panel1.Controls.Add(Me.grdVersiones)
        '
        'splitCVPrincipal.Panel2
        '
        Me.splitCVPrincipal.Panel2.Controls.Add(Me.splitCVDerecho)
        Me.splitCVPrincipal.Size = New System.Drawing.Size(708, 440)
        Me.splitCVPrincipal.SplitterDistance = 189
        Me.splitCVPrincipal.TabIndex = 0
        '
        'grdVersiones
        '
        Me.grdVersiones.AllowUserToResizeRows = False
        Me.grdVersiones.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdVersiones.DefaultCellStyle = DataGridViewCellStyle2
        Me.grdVersiones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdVersiones.Location = New System.Drawing.Point(0, 0)
        Me.grdVersiones.Name = "grdVersiones"
        Me.grdVersiones.ReadOnly = True
        Me.grdVersiones.RowHeadersVisible = False
        Me.grdVersiones.Size = New System.Drawing.Size(189, 440)
        Me.grdVersiones.TabIndex = 0
        '
        'splitCVDerecho
        '
        Me.splitCVDerecho.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitCVDerecho.Location = New System.Drawing.Point(0, 0)
        Me.splitCVDerecho.Name = "splitCVDerecho"
        Me.splitCVDerecho.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitCVDerecho.Panel1
        '
        Me.splitCVDerecho.Panel1.Controls.Add(Me.splitCVSuperior)
        '
        'splitCVDerecho.Panel2
        '
        Me.splitCVDerecho.Panel2.Controls.Add(Me.splitCVInferior)
        Me.splitCVDerecho.Size = New System.Drawing.Size(515, 440)
        Me.splitCVDerecho.SplitterDistance = 220
        Me.splitCVDerecho.SplitterWidth = 6
        Me.splitCVDerecho.TabIndex = 0
        '
        'splitCVSuperior
        '
        Me.splitCVSuperior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitCVSuperior.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitCVSuperior.Location = New System.Drawing.Point(0, 0)
        Me.splitCVSuperior.Name = "splitCVSuperior"
        Me.splitCVSuperior.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitCVSuperior.Panel1
        '
        Me.splitCVSuperior.Panel1.Controls.Add(Me.lblComentariosAntes)
        Me.splitCVSuperior.Panel1.Controls.Add(Me.txtComentariosAntes)
        '
        'splitCVSuperior.Panel2
        '
        Me.splitCVSuperior.Panel2.Controls.Add(Me.grdScriptsAntes)
        Me.splitCVSuperior.Size = New System.Drawing.Size(515, 220)
        Me.splitCVSuperior.SplitterDistance = 52
        Me.splitCVSuperior.TabIndex = 0
        '
        'lblComentariosAntes
        '
        Me.lblComentariosAntes.Location = New System.Drawing.Point(3, 0)
        Me.lblComentariosAntes.Name = "lblComentariosAntes"
        Me.lblComentariosAntes.Size = New System.Drawing.Size(83, 44)
        Me.lblComentariosAntes.TabIndex = 1
        Me.lblComentariosAntes.Text = "Comentarios Antes de Actualizar"
        '
        'txtComentariosAntes
        '
        Me.txtComentariosAntes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtComentariosAntes.Location = New System.Drawing.Point(110, 3)
        Me.txtComentariosAntes.Multiline = True
        Me.txtComentariosAntes.Name = "txtComentariosAntes"
        Me.txtComentariosAntes.Size = New System.Drawing.Size(402, 45)
        Me.txtComentariosAntes.TabIndex = 0
        '
        'grdScriptsAntes
        '
        Me.grdScriptsAntes.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdScriptsAntes.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        Me.grdScriptsAntes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdScriptsAntes.DefaultCellStyle = DataGridViewCellStyle3
        Me.grdScriptsAntes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdScriptsAntes.Location = New System.Drawing.Point(0, 0)
        Me.grdScriptsAntes.Name = "grdScriptsAntes"
        Me.grdScriptsAntes.ReadOnly = True
        Me.grdScriptsAntes.RowHeadersWidth = 25
        Me.grdScriptsAntes.Size = New System.Drawing.Size(515, 164)
        Me.grdScriptsAntes.TabIndex = 0
        '
        'splitCVInferior
        '
        Me.splitCVInferior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitCVInferior.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitCVInferior.Location = New System.Drawing.Point(0, 0)
        Me.splitCVInferior.Name = "splitCVInferior"
        Me.splitCVInferior.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitCVInferior.Panel1
        '
        Me.splitCVInferior.Panel1.Controls.Add(Me.lblComentariosDespues)
        Me.splitCVInferior.Panel1.Controls.Add(Me.txtComentariosDespues)
        '
        'splitCVInferior.Panel2
        '
        Me.splitCVInferior.Panel2.Controls.Add(Me.grdScriptsDespues)
        Me.splitCVInferior.Size = New System.Drawing.Size(515, 214)
        Me.splitCVInferior.TabIndex = 0
        '
        'lblComentariosDespues
        '
        Me.lblComentariosDespues.Location = New System.Drawing.Point(3, 6)
        Me.lblComentariosDespues.Name = "lblComentariosDespues"
        Me.lblComentariosDespues.Size = New System.Drawing.Size(83, 44)
        Me.lblComentariosDespues.TabIndex = 1
        Me.lblComentariosDespues.Text = "Comentarios Despues de Actualizar"
        '
        'txtComentariosDespues
        '
        Me.txtComentariosDespues.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtComentariosDespues.Location = New System.Drawing.Point(102, 3)
        Me.txtComentariosDespues.Multiline = True
        Me.txtComentariosDespues.Name = "txtComentariosDespues"
        Me.txtComentariosDespues.Size = New System.Drawing.Size(410, 45)
        Me.txtComentariosDespues.TabIndex = 1
        '
        'grdScriptsDespues
        '
        Me.grdScriptsDespues.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdScriptsDespues.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        Me.grdScriptsDespues.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdScriptsDespues.DefaultCellStyle = DataGridViewCellStyle4
        Me.grdScriptsDespues.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdScriptsDespues.Location = New System.Drawing.Point(0, 0)
        Me.grdScriptsDespues.Name = "grdScriptsDespues"
        Me.grdScriptsDespues.ReadOnly = True
        Me.grdScriptsDespues.RowHeadersWidth = 25
        Me.grdScriptsDespues.Size = New System.Drawing.Size(515, 160)
        Me.grdScriptsDespues.TabIndex = 0
        '
        'tabGIT
        '
        Me.tabGIT.Controls.Add(Me.chkPush)
        Me.tabGIT.Controls.Add(Me.Label10)
        Me.tabGIT.Controls.Add(Me.txtRamaBD)
        Me.tabGIT.Controls.Add(Me.Label9)
        Me.tabGIT.Controls.Add(Me.txtRamaCodigo)
        Me.tabGIT.Controls.Add(Me.Label8)
        Me.tabGIT.Controls.Add(Me.txtNuevaVersion)
        Me.tabGIT.Controls.Add(Me.Label7)
        Me.tabGIT.Controls.Add(Me.Label6)
        Me.tabGIT.Controls.Add(Me.txtVersionBD)
        Me.tabGIT.Controls.Add(Me.txtVersionCodigo)
        Me.tabGIT.Controls.Add(Me.Label5)
        Me.tabGIT.Controls.Add(Me.txtRepoBD)
        Me.tabGIT.Controls.Add(Me.Label4)
        Me.tabGIT.Controls.Add(Me.txtRepoCodigo)
        Me.tabGIT.Location = New System.Drawing.Point(4, 22)
        Me.tabGIT.Name = "tabGIT"
        Me.tabGIT.Padding = New System.Windows.Forms.Padding(3)
        Me.tabGIT.Size = New System.Drawing.Size(714, 446)
        Me.tabGIT.TabIndex = 2
        Me.tabGIT.Text = "Marcado version GIT"
        Me.tabGIT.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label10.Location = New System.Drawing.Point(534, 42)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 19)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = "Rama actual"
        '
        'txtRamaBD
        '
        Me.txtRamaBD.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRamaBD.Location = New System.Drawing.Point(620, 39)
        Me.txtRamaBD.Name = "txtRamaBD"
        Me.txtRamaBD.Size = New System.Drawing.Size(86, 20)
        Me.txtRamaBD.TabIndex = 14
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.Location = New System.Drawing.Point(534, 16)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(80, 19)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Rama actual"
        '
        'txtRamaCodigo
        '
        Me.txtRamaCodigo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRamaCodigo.Location = New System.Drawing.Point(620, 13)
        Me.txtRamaCodigo.Name = "txtRamaCodigo"
        Me.txtRamaCodigo.Size = New System.Drawing.Size(86, 20)
        Me.txtRamaCodigo.TabIndex = 12
        '
        'Label8
        '
        Me.Label8.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.Location = New System.Drawing.Point(529, 138)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(85, 19)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "Nueva versión"
        '
        'txtNuevaVersion
        '
        Me.txtNuevaVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNuevaVersion.Location = New System.Drawing.Point(646, 135)
        Me.txtNuevaVersion.Name = "txtNuevaVersion"
        Me.txtNuevaVersion.Size = New System.Drawing.Size(60, 20)
        Me.txtNuevaVersion.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(17, 138)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(183, 19)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Versión de base de datos"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(17, 112)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(183, 19)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Versión de código"
        '
        'txtVersionBD
        '
        Me.txtVersionBD.Location = New System.Drawing.Point(216, 135)
        Me.txtVersionBD.Name = "txtVersionBD"
        Me.txtVersionBD.ReadOnly = True
        Me.txtVersionBD.Size = New System.Drawing.Size(93, 20)
        Me.txtVersionBD.TabIndex = 8
        '
        'txtVersionCodigo
        '
        Me.txtVersionCodigo.Location = New System.Drawing.Point(216, 109)
        Me.txtVersionCodigo.Name = "txtVersionCodigo"
        Me.txtVersionCodigo.ReadOnly = True
        Me.txtVersionCodigo.Size = New System.Drawing.Size(93, 20)
        Me.txtVersionCodigo.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(17, 42)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(154, 19)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Repositorio de base de datos"
        '
        'txtRepoBD
        '
        Me.txtRepoBD.Location = New System.Drawing.Point(216, 39)
        Me.txtRepoBD.Name = "txtRepoBD"
        Me.txtRepoBD.Size = New System.Drawing.Size(300, 20)
        Me.txtRepoBD.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(17, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(183, 19)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Repositorio de código"
        '
        'txtRepoCodigo
        '
        Me.txtRepoCodigo.Location = New System.Drawing.Point(216, 13)
        Me.txtRepoCodigo.Name = "txtRepoCodigo"
        Me.txtRepoCodigo.Size = New System.Drawing.Size(300, 20)
        Me.txtRepoCodigo.TabIndex = 0
        '
        'chkPush
        '
        Me.chkPush.AutoSize = True
        Me.chkPush.Checked = True
        Me.chkPush.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPush.Location = New System.Drawing.Point(532, 160)
        Me.chkPush.Name = "chkPush"
        Me.chkPush.Size = New System.Drawing.Size(98, 17)
        Me.chkPush.TabIndex = 16
        Me.chkPush.Text = "Ejecutar PUSH"
        Me.chkPush.UseVisualStyleBackColor = True
        '
        'frmGeneracionVacia
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(722, 472)
        Me.Controls.Add(Me.tabGenerar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmGeneracionVacia"
        Me.ShowInTaskbar = False
        Me.Text = "frmGeneracionVacia"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tabGenerar.ResumeLayout(False)
        Me.tabItmObjetos.ResumeLayout(False)
        Me.SplitObjPrincipal.Panel1.ResumeLayout(False)
        Me.SplitObjPrincipal.Panel1.PerformLayout()
        Me.SplitObjPrincipal.Panel2.ResumeLayout(False)
        Me.SplitObjPrincipal.Panel2.PerformLayout()
        CType(Me.SplitObjPrincipal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitObjPrincipal.ResumeLayout(False)
        Me.pnlChecks.ResumeLayout(False)
        Me.pnlChecks.PerformLayout()
        CType(Me.grdObjetos, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdErrores, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabItmControlVersiones.ResumeLayout(False)
        Me.splitCVPrincipal.Panel1.ResumeLayout(False)
        Me.splitCVPrincipal.Panel2.ResumeLayout(False)
        CType(Me.splitCVPrincipal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitCVPrincipal.ResumeLayout(False)
        CType(Me.grdVersiones, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitCVDerecho.Panel1.ResumeLayout(False)
        Me.splitCVDerecho.Panel2.ResumeLayout(False)
        CType(Me.splitCVDerecho, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitCVDerecho.ResumeLayout(False)
        Me.splitCVSuperior.Panel1.ResumeLayout(False)
        Me.splitCVSuperior.Panel1.PerformLayout()
        Me.splitCVSuperior.Panel2.ResumeLayout(False)
        CType(Me.splitCVSuperior, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitCVSuperior.ResumeLayout(False)
        CType(Me.grdScriptsAntes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitCVInferior.Panel1.ResumeLayout(False)
        Me.splitCVInferior.Panel1.PerformLayout()
        Me.splitCVInferior.Panel2.ResumeLayout(False)
        CType(Me.splitCVInferior, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitCVInferior.ResumeLayout(False)
        CType(Me.grdScriptsDespues, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabGIT.ResumeLayout(False)
        Me.tabGIT.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabGenerar As System.Windows.Forms.TabControl
    Friend WithEvents tabItmControlVersiones As System.Windows.Forms.TabPage
    Friend WithEvents tabItmObjetos As System.Windows.Forms.TabPage
    Friend WithEvents grdObjetos As System.Windows.Forms.DataGridView
    Friend WithEvents txtFiltroNombre As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents splitCVPrincipal As System.Windows.Forms.SplitContainer
    Friend WithEvents splitCVDerecho As System.Windows.Forms.SplitContainer
    Friend WithEvents splitCVSuperior As System.Windows.Forms.SplitContainer
    Friend WithEvents splitCVInferior As System.Windows.Forms.SplitContainer
    Friend WithEvents grdVersiones As System.Windows.Forms.DataGridView
    Friend WithEvents txtComentariosAntes As System.Windows.Forms.TextBox
    Friend WithEvents grdScriptsAntes As System.Windows.Forms.DataGridView
    Friend WithEvents txtComentariosDespues As System.Windows.Forms.TextBox
    Friend WithEvents grdScriptsDespues As System.Windows.Forms.DataGridView
    Friend WithEvents lblComentariosAntes As System.Windows.Forms.Label
    Friend WithEvents lblComentariosDespues As System.Windows.Forms.Label
    Friend WithEvents SplitObjPrincipal As System.Windows.Forms.SplitContainer
    Friend WithEvents grdErrores As System.Windows.Forms.DataGridView
    Friend WithEvents cboFiltroTipo As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents pnlChecks As System.Windows.Forms.Panel
    Friend WithEvents chkBorrarSiExiste As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoCrear As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoActualizar As System.Windows.Forms.CheckBox
    Friend WithEvents chkActualizarCoincidentes As System.Windows.Forms.CheckBox
    Friend WithEvents chkRellenarSiVacia As System.Windows.Forms.CheckBox
    Friend WithEvents chkEliminarNoCoincidentes As System.Windows.Forms.CheckBox
    Friend WithEvents chkReemplazarDatos As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnexarDatos As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tabGIT As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtRepoBD As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtRepoCodigo As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtVersionCodigo As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtVersionBD As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtNuevaVersion As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRamaCodigo As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtRamaBD As System.Windows.Forms.TextBox
    Friend WithEvents chkPush As System.Windows.Forms.CheckBox
End Class
