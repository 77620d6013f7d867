<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrincipal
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrincipal))
        Me.barEstado = New System.Windows.Forms.StatusStrip()
        Me.txtEstado = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pbProgreso = New System.Windows.Forms.ToolStripProgressBar()
        Me.Split = New System.Windows.Forms.SplitContainer()
        Me.tskInformacion = New Microsoft.Samples.Windows.Forms.TaskPane.TaskPane()
        Me.tskConexion = New Microsoft.Samples.Windows.Forms.TaskPane.TaskFrame()
        Me.lblBdVacia = New System.Windows.Forms.Label()
        Me.lblBDCliente = New System.Windows.Forms.Label()
        Me.lblServidor = New System.Windows.Forms.Label()
        Me.tskModo = New Microsoft.Samples.Windows.Forms.TaskPane.TaskFrame()
        Me.rboModoManual = New System.Windows.Forms.RadioButton()
        Me.rboModo = New System.Windows.Forms.RadioButton()
        Me.tskPasos = New Microsoft.Samples.Windows.Forms.TaskPane.TaskFrame()
        Me.chkComprobacionesPrevias = New System.Windows.Forms.CheckBox()
        Me.chkActualizarDatos = New System.Windows.Forms.CheckBox()
        Me.chkCompararDatos = New System.Windows.Forms.CheckBox()
        Me.chkRecompilacion = New System.Windows.Forms.CheckBox()
        Me.chkEjecucionScriptsFinales = New System.Windows.Forms.CheckBox()
        Me.chkRestauracionScriptsCliente = New System.Windows.Forms.CheckBox()
        Me.chkEjecucionScriptsPosteriores = New System.Windows.Forms.CheckBox()
        Me.chkActualizacionEstructura = New System.Windows.Forms.CheckBox()
        Me.chkEjecucionScriptsPrevios = New System.Windows.Forms.CheckBox()
        Me.chkGeneracionScriptsCliente = New System.Windows.Forms.CheckBox()
        Me.mnuActualizar = New System.Windows.Forms.ToolStrip()
        Me.mnuActualizador_Actualizar = New System.Windows.Forms.ToolStripButton()
        Me.mnuActualizador_Continuar = New System.Windows.Forms.ToolStripButton()
        Me.mnuActualizador_Cancelar = New System.Windows.Forms.ToolStripButton()
        Me.mnuActualizador_Comprobar = New System.Windows.Forms.ToolStripButton()
        Me.mnuActualizador_Generar = New System.Windows.Forms.ToolStripButton()
        Me.mnuActualizador_Restablecer = New System.Windows.Forms.ToolStripButton()
        Me.mnuPrincipal = New System.Windows.Forms.MenuStrip()
        Me.mnuPrincipal_Archivo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_GuardarLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPrincipal_Salir = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_Opciones = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_Registro = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_Registro_Activar = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_Registro_Mostrar = New System.Windows.Forms.ToolStripMenuItem()
        Me.MostrarScriptsClienteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPrincipal_Librerias = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_Librerias_Vacia = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_Librerias_Cliente = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrincipal_DACPAC = New System.Windows.Forms.ToolStripMenuItem()
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog()
        Me.barEstado.SuspendLayout()
        CType(Me.Split, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Split.Panel1.SuspendLayout()
        Me.Split.SuspendLayout()
        Me.tskInformacion.SuspendLayout()
        Me.tskConexion.SuspendLayout()
        Me.tskModo.SuspendLayout()
        Me.tskPasos.SuspendLayout()
        Me.mnuActualizar.SuspendLayout()
        Me.mnuPrincipal.SuspendLayout()
        Me.SuspendLayout()
        '
        'barEstado
        '
        Me.barEstado.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtEstado, Me.pbProgreso})
        Me.barEstado.Location = New System.Drawing.Point(0, 590)
        Me.barEstado.Name = "barEstado"
        Me.barEstado.Size = New System.Drawing.Size(1022, 22)
        Me.barEstado.SizingGrip = False
        Me.barEstado.TabIndex = 4
        Me.barEstado.Text = "StatusStrip1"
        '
        'txtEstado
        '
        Me.txtEstado.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.txtEstado.Name = "txtEstado"
        Me.txtEstado.Size = New System.Drawing.Size(855, 17)
        Me.txtEstado.Spring = True
        Me.txtEstado.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbProgreso
        '
        Me.pbProgreso.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.pbProgreso.Margin = New System.Windows.Forms.Padding(1, 3, 1, 0)
        Me.pbProgreso.Name = "pbProgreso"
        Me.pbProgreso.Size = New System.Drawing.Size(150, 19)
        '
        'Split
        '
        Me.Split.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.Split.Location = New System.Drawing.Point(0, 24)
        Me.Split.Margin = New System.Windows.Forms.Padding(5)
        Me.Split.Name = "Split"
        '
        'Split.Panel1
        '
        Me.Split.Panel1.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.Split.Panel1.Controls.Add(Me.tskInformacion)
        Me.Split.Panel1MinSize = 200
        Me.Split.Size = New System.Drawing.Size(1022, 541)
        Me.Split.SplitterDistance = 240
        Me.Split.SplitterWidth = 5
        Me.Split.TabIndex = 6
        '
        'tskInformacion
        '
        Me.tskInformacion.AutoScroll = True
        Me.tskInformacion.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.tskInformacion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tskInformacion.Controls.Add(Me.tskConexion)
        Me.tskInformacion.Controls.Add(Me.tskModo)
        Me.tskInformacion.Controls.Add(Me.tskPasos)
        Me.tskInformacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tskInformacion.Location = New System.Drawing.Point(0, 0)
        Me.tskInformacion.Name = "tskInformacion"
        Me.tskInformacion.Size = New System.Drawing.Size(240, 541)
        Me.tskInformacion.TabIndex = 0
        '
        'tskConexion
        '
        Me.tskConexion.AllowDrop = True
        Me.tskConexion.BackColor = System.Drawing.Color.White
        Me.tskConexion.CaptionBlend = New Microsoft.Samples.Windows.Forms.TaskPane.BlendFill(Microsoft.Samples.Windows.Forms.TaskPane.BlendStyle.Normal, System.Drawing.Color.SteelBlue, System.Drawing.Color.LightBlue)
        Me.tskConexion.CollapseButtonVisible = False
        Me.tskConexion.Controls.Add(Me.lblBdVacia)
        Me.tskConexion.Controls.Add(Me.lblBDCliente)
        Me.tskConexion.Controls.Add(Me.lblServidor)
        Me.tskConexion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.tskConexion.ForeColor = System.Drawing.Color.White
        Me.tskConexion.Location = New System.Drawing.Point(12, 33)
        Me.tskConexion.Name = "tskConexion"
        Me.tskConexion.Size = New System.Drawing.Size(216, 100)
        Me.tskConexion.TabIndex = 1
        Me.tskConexion.Text = "Datos Conexión"
        '
        'lblBdVacia
        '
        Me.lblBdVacia.AutoSize = True
        Me.lblBdVacia.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblBdVacia.ForeColor = System.Drawing.Color.Black
        Me.lblBdVacia.Location = New System.Drawing.Point(0, 64)
        Me.lblBdVacia.Name = "lblBdVacia"
        Me.lblBdVacia.Size = New System.Drawing.Size(55, 13)
        Me.lblBdVacia.TabIndex = 2
        Me.lblBdVacia.Text = "BD Vacia:"
        '
        'lblBDCliente
        '
        Me.lblBDCliente.AutoSize = True
        Me.lblBDCliente.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblBDCliente.ForeColor = System.Drawing.Color.Black
        Me.lblBDCliente.Location = New System.Drawing.Point(0, 40)
        Me.lblBDCliente.Name = "lblBDCliente"
        Me.lblBDCliente.Size = New System.Drawing.Size(60, 13)
        Me.lblBDCliente.TabIndex = 1
        Me.lblBDCliente.Text = "BD Cliente:"
        '
        'lblServidor
        '
        Me.lblServidor.AutoSize = True
        Me.lblServidor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblServidor.ForeColor = System.Drawing.Color.Black
        Me.lblServidor.Location = New System.Drawing.Point(0, 16)
        Me.lblServidor.Name = "lblServidor"
        Me.lblServidor.Size = New System.Drawing.Size(49, 13)
        Me.lblServidor.TabIndex = 0
        Me.lblServidor.Text = "Servidor:"
        '
        'tskModo
        '
        Me.tskModo.AllowDrop = True
        Me.tskModo.BackColor = System.Drawing.Color.White
        Me.tskModo.CaptionBlend = New Microsoft.Samples.Windows.Forms.TaskPane.BlendFill(Microsoft.Samples.Windows.Forms.TaskPane.BlendStyle.Normal, System.Drawing.Color.SteelBlue, System.Drawing.Color.LightBlue)
        Me.tskModo.CollapseButtonVisible = False
        Me.tskModo.Controls.Add(Me.rboModoManual)
        Me.tskModo.Controls.Add(Me.rboModo)
        Me.tskModo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.tskModo.ForeColor = System.Drawing.Color.White
        Me.tskModo.Location = New System.Drawing.Point(12, 166)
        Me.tskModo.Name = "tskModo"
        Me.tskModo.Size = New System.Drawing.Size(216, 60)
        Me.tskModo.TabIndex = 3
        Me.tskModo.Text = "Modo"
        '
        'rboModoManual
        '
        Me.rboModoManual.AutoSize = True
        Me.rboModoManual.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.rboModoManual.ForeColor = System.Drawing.Color.Black
        Me.rboModoManual.Location = New System.Drawing.Point(8, 31)
        Me.rboModoManual.Name = "rboModoManual"
        Me.rboModoManual.Size = New System.Drawing.Size(72, 17)
        Me.rboModoManual.TabIndex = 1
        Me.rboModoManual.TabStop = True
        Me.rboModoManual.Text = "Por pasos"
        Me.rboModoManual.UseVisualStyleBackColor = True
        '
        'rboModo
        '
        Me.rboModo.AutoSize = True
        Me.rboModo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.rboModo.ForeColor = System.Drawing.Color.Black
        Me.rboModo.Location = New System.Drawing.Point(8, 8)
        Me.rboModo.Name = "rboModo"
        Me.rboModo.Size = New System.Drawing.Size(78, 17)
        Me.rboModo.TabIndex = 0
        Me.rboModo.TabStop = True
        Me.rboModo.Text = "Automático"
        Me.rboModo.UseVisualStyleBackColor = True
        '
        'tskPasos
        '
        Me.tskPasos.AllowDrop = True
        Me.tskPasos.BackColor = System.Drawing.Color.White
        Me.tskPasos.CaptionBlend = New Microsoft.Samples.Windows.Forms.TaskPane.BlendFill(Microsoft.Samples.Windows.Forms.TaskPane.BlendStyle.Normal, System.Drawing.Color.SteelBlue, System.Drawing.Color.LightBlue)
        Me.tskPasos.CollapseButtonVisible = False
        Me.tskPasos.Controls.Add(Me.chkComprobacionesPrevias)
        Me.tskPasos.Controls.Add(Me.chkActualizarDatos)
        Me.tskPasos.Controls.Add(Me.chkCompararDatos)
        Me.tskPasos.Controls.Add(Me.chkRecompilacion)
        Me.tskPasos.Controls.Add(Me.chkEjecucionScriptsFinales)
        Me.tskPasos.Controls.Add(Me.chkRestauracionScriptsCliente)
        Me.tskPasos.Controls.Add(Me.chkEjecucionScriptsPosteriores)
        Me.tskPasos.Controls.Add(Me.chkActualizacionEstructura)
        Me.tskPasos.Controls.Add(Me.chkEjecucionScriptsPrevios)
        Me.tskPasos.Controls.Add(Me.chkGeneracionScriptsCliente)
        Me.tskPasos.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.tskPasos.ForeColor = System.Drawing.Color.White
        Me.tskPasos.Location = New System.Drawing.Point(12, 259)
        Me.tskPasos.Name = "tskPasos"
        Me.tskPasos.Size = New System.Drawing.Size(216, 250)
        Me.tskPasos.TabIndex = 5
        Me.tskPasos.Text = "Pasos"
        '
        'chkComprobacionesPrevias
        '
        Me.chkComprobacionesPrevias.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkComprobacionesPrevias.ForeColor = System.Drawing.Color.Black
        Me.chkComprobacionesPrevias.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkComprobacionesPrevias.Location = New System.Drawing.Point(8, 6)
        Me.chkComprobacionesPrevias.Name = "chkComprobacionesPrevias"
        Me.chkComprobacionesPrevias.Size = New System.Drawing.Size(205, 21)
        Me.chkComprobacionesPrevias.TabIndex = 9
        Me.chkComprobacionesPrevias.Text = "Comprobaciones previas"
        Me.chkComprobacionesPrevias.UseVisualStyleBackColor = False
        '
        'chkActualizarDatos
        '
        Me.chkActualizarDatos.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkActualizarDatos.ForeColor = System.Drawing.Color.Black
        Me.chkActualizarDatos.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkActualizarDatos.Location = New System.Drawing.Point(8, 219)
        Me.chkActualizarDatos.Name = "chkActualizarDatos"
        Me.chkActualizarDatos.Size = New System.Drawing.Size(205, 16)
        Me.chkActualizarDatos.TabIndex = 8
        Me.chkActualizarDatos.Text = "Actualización Datos"
        Me.chkActualizarDatos.UseVisualStyleBackColor = False
        '
        'chkCompararDatos
        '
        Me.chkCompararDatos.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkCompararDatos.ForeColor = System.Drawing.Color.Black
        Me.chkCompararDatos.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkCompararDatos.Location = New System.Drawing.Point(8, 197)
        Me.chkCompararDatos.Name = "chkCompararDatos"
        Me.chkCompararDatos.Size = New System.Drawing.Size(205, 16)
        Me.chkCompararDatos.TabIndex = 7
        Me.chkCompararDatos.Text = "Comparación Datos"
        Me.chkCompararDatos.UseVisualStyleBackColor = False
        '
        'chkRecompilacion
        '
        Me.chkRecompilacion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkRecompilacion.ForeColor = System.Drawing.Color.Black
        Me.chkRecompilacion.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkRecompilacion.Location = New System.Drawing.Point(8, 175)
        Me.chkRecompilacion.Name = "chkRecompilacion"
        Me.chkRecompilacion.Size = New System.Drawing.Size(205, 16)
        Me.chkRecompilacion.TabIndex = 6
        Me.chkRecompilacion.Text = "Recompilación"
        Me.chkRecompilacion.UseVisualStyleBackColor = False
        '
        'chkEjecucionScriptsFinales
        '
        Me.chkEjecucionScriptsFinales.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkEjecucionScriptsFinales.ForeColor = System.Drawing.Color.Black
        Me.chkEjecucionScriptsFinales.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEjecucionScriptsFinales.Location = New System.Drawing.Point(8, 152)
        Me.chkEjecucionScriptsFinales.Name = "chkEjecucionScriptsFinales"
        Me.chkEjecucionScriptsFinales.Size = New System.Drawing.Size(205, 17)
        Me.chkEjecucionScriptsFinales.TabIndex = 5
        Me.chkEjecucionScriptsFinales.Text = "Ejecución Scripts Finales"
        Me.chkEjecucionScriptsFinales.UseVisualStyleBackColor = False
        '
        'chkRestauracionScriptsCliente
        '
        Me.chkRestauracionScriptsCliente.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkRestauracionScriptsCliente.ForeColor = System.Drawing.Color.Black
        Me.chkRestauracionScriptsCliente.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkRestauracionScriptsCliente.Location = New System.Drawing.Point(8, 129)
        Me.chkRestauracionScriptsCliente.Name = "chkRestauracionScriptsCliente"
        Me.chkRestauracionScriptsCliente.Size = New System.Drawing.Size(205, 17)
        Me.chkRestauracionScriptsCliente.TabIndex = 4
        Me.chkRestauracionScriptsCliente.Text = "Restauración Scripts Cliente"
        Me.chkRestauracionScriptsCliente.UseVisualStyleBackColor = False
        '
        'chkEjecucionScriptsPosteriores
        '
        Me.chkEjecucionScriptsPosteriores.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkEjecucionScriptsPosteriores.ForeColor = System.Drawing.Color.Black
        Me.chkEjecucionScriptsPosteriores.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEjecucionScriptsPosteriores.Location = New System.Drawing.Point(8, 106)
        Me.chkEjecucionScriptsPosteriores.Name = "chkEjecucionScriptsPosteriores"
        Me.chkEjecucionScriptsPosteriores.Size = New System.Drawing.Size(205, 17)
        Me.chkEjecucionScriptsPosteriores.TabIndex = 3
        Me.chkEjecucionScriptsPosteriores.Text = "Ejecución Scripts Posteriores"
        Me.chkEjecucionScriptsPosteriores.UseVisualStyleBackColor = False
        '
        'chkActualizacionEstructura
        '
        Me.chkActualizacionEstructura.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkActualizacionEstructura.ForeColor = System.Drawing.Color.Black
        Me.chkActualizacionEstructura.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkActualizacionEstructura.Location = New System.Drawing.Point(8, 83)
        Me.chkActualizacionEstructura.Name = "chkActualizacionEstructura"
        Me.chkActualizacionEstructura.Size = New System.Drawing.Size(205, 17)
        Me.chkActualizacionEstructura.TabIndex = 2
        Me.chkActualizacionEstructura.Text = "Actualización Estructura"
        Me.chkActualizacionEstructura.UseVisualStyleBackColor = False
        '
        'chkEjecucionScriptsPrevios
        '
        Me.chkEjecucionScriptsPrevios.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkEjecucionScriptsPrevios.ForeColor = System.Drawing.Color.Black
        Me.chkEjecucionScriptsPrevios.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEjecucionScriptsPrevios.Location = New System.Drawing.Point(8, 60)
        Me.chkEjecucionScriptsPrevios.Name = "chkEjecucionScriptsPrevios"
        Me.chkEjecucionScriptsPrevios.Size = New System.Drawing.Size(205, 17)
        Me.chkEjecucionScriptsPrevios.TabIndex = 1
        Me.chkEjecucionScriptsPrevios.Text = "Ejecución Scripts Previos"
        Me.chkEjecucionScriptsPrevios.UseVisualStyleBackColor = False
        '
        'chkGeneracionScriptsCliente
        '
        Me.chkGeneracionScriptsCliente.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkGeneracionScriptsCliente.ForeColor = System.Drawing.Color.Black
        Me.chkGeneracionScriptsCliente.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkGeneracionScriptsCliente.Location = New System.Drawing.Point(8, 33)
        Me.chkGeneracionScriptsCliente.Name = "chkGeneracionScriptsCliente"
        Me.chkGeneracionScriptsCliente.Size = New System.Drawing.Size(205, 21)
        Me.chkGeneracionScriptsCliente.TabIndex = 0
        Me.chkGeneracionScriptsCliente.Text = "Generación Scripts Cliente"
        Me.chkGeneracionScriptsCliente.UseVisualStyleBackColor = False
        '
        'mnuActualizar
        '
        Me.mnuActualizar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.mnuActualizar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuActualizador_Actualizar, Me.mnuActualizador_Continuar, Me.mnuActualizador_Cancelar, Me.mnuActualizador_Comprobar, Me.mnuActualizador_Generar, Me.mnuActualizador_Restablecer})
        Me.mnuActualizar.Location = New System.Drawing.Point(0, 565)
        Me.mnuActualizar.Name = "mnuActualizar"
        Me.mnuActualizar.Size = New System.Drawing.Size(1022, 25)
        Me.mnuActualizar.TabIndex = 3
        Me.mnuActualizar.Text = "ToolStrip1"
        '
        'mnuActualizador_Actualizar
        '
        Me.mnuActualizador_Actualizar.Image = Global.Renravia.My.Resources.Resources.imgFlechaIniciar
        Me.mnuActualizador_Actualizar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuActualizador_Actualizar.Name = "mnuActualizador_Actualizar"
        Me.mnuActualizador_Actualizar.Size = New System.Drawing.Size(79, 22)
        Me.mnuActualizador_Actualizar.Text = "Actualizar"
        '
        'mnuActualizador_Continuar
        '
        Me.mnuActualizador_Continuar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.mnuActualizador_Continuar.Image = Global.Renravia.My.Resources.Resources.imgFlechaContinuar
        Me.mnuActualizador_Continuar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuActualizador_Continuar.Name = "mnuActualizador_Continuar"
        Me.mnuActualizador_Continuar.Size = New System.Drawing.Size(80, 22)
        Me.mnuActualizador_Continuar.Text = "Continuar"
        Me.mnuActualizador_Continuar.Visible = False
        '
        'mnuActualizador_Cancelar
        '
        Me.mnuActualizador_Cancelar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.mnuActualizador_Cancelar.Image = Global.Renravia.My.Resources.Resources.imgParar
        Me.mnuActualizador_Cancelar.ImageTransparentColor = System.Drawing.Color.White
        Me.mnuActualizador_Cancelar.Name = "mnuActualizador_Cancelar"
        Me.mnuActualizador_Cancelar.Size = New System.Drawing.Size(73, 22)
        Me.mnuActualizador_Cancelar.Text = "Cancelar"
        Me.mnuActualizador_Cancelar.Visible = False
        '
        'mnuActualizador_Comprobar
        '
        Me.mnuActualizador_Comprobar.Image = Global.Renravia.My.Resources.Resources.imgResultadoBien
        Me.mnuActualizador_Comprobar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuActualizador_Comprobar.Name = "mnuActualizador_Comprobar"
        Me.mnuActualizador_Comprobar.Size = New System.Drawing.Size(88, 22)
        Me.mnuActualizador_Comprobar.Text = "Comprobar"
        '
        'mnuActualizador_Generar
        '
        Me.mnuActualizador_Generar.Image = Global.Renravia.My.Resources.Resources.imgFlechaContinuar
        Me.mnuActualizador_Generar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuActualizador_Generar.Name = "mnuActualizador_Generar"
        Me.mnuActualizador_Generar.Size = New System.Drawing.Size(109, 22)
        Me.mnuActualizador_Generar.Text = "Generar Versión"
        '
        'mnuActualizador_Restablecer
        '
        Me.mnuActualizador_Restablecer.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.mnuActualizador_Restablecer.Image = Global.Renravia.My.Resources.Resources.RolledBack
        Me.mnuActualizador_Restablecer.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuActualizador_Restablecer.Name = "mnuActualizador_Restablecer"
        Me.mnuActualizador_Restablecer.Size = New System.Drawing.Size(87, 22)
        Me.mnuActualizador_Restablecer.Text = "Restablecer"
        Me.mnuActualizador_Restablecer.Visible = False
        '
        'mnuPrincipal
        '
        Me.mnuPrincipal.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrincipal_Archivo, Me.mnuPrincipal_Opciones})
        Me.mnuPrincipal.Location = New System.Drawing.Point(0, 0)
        Me.mnuPrincipal.Name = "mnuPrincipal"
        Me.mnuPrincipal.Size = New System.Drawing.Size(1022, 24)
        Me.mnuPrincipal.TabIndex = 7
        Me.mnuPrincipal.Text = "MenuStrip1"
        '
        'mnuPrincipal_Archivo
        '
        Me.mnuPrincipal_Archivo.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrincipal_GuardarLog, Me.ToolStripSeparator1, Me.mnuPrincipal_Salir})
        Me.mnuPrincipal_Archivo.Name = "mnuPrincipal_Archivo"
        Me.mnuPrincipal_Archivo.Size = New System.Drawing.Size(60, 20)
        Me.mnuPrincipal_Archivo.Text = "&Archivo"
        '
        'mnuPrincipal_GuardarLog
        '
        Me.mnuPrincipal_GuardarLog.Name = "mnuPrincipal_GuardarLog"
        Me.mnuPrincipal_GuardarLog.Size = New System.Drawing.Size(139, 22)
        Me.mnuPrincipal_GuardarLog.Text = "&Guardar Log"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(136, 6)
        '
        'mnuPrincipal_Salir
        '
        Me.mnuPrincipal_Salir.Name = "mnuPrincipal_Salir"
        Me.mnuPrincipal_Salir.Size = New System.Drawing.Size(139, 22)
        Me.mnuPrincipal_Salir.Text = "&Salir"
        '
        'mnuPrincipal_Opciones
        '
        Me.mnuPrincipal_Opciones.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrincipal_Registro, Me.MostrarScriptsClienteToolStripMenuItem, Me.ToolStripSeparator2, Me.mnuPrincipal_Librerias, Me.mnuPrincipal_DACPAC})
        Me.mnuPrincipal_Opciones.Name = "mnuPrincipal_Opciones"
        Me.mnuPrincipal_Opciones.Size = New System.Drawing.Size(69, 20)
        Me.mnuPrincipal_Opciones.Text = "&Opciones"
        '
        'mnuPrincipal_Registro
        '
        Me.mnuPrincipal_Registro.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrincipal_Registro_Activar, Me.mnuPrincipal_Registro_Mostrar})
        Me.mnuPrincipal_Registro.Name = "mnuPrincipal_Registro"
        Me.mnuPrincipal_Registro.Size = New System.Drawing.Size(234, 22)
        Me.mnuPrincipal_Registro.Text = "&Registro"
        '
        'mnuPrincipal_Registro_Activar
        '
        Me.mnuPrincipal_Registro_Activar.CheckOnClick = True
        Me.mnuPrincipal_Registro_Activar.Name = "mnuPrincipal_Registro_Activar"
        Me.mnuPrincipal_Registro_Activar.Size = New System.Drawing.Size(115, 22)
        Me.mnuPrincipal_Registro_Activar.Text = "&Activar"
        '
        'mnuPrincipal_Registro_Mostrar
        '
        Me.mnuPrincipal_Registro_Mostrar.Name = "mnuPrincipal_Registro_Mostrar"
        Me.mnuPrincipal_Registro_Mostrar.Size = New System.Drawing.Size(115, 22)
        Me.mnuPrincipal_Registro_Mostrar.Text = "&Mostrar"
        '
        'MostrarScriptsClienteToolStripMenuItem
        '
        Me.MostrarScriptsClienteToolStripMenuItem.Name = "MostrarScriptsClienteToolStripMenuItem"
        Me.MostrarScriptsClienteToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.MostrarScriptsClienteToolStripMenuItem.Text = "&Mostrar Scripts Personalizados"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(231, 6)
        '
        'mnuPrincipal_Librerias
        '
        Me.mnuPrincipal_Librerias.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrincipal_Librerias_Vacia, Me.mnuPrincipal_Librerias_Cliente})
        Me.mnuPrincipal_Librerias.Name = "mnuPrincipal_Librerias"
        Me.mnuPrincipal_Librerias.Size = New System.Drawing.Size(234, 22)
        Me.mnuPrincipal_Librerias.Text = "Cargar Librerías versión"
        '
        'mnuPrincipal_Librerias_Vacia
        '
        Me.mnuPrincipal_Librerias_Vacia.Name = "mnuPrincipal_Librerias_Vacia"
        Me.mnuPrincipal_Librerias_Vacia.Size = New System.Drawing.Size(129, 22)
        Me.mnuPrincipal_Librerias_Vacia.Text = "BD Vacía"
        '
        'mnuPrincipal_Librerias_Cliente
        '
        Me.mnuPrincipal_Librerias_Cliente.Name = "mnuPrincipal_Librerias_Cliente"
        Me.mnuPrincipal_Librerias_Cliente.Size = New System.Drawing.Size(129, 22)
        Me.mnuPrincipal_Librerias_Cliente.Text = "BD Cliente"
        '
        'mnuPrincipal_DACPAC
        '
        Me.mnuPrincipal_DACPAC.Name = "mnuPrincipal_DACPAC"
        Me.mnuPrincipal_DACPAC.Size = New System.Drawing.Size(234, 22)
        Me.mnuPrincipal_DACPAC.Text = "Aplicar DACPAC"
        '
        'frmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1022, 612)
        Me.Controls.Add(Me.Split)
        Me.Controls.Add(Me.mnuActualizar)
        Me.Controls.Add(Me.barEstado)
        Me.Controls.Add(Me.mnuPrincipal)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuPrincipal
        Me.Name = "frmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Actualizador"
        Me.barEstado.ResumeLayout(False)
        Me.barEstado.PerformLayout()
        Me.Split.Panel1.ResumeLayout(False)
        CType(Me.Split, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Split.ResumeLayout(False)
        Me.tskInformacion.ResumeLayout(False)
        Me.tskConexion.ResumeLayout(False)
        Me.tskConexion.PerformLayout()
        Me.tskModo.ResumeLayout(False)
        Me.tskModo.PerformLayout()
        Me.tskPasos.ResumeLayout(False)
        Me.mnuActualizar.ResumeLayout(False)
        Me.mnuActualizar.PerformLayout()
        Me.mnuPrincipal.ResumeLayout(False)
        Me.mnuPrincipal.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents barEstado As System.Windows.Forms.StatusStrip
    Friend WithEvents txtEstado As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents pbProgreso As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents Split As System.Windows.Forms.SplitContainer
    Friend WithEvents mnuPrincipal As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuPrincipal_Archivo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrincipal_Salir As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tskInformacion As Microsoft.Samples.Windows.Forms.TaskPane.TaskPane
    Friend WithEvents tskConexion As Microsoft.Samples.Windows.Forms.TaskPane.TaskFrame
    Friend WithEvents tskModo As Microsoft.Samples.Windows.Forms.TaskPane.TaskFrame
    Friend WithEvents tskPasos As Microsoft.Samples.Windows.Forms.TaskPane.TaskFrame
    Friend WithEvents lblBdVacia As System.Windows.Forms.Label
    Friend WithEvents lblBDCliente As System.Windows.Forms.Label
    Friend WithEvents lblServidor As System.Windows.Forms.Label
    Friend WithEvents rboModoManual As System.Windows.Forms.RadioButton
    Friend WithEvents rboModo As System.Windows.Forms.RadioButton
    Friend WithEvents chkGeneracionScriptsCliente As System.Windows.Forms.CheckBox
    Friend WithEvents chkEjecucionScriptsPrevios As System.Windows.Forms.CheckBox
    Friend WithEvents chkActualizacionEstructura As System.Windows.Forms.CheckBox
    Friend WithEvents chkEjecucionScriptsPosteriores As System.Windows.Forms.CheckBox
    Friend WithEvents chkRestauracionScriptsCliente As System.Windows.Forms.CheckBox
    Friend WithEvents chkRecompilacion As System.Windows.Forms.CheckBox
    Friend WithEvents chkEjecucionScriptsFinales As System.Windows.Forms.CheckBox
    Friend WithEvents mnuPrincipal_Registro As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrincipal_Registro_Activar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrincipal_Registro_Mostrar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrincipal_Opciones As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuActualizar As System.Windows.Forms.ToolStrip
    Friend WithEvents mnuActualizador_Actualizar As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuActualizador_Continuar As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuActualizador_Cancelar As System.Windows.Forms.ToolStripButton
    Friend WithEvents chkCompararDatos As System.Windows.Forms.CheckBox
    Friend WithEvents mnuActualizador_Generar As System.Windows.Forms.ToolStripButton
    Friend WithEvents chkActualizarDatos As System.Windows.Forms.CheckBox
    Friend WithEvents mnuActualizador_Restablecer As System.Windows.Forms.ToolStripButton
    Friend WithEvents MostrarScriptsClienteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrincipal_GuardarLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents mnuPrincipal_Librerias As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPrincipal_Librerias_Vacia As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrincipal_Librerias_Cliente As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuActualizador_Comprobar As System.Windows.Forms.ToolStripButton
    Friend WithEvents chkComprobacionesPrevias As System.Windows.Forms.CheckBox
    Friend WithEvents mnuPrincipal_DACPAC As System.Windows.Forms.ToolStripMenuItem
End Class
