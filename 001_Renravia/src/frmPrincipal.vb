' Main window of a database updater, which lays itself out by the global run mode. In
' empty-generation mode it hosts a generation form and hides the step panel. In every other mode
' it subscribes to gActualizador's progress and step events and hosts the update form, adding a
' second tab for data comparison when EsIC is true. The step checkboxes mirror
' gActualizador.Opciones: in automatic mode the options drive the boxes, and in manual mode the
' boxes drive the options. The step events turn each box bold with a working image, then set a
' result image and enable Continue and Cancel. Closing asks for confirmation while any structure
' step has no image yet, then calls Termina.
Imports System.IO
Public Class frmPrincipal
    ''' <summary>
    ''' Created in Load for every mode except empty generation; the Actualizar menu clears its
    ''' grdMensajes before each run.
    ''' </summary>
    Private pFrmActualizacion As frmActualizacion
    ''' <summary>
    ''' Exists only in empty-generation mode, which is also the only mode where the Generar and
    ''' Comprobar menus that call it are visible.
    ''' </summary>
    Private pFrmGeneracionVacia As frmGeneracionVacia
    ''' <summary>
    ''' Created only when EsIC is true; TerminaPaso and the Restablecer menu call RellenaDiferencias
    ''' on it.
    ''' </summary>
    Private pFrmComparacionDatos As frmComparacion
    Private pFrmLibrerias As frmLibrerias

    ''' <summary>
    ''' Declared WithEvents so that assigning the TabControl built in Load attaches
    ''' TabMain_SelectedIndexChanged; it stays Nothing unless EsIC, so code that selects tabs must
    ''' run only in that case.
    ''' </summary>
    Friend WithEvents TabMain As System.Windows.Forms.TabControl
    Friend tabItmEstructura As System.Windows.Forms.TabPage
    Friend tabItmDatos As System.Windows.Forms.TabPage

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' IniciaPaso gives a step's checkbox an image, so a Nothing image means that step never
    ''' started. Only the eight structure steps are tested; the two data-step boxes don't count. The
    ''' question is asked only outside the generation, cliente and dacpac modes, and only with
    ''' automatic mode selected. Answering No cancels the close and exits before Termina is called.
    ''' </summary>
    Private Sub frmPrincipal_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If chkComprobacionesPrevias.Image Is Nothing OrElse chkActualizacionEstructura.Image Is Nothing OrElse chkEjecucionScriptsFinales.Image Is Nothing OrElse _
                    chkEjecucionScriptsPosteriores.Image Is Nothing OrElse chkEjecucionScriptsPrevios.Image Is Nothing OrElse chkGeneracionScriptsCliente.Image Is Nothing OrElse _
                    chkRecompilacion.Image Is Nothing OrElse chkRestauracionScriptsCliente.Image Is Nothing Then
                If (gModo <> eModoEjecucion.eModoGeneracionVacia And gModo <> eModoEjecucion.eModoCliente And gModo <> eModoEjecucion.eModoDacPac) AndAlso rboModo.Checked Then
                    If MsgBox("No se ha completado la actualización." & vbNewLine & "¿Desea salir?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Actualizador") = MsgBoxResult.No Then
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
            End If

            If Not gActualizador Is Nothing Then gActualizador.Termina()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Sits outside the Try, so Termina is still requested when the confirmation or the first
        ' Termina call throws.
        If Not gActualizador Is Nothing Then gActualizador.Termina()
    End Sub

#Region "Eventos del frm Principal"
    Private Sub frmPrincipal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Appends the settings value to the designer's label text, which acts as a fixed prefix.
        lblServidor.Text = lblServidor.Text & " " & My.Settings.Servidor
        lblBDCliente.Text = lblBDCliente.Text & " " & My.Settings.BBDDCliente
        lblBdVacia.Text = lblBdVacia.Text & " " & My.Settings.BBDDVacia

        ' Showing the log is possible only while logging is switched on, and
        ' Registro_Activar_Click keeps the two items in step.
        mnuPrincipal_Registro_Mostrar.Enabled = mnuPrincipal_Registro_Activar.Checked

        ' No gActualizador handlers are attached in this branch, so step and progress events don't
        ' reach this window in generation mode. The form is embedded as a child control, which
        ' needs TopLevel False. Panel1, which holds the step checkboxes, is collapsed.
        If gModo = eModoEjecucion.eModoGeneracionVacia Then
            mnuActualizador_Actualizar.Visible = False
            mnuActualizador_Generar.Visible = True
            mnuActualizador_Comprobar.Visible = True
            mnuPrincipal_DACPAC.Visible = False

            pFrmGeneracionVacia = New frmGeneracionVacia
            pFrmGeneracionVacia.TopLevel = False
            pFrmGeneracionVacia.Dock = DockStyle.Fill
            Me.Split.Panel1Collapsed = True
            Me.Split.Panel2.Controls.Add(pFrmGeneracionVacia)
            pFrmGeneracionVacia.Show()
        Else
            ' Cliente mode disables the update, log, step and library menus, and it is the only
            ' mode that enables DACPAC; every other non-generation mode hides DACPAC.
            If gModo = eModoEjecucion.eModoCliente Then
                Me.mnuActualizar.Enabled = False
                Me.tskInformacion.Enabled = False

                Me.tskPasos.Enabled = False
                Me.MostrarScriptsClienteToolStripMenuItem.Enabled = False

                Me.mnuPrincipal_Registro.Enabled = False
                Me.mnuPrincipal_GuardarLog.Enabled = False

                Me.mnuPrincipal_Librerias_Cliente.Enabled = False
                Me.mnuPrincipal_DACPAC.Enabled = True
            Else
                mnuPrincipal_DACPAC.Visible = False
            End If

            ' These three subscriptions are removed and added again around the DACPAC dialog in
            ' mnuPrincipal_DACPAC_Click.
            AddHandler gActualizador.EstadoProceso, AddressOf ActualizadorRefrescaestado
            AddHandler gActualizador.IniciaPaso, AddressOf ActualizadorIniciaPaso
            AddHandler gActualizador.TerminaPaso, AddressOf ActualizadorTerminaPaso


            ' The two data steps are offered only when EsIC is true, matching the options
            ' ActualizaPasos sets for automatic mode.
            chkCompararDatos.Visible = gActualizador.EsIC
            chkActualizarDatos.Visible = gActualizador.EsIC

            Me.mnuActualizador_Actualizar.Visible = True
            Me.mnuActualizador_Generar.Visible = False
            Me.mnuActualizador_Comprobar.Visible = False

            pFrmActualizacion = New frmActualizacion
            pFrmActualizacion.TopLevel = False
            pFrmActualizacion.AutoSize = True
            pFrmActualizacion.Dock = DockStyle.Fill

            ' With EsIC, the update and comparison forms each sit on their own tab page; without
            ' it, the update form fills Panel2 directly.
            If gActualizador.EsIC Then
                Me.TabMain = New System.Windows.Forms.TabControl()
                Me.TabMain.Dock = DockStyle.Fill
                Me.Split.Panel2.Controls.Add(Me.TabMain)

                Me.tabItmEstructura = New System.Windows.Forms.TabPage()
                Me.tabItmEstructura.Text = "Estructura"
                Me.TabMain.TabPages.Add(Me.tabItmEstructura)
                Me.tabItmDatos = New System.Windows.Forms.TabPage()
                Me.tabItmDatos.Text = "Datos"
                Me.TabMain.TabPages.Add(Me.tabItmDatos)

                pFrmComparacionDatos = New frmComparacion()
                pFrmComparacionDatos.TopLevel = False
                pFrmComparacionDatos.AutoSize = True
                pFrmComparacionDatos.Dock = DockStyle.Fill

                tabItmEstructura.Controls.Add(pFrmActualizacion)
                tabItmDatos.Controls.Add(pFrmComparacionDatos)

                pFrmActualizacion.Show()
                pFrmComparacionDatos.Show()
            Else
                Me.Split.Panel2.Controls.Add(pFrmActualizacion)
                pFrmActualizacion.Show()
            End If

            ' Loads the checkboxes from the current mode and options once the controls they depend
            ' on exist.
            ActualizaPasos()
        End If

        Me.Text = "Actualizador (Versión exe: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & ")"
    End Sub

    ''' <summary>
    ''' Automatic mode switches every structure option on and sets the two data options to EsIC;
    ''' manual mode keeps the options the user chose. Assigning a radio's Checked can re-enter
    ''' through the radio handlers, which call this method again. The recursion ends because
    ''' assigning the same value a second time raises no CheckedChanged.
    ''' </summary>
    Private Sub ActualizaPasos()
        If gActualizador.ModoAutomatico Then
            rboModo.Checked = True

            gActualizador.Opciones.ComprobacionesPrevias = True
            gActualizador.Opciones.ActualizacionEstructura = True
            gActualizador.Opciones.EjecucionScriptsFinales = True
            gActualizador.Opciones.EjecucionScriptsPosteriores = True
            gActualizador.Opciones.EjecucionScriptsPrevios = True
            gActualizador.Opciones.GeneracionScriptsCliente = True
            gActualizador.Opciones.RestauracionScriptsCliente = True
            gActualizador.Opciones.Recompilacion = True
            gActualizador.Opciones.ComparacionDatos = gActualizador.EsIC
            gActualizador.Opciones.ActualizacionDatos = gActualizador.EsIC
        Else
            rboModoManual.Checked = True
        End If

        ' Each assignment raises that box's CheckedChanged. The handler either writes the option
        ' back to the box or copies the box into the option, and both values are already equal
        ' here, so nothing further changes.
        chkComprobacionesPrevias.Checked = gActualizador.Opciones.ComprobacionesPrevias
        chkActualizacionEstructura.Checked = gActualizador.Opciones.ActualizacionEstructura
        chkEjecucionScriptsFinales.Checked = gActualizador.Opciones.EjecucionScriptsFinales
        chkEjecucionScriptsPosteriores.Checked = gActualizador.Opciones.EjecucionScriptsPosteriores
        chkEjecucionScriptsPrevios.Checked = gActualizador.Opciones.EjecucionScriptsPrevios
        chkGeneracionScriptsCliente.Checked = gActualizador.Opciones.GeneracionScriptsCliente
        chkRestauracionScriptsCliente.Checked = gActualizador.Opciones.RestauracionScriptsCliente
        chkRecompilacion.Checked = gActualizador.Opciones.Recompilacion
        chkCompararDatos.Checked = gActualizador.Opciones.ComparacionDatos
        chkActualizarDatos.Checked = gActualizador.Opciones.ActualizacionDatos
    End Sub

    ''' <summary>
    ''' Clamps the percentage into the bar's range, so with a 0 to 100 bar, -5 shows 0 and 150 shows
    ''' 100. DoEvents processes pending window messages, so the text and bar repaint while the
    ''' caller is still busy. Any error while refreshing is swallowed and never reaches the caller.
    ''' </summary>
    Private Sub ActualizadorRefrescaestado(ByVal aMensaje As String, ByVal aPorcentaje As Int32)
        Try
            txtEstado.Text = aMensaje

            If aPorcentaje < pbProgreso.Minimum Then
                pbProgreso.Value = pbProgreso.Minimum
            ElseIf aPorcentaje > pbProgreso.Maximum Then
                pbProgreso.Value = pbProgreso.Maximum
            Else
                pbProgreso.Value = aPorcentaje
            End If

            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Opciones"
    ''' <summary>
    ''' When the user switches radios, both this handler and rboModoManual_CheckedChanged fire, and
    ''' they set ModoAutomatico to the same value.
    ''' </summary>
    Private Sub rboModo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rboModo.CheckedChanged
        If rboModo.Checked Then
            gActualizador.ModoAutomatico = True
        Else
            gActualizador.ModoAutomatico = False
        End If
        ActualizaPasos()
    End Sub

    Private Sub rboModoManual_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rboModoManual.CheckedChanged
        If rboModoManual.Checked Then
            gActualizador.ModoAutomatico = False
        Else
            gActualizador.ModoAutomatico = True
        End If
        ActualizaPasos()
    End Sub

    ''' <summary>
    ''' Marks the started step bold with the working image; that non-Nothing image is what
    ''' FormClosing reads as "started". Step values without a Case are ignored.
    ''' </summary>
    Private Sub ActualizadorIniciaPaso(ByVal aPaso As ePasosActualizador)
        Select Case aPaso
            Case ePasosActualizador.ComprobacionesPrevias
                chkComprobacionesPrevias.Font = New Font(chkComprobacionesPrevias.Font, FontStyle.Bold)
                chkComprobacionesPrevias.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.ActualizacionEstructura
                chkActualizacionEstructura.Font = New Font(chkActualizacionEstructura.Font, FontStyle.Bold)
                chkActualizacionEstructura.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.EjecucionScriptsFinales
                chkEjecucionScriptsFinales.Font = New Font(Me.chkEjecucionScriptsFinales.Font, FontStyle.Bold)
                chkEjecucionScriptsFinales.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.EjecucionScriptsPosteriores
                chkEjecucionScriptsPosteriores.Font = New Font(Me.chkEjecucionScriptsPosteriores.Font, FontStyle.Bold)
                chkEjecucionScriptsPosteriores.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.EjecucionScriptsPrevios
                chkEjecucionScriptsPrevios.Font = New Font(Me.chkEjecucionScriptsPrevios.Font, FontStyle.Bold)
                chkEjecucionScriptsPrevios.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.GeneracionScriptsCliente
                chkGeneracionScriptsCliente.Font = New Font(Me.chkGeneracionScriptsCliente.Font, FontStyle.Bold)
                chkGeneracionScriptsCliente.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.Recompilacion
                chkRecompilacion.Font = New Font(Me.chkRecompilacion.Font, FontStyle.Bold)
                chkRecompilacion.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.RestauracionScriptsCliente
                chkRestauracionScriptsCliente.Font = New Font(Me.chkRestauracionScriptsCliente.Font, FontStyle.Bold)
                chkRestauracionScriptsCliente.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.ComparacionDatos
                chkCompararDatos.Font = New Font(Me.chkCompararDatos.Font, FontStyle.Bold)
                chkCompararDatos.Image = My.Resources.imgTrabajando
            Case ePasosActualizador.ActualizacionDatos
                chkActualizarDatos.Font = New Font(Me.chkActualizarDatos.Font, FontStyle.Bold)
                chkActualizarDatos.Image = My.Resources.imgTrabajando
        End Select
    End Sub

    ''' <summary>
    ''' eError gives the failure image, and any other state gives the success image.
    ''' </summary>
    Private Sub ActualizadorTerminaPaso(ByVal aPaso As ePasosActualizador, ByVal aEstado As eTiposMensajesActualizador)
        Dim pImagen As System.Drawing.Image
        If aEstado = eTiposMensajesActualizador.eError Then
            pImagen = My.Resources.imgResultadoMal
        Else
            pImagen = My.Resources.imgResultadoBien
        End If

        ' The last step is Recompilacion without EsIC and ActualizacionDatos with EsIC. For
        ' example, with EsIC true, finishing Recompilacion gives False and the run is not treated
        ' as ended.
        Dim pFinEjecucion As Boolean = ((aPaso = ePasosActualizador.Recompilacion And Not gActualizador.EsIC) Or (aPaso = ePasosActualizador.ActualizacionDatos And gActualizador.EsIC))

        Select Case aPaso
            Case ePasosActualizador.ComprobacionesPrevias
                chkComprobacionesPrevias.Font = New Font(chkComprobacionesPrevias.Font, FontStyle.Regular)
                chkComprobacionesPrevias.Image = pImagen
            Case ePasosActualizador.ActualizacionEstructura
                chkActualizacionEstructura.Font = New Font(chkActualizacionEstructura.Font, FontStyle.Regular)
                chkActualizacionEstructura.Image = pImagen
            Case ePasosActualizador.EjecucionScriptsFinales
                chkEjecucionScriptsFinales.Font = New Font(chkEjecucionScriptsFinales.Font, FontStyle.Regular)
                chkEjecucionScriptsFinales.Image = pImagen
            Case ePasosActualizador.EjecucionScriptsPosteriores
                chkEjecucionScriptsPosteriores.Font = New Font(chkEjecucionScriptsPosteriores.Font, FontStyle.Regular)
                chkEjecucionScriptsPosteriores.Image = pImagen
            Case ePasosActualizador.EjecucionScriptsPrevios
                chkEjecucionScriptsPrevios.Font = New Font(chkEjecucionScriptsPrevios.Font, FontStyle.Regular)
                chkEjecucionScriptsPrevios.Image = pImagen
            Case ePasosActualizador.GeneracionScriptsCliente
                chkGeneracionScriptsCliente.Font = New Font(chkGeneracionScriptsCliente.Font, FontStyle.Regular)
                chkGeneracionScriptsCliente.Image = pImagen
            Case ePasosActualizador.Recompilacion
                chkRecompilacion.Font = New Font(chkRecompilacion.Font, FontStyle.Regular)
                chkRecompilacion.Image = pImagen
            Case ePasosActualizador.RestauracionScriptsCliente
                chkRestauracionScriptsCliente.Font = New Font(chkRestauracionScriptsCliente.Font, FontStyle.Regular)
                chkRestauracionScriptsCliente.Image = pImagen
            Case ePasosActualizador.ComparacionDatos
                chkCompararDatos.Font = New Font(chkCompararDatos.Font, FontStyle.Regular)
                chkCompararDatos.Image = pImagen
                ' Conflicts fill the comparison form, reveal Restablecer and switch to the Datos
                ' tab; with no conflicting rows, Restablecer is hidden.
                If gActualizador.DiferenciasConflicto.Rows.Count > 0 Then
                    pFrmComparacionDatos.RellenaDiferencias()
                    mnuActualizador_Restablecer.Visible = True
                    Me.TabMain.SelectedTab = tabItmDatos
                Else
                    mnuActualizador_Restablecer.Visible = False
                End If
            Case ePasosActualizador.ActualizacionDatos
                chkActualizarDatos.Font = New Font(chkActualizarDatos.Font, FontStyle.Regular)
                chkActualizarDatos.Image = pImagen
                ' A failed data update leaves the user on the Datos tab; a successful one returns
                ' to Estructura.
                If aEstado = eTiposMensajesActualizador.eError Then
                    Me.TabMain.SelectedTab = tabItmDatos
                Else
                    Me.TabMain.SelectedTab = tabItmEstructura
                End If
        End Select

        ' At the end of the run, Actualizar can be used again, and Continue, Cancel and
        ' Restablecer are hidden.
        If pFinEjecucion Then
            mnuActualizador_Actualizar.Enabled = True
            mnuActualizador_Restablecer.Visible = False
            mnuActualizador_Continuar.Visible = False
            mnuActualizador_Cancelar.Visible = False
            mnuActualizador_Continuar.Enabled = False
            mnuActualizador_Cancelar.Enabled = False
        Else
            ' Mid-run, Continue and Cancel are enabled after a failure, in manual mode, or after
            ' the comparison step, so the user can review the differences. In automatic mode,
            ' after a successful step, they stay disabled.
            If aEstado = eTiposMensajesActualizador.eError Or rboModoManual.Checked Or aPaso = ePasosActualizador.ComparacionDatos Then
                mnuActualizador_Continuar.Enabled = True
                mnuActualizador_Cancelar.Enabled = True
            Else
                mnuActualizador_Continuar.Enabled = False
                mnuActualizador_Cancelar.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' All ten step checkbox handlers follow one rule. In automatic mode a user click is undone by
    ''' writing the option back to the box. In manual mode the box's new state is stored in the
    ''' option. sender is late-bound through .checked.
    ''' </summary>
    Private Sub chkComprobacionesPrevias_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkComprobacionesPrevias.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.ComprobacionesPrevias
        Else
            gActualizador.Opciones.ComprobacionesPrevias = sender.checked
        End If
    End Sub

    Private Sub chkActualizacionEstructura_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActualizacionEstructura.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.ActualizacionEstructura
        Else
            gActualizador.Opciones.ActualizacionEstructura = sender.checked
        End If
    End Sub

    Private Sub chkGeneracionScriptsCliente_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkGeneracionScriptsCliente.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.GeneracionScriptsCliente
        Else
            gActualizador.Opciones.GeneracionScriptsCliente = sender.checked
        End If
    End Sub

    Private Sub chkEjecucionScriptsPrevios_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEjecucionScriptsPrevios.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.EjecucionScriptsPrevios
        Else
            gActualizador.Opciones.EjecucionScriptsPrevios = sender.checked
        End If
    End Sub

    Private Sub chkEjecucionScriptsPosteriores_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEjecucionScriptsPosteriores.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.EjecucionScriptsPosteriores
        Else
            gActualizador.Opciones.EjecucionScriptsPosteriores = sender.checked
        End If
    End Sub

    Private Sub chkRestauracionScriptsCliente_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRestauracionScriptsCliente.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.RestauracionScriptsCliente
        Else
            gActualizador.Opciones.RestauracionScriptsCliente = sender.checked
        End If
    End Sub

    Private Sub chkEjecucionScriptsFinales_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEjecucionScriptsFinales.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.EjecucionScriptsFinales
        Else
            gActualizador.Opciones.EjecucionScriptsFinales = sender.checked
        End If
    End Sub

    Private Sub chkRecompilacion_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRecompilacion.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.Recompilacion
        Else
            gActualizador.Opciones.Recompilacion = sender.checked
        End If
    End Sub

    ''' <summary>
    ''' This box and chkActualizarDatos are visible only when EsIC is true, as Load sets.
    ''' </summary>
    Private Sub chkCompararDatos_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCompararDatos.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.ComparacionDatos
        Else
            gActualizador.Opciones.ComparacionDatos = sender.checked
        End If
    End Sub

    Private Sub chkActualizarDatos_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActualizarDatos.CheckedChanged
        If gActualizador.ModoAutomatico Then
            sender.checked = gActualizador.Opciones.ActualizacionDatos
        Else
            gActualizador.Opciones.ActualizacionDatos = sender.checked
        End If
    End Sub
#End Region

#Region "Barra de menu"
    Private Sub mnuPrincipal_Salir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_Salir.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads Checked as it stands after the click and passes it to the updater's log switch.
    ''' </summary>
    Private Sub mnuPrincipal_Registro_Activar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_Registro_Activar.Click
        gActualizador.GuardarLog = mnuPrincipal_Registro_Activar.Checked
        mnuPrincipal_Registro_Mostrar.Enabled = mnuPrincipal_Registro_Activar.Checked
    End Sub

    ''' <summary>
    ''' Shows gActualizador.Log in a read-only, scrollable text box inside a modal window owned by
    ''' this form. A FileNotFoundException is reported as a missing or empty log; any other error
    ''' shows its own message.
    ''' </summary>
    Private Sub mnuPrincipal_Registro_Mostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_Registro_Mostrar.Click
        Try
            Dim pVentana As New Form
            Dim pTextBox As New TextBox
            pTextBox.Multiline = True
            pVentana.Controls.Add(pTextBox)
            pTextBox.Dock = DockStyle.Fill
            pTextBox.Text = gActualizador.Log
            pTextBox.ScrollBars = ScrollBars.Both
            pVentana.Text = "Registro del actualizador"
            pVentana.Icon() = Me.Icon
            pTextBox.ReadOnly = True
            pVentana.ShowDialog(Me)
        Catch ex As Exception
            If TypeOf ex Is FileNotFoundException Then
                MsgBox("El registro no existe o está vacio.", MsgBoxStyle.Information, "Mostrar Registro")
            Else
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Mostrar Registro")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Switching each hosted form to Normal and back to Maximized makes it lay out again at the
    ''' panel's new size. Forms inside a TabControl are reached one level down, through its pages.
    ''' </summary>
    Private Sub Split_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Split.Resize
        Dim pPanel As SplitterPanel = CType(sender, SplitContainer).Panel2
        For Each pForm In pPanel.Controls
            If TypeOf (pForm) Is frmActualizacion OrElse TypeOf (pForm) Is frmComparacion OrElse TypeOf (pForm) Is frmGeneracionVacia Then
                pForm.WindowState = FormWindowState.Normal
                pForm.WindowState = FormWindowState.Maximized
            ElseIf TypeOf (pForm) Is TabControl Then
                For Each pPage In pForm.tabpages
                    For Each pControl In pPage.Controls
                        If TypeOf (pControl) Is frmActualizacion OrElse TypeOf (pControl) Is frmComparacion OrElse TypeOf (pControl) Is frmGeneracionVacia Then
                            pControl.WindowState = FormWindowState.Normal
                            pControl.WindowState = FormWindowState.Maximized
                        End If
                    Next
                Next
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Clears the previous run's messages and shows Continue and Cancel disabled until TerminaPaso
    ''' enables them. If Actualiza returns False, the menus go back to their idle state at once.
    ''' </summary>
    Private Sub mnuActualizador_Actualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActualizador_Actualizar.Click
        pFrmActualizacion.grdMensajes.Rows.Clear()
        Me.mnuActualizador_Actualizar.Enabled = False
        mnuActualizador_Continuar.Visible = True
        mnuActualizador_Cancelar.Visible = True
        mnuActualizador_Continuar.Enabled = False
        mnuActualizador_Cancelar.Enabled = False

        If Not gActualizador.Actualiza Then
            Me.mnuActualizador_Actualizar.Enabled = True
            mnuActualizador_Continuar.Visible = False
            mnuActualizador_Cancelar.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Cancel closes the window, so it goes through FormClosing's confirmation and the Termina
    ''' call.
    ''' </summary>
    Private Sub mnuActualizador_Cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActualizador_Cancelar.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Calls Actualiza again; unlike Actualizar, its return value is not checked here.
    ''' </summary>
    Private Sub mnuActualizador_Continuar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActualizador_Continuar.Click
        gActualizador.Actualiza()
    End Sub

    ''' <summary>
    ''' Visible only in generation mode, where pFrmGeneracionVacia has been created.
    ''' </summary>
    Private Sub mnuActualizador_Generar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActualizador_Generar.Click
        pFrmGeneracionVacia.Generar()
    End Sub

    Private Sub mnuActualizador_Comprobar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActualizador_Comprobar.Click
        pFrmGeneracionVacia.Comprobar()
    End Sub

#Region "TOC datos"
    ''' <summary>
    ''' Repeats the RellenaDiferencias call that TerminaPaso makes when conflicts exist; the check
    ''' guards against runs without EsIC, where the comparison form is never created.
    ''' </summary>
    Private Sub mnuActualizador_Restablecer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActualizador_Restablecer.Click
        If Not pFrmComparacionDatos Is Nothing Then
            pFrmComparacionDatos.RellenaDiferencias()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' ShowDialog does not dispose the form on close, so it is disposed here once the modal window
    ''' returns.
    ''' </summary>
    Private Sub MostrarScriptsClienteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MostrarScriptsClienteToolStripMenuItem.Click
        Dim pfrmScriptsCliente As New frmScriptsCliente()
        pfrmScriptsCliente.Icon = Me.Icon
        pfrmScriptsCliente.ShowDialog()
        pfrmScriptsCliente.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same Normal-then-Maximized relayout as Split_Resize for every hosted form on every
    ''' page whenever the selected tab changes.
    ''' </summary>
    Private Sub TabMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabMain.SelectedIndexChanged
        Dim pTabMain As TabControl = CType(sender, TabControl)
        For Each pPage In pTabMain.TabPages
            For Each pControl In pPage.Controls
                If TypeOf (pControl) Is frmActualizacion OrElse TypeOf (pControl) Is frmComparacion OrElse TypeOf (pControl) Is frmGeneracionVacia Then
                    pControl.WindowState = FormWindowState.Normal
                    pControl.WindowState = FormWindowState.Maximized
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the messages as ASCII text to the chosen file, then opens it in Notepad.
    ''' FileMode.Create overwrites an existing file, and ASCII turns any non-ASCII character into
    ''' '?'. Any exception ends the method silently, with no message.
    ''' </summary>
    Private Sub mnuPrincipal_GuardarLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_GuardarLog.Click
        Try
            Me.dlgSaveFile.Filter = "*.txt|*.txt"
            Me.dlgSaveFile.FilterIndex = 0
            ' A cancelled dialog writes nothing, even when FileName still holds an earlier choice.
            If Me.dlgSaveFile.ShowDialog() <> DialogResult.OK Then Exit Sub
            ' A blank file name writes nothing and opens nothing.
            If Not Renravia.Utilidades.Util.IsBlank(Me.dlgSaveFile.FileName) Then
                Dim pFile As IO.FileStream = New IO.FileStream(Me.dlgSaveFile.FileName, FileMode.Create)
                Dim pInfo() As Byte
                ' The file starts with a "LOG:" header line and then holds five fields for each
                ' message.
                pInfo = System.Text.Encoding.ASCII.GetBytes("LOG:" & vbNewLine)
                pFile.Write(pInfo, 0, pInfo.Length)

                For Each pMsg In gActualizador.Mensajes
                    ' Tipo and Paso are written as their integer values, for example "Paso: 3",
                    ' not as names.
                    pInfo = System.Text.Encoding.ASCII.GetBytes("Tipo: " & CInt(pMsg.Tipo) & vbNewLine)
                    pFile.Write(pInfo, 0, pInfo.Length)

                    pInfo = System.Text.Encoding.ASCII.GetBytes("Paso: " & CInt(pMsg.Paso) & vbNewLine)
                    pFile.Write(pInfo, 0, pInfo.Length)

                    pInfo = System.Text.Encoding.ASCII.GetBytes("Objeto: " & pMsg.Objeto & vbNewLine)
                    pFile.Write(pInfo, 0, pInfo.Length)

                    ' Mensaje and Script put their text on the line after the label, because the
                    ' text may span several lines.
                    pInfo = System.Text.Encoding.ASCII.GetBytes("Mensaje: " & vbNewLine & pMsg.Mensaje & vbNewLine)
                    pFile.Write(pInfo, 0, pInfo.Length)

                    pInfo = System.Text.Encoding.ASCII.GetBytes("Script: " & vbNewLine & pMsg.Script & vbNewLine)
                    pFile.Write(pInfo, 0, pInfo.Length)
                Next

                pFile.Flush()
                pFile.Close()

                Process.Start("Notepad.exe", Me.dlgSaveFile.FileName)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the libraries dialog on the client connection; mnuPrincipal_Librerias_Vacia_Click
    ''' opens the same form on the empty database's connection.
    ''' </summary>
    Private Sub mnuPrincipal_Librerias_Cliente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_Librerias_Cliente.Click
        Try
            Dim pFrm As New frmLibrerias
            pFrm.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            pFrm.Carga(gCnCliente, Me)
            pFrm.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Cargar librerías")
        End Try
    End Sub

    Private Sub mnuPrincipal_Librerias_Vacia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_Librerias_Vacia.Click
        Try
            Dim pFrm As New frmLibrerias
            pFrm.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            pFrm.Carga(gCnVacia, Me)
            pFrm.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Cargar librerías")
        End Try
    End Sub

    ''' <summary>
    ''' Detaches this window's handlers while the dialog is open, so events gActualizador raises
    ''' meanwhile don't change the step boxes or progress bar. Finally attaches them again even when
    ''' loading or showing the dialog fails.
    ''' </summary>
    Private Sub mnuPrincipal_DACPAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrincipal_DACPAC.Click
        Try
            RemoveHandler gActualizador.EstadoProceso, AddressOf ActualizadorRefrescaestado
            RemoveHandler gActualizador.IniciaPaso, AddressOf ActualizadorIniciaPaso
            RemoveHandler gActualizador.TerminaPaso, AddressOf ActualizadorTerminaPaso

            Dim pfrmDacpac As New frmAplicarDacpac
            pfrmDacpac.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            pfrmDacpac.Carga(gCnCliente, Me)
            pfrmDacpac.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Aplicar dacpac")
        Finally
            AddHandler gActualizador.EstadoProceso, AddressOf ActualizadorRefrescaestado
            AddHandler gActualizador.IniciaPaso, AddressOf ActualizadorIniciaPaso
            AddHandler gActualizador.TerminaPaso, AddressOf ActualizadorTerminaPaso
        End Try
    End Sub
End Class
