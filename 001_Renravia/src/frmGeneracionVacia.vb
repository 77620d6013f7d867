' Lets the user browse the version, script and object data read through gCnVacia, then drives
' pGenerador through its checks and the version generation. Load fills four DataTables and binds
' them to grids; moving through the versions grid re-filters both script grids, while the type
' combo and name box rebuild a row filter over the objects grid. Comprobar shows a small progress
' window, runs the generator's two checks in order and lists their messages, and Generar refuses
' to run until the generator reports both passed. Generator Estado events update that window
' through the marshalling helpers, and Option Compare Text makes this file's string comparisons
' case-insensitive.
Option Compare Text

Imports Renravia.Utilidades

Public Class frmGeneracionVacia
    ''' <summary>
    ''' Both delegate signatures match SetText and SetProgress, so each helper can queue itself onto
    ''' the form's thread through BeginInvoke.
    ''' </summary>
    Delegate Sub SetTextCallback(ByVal aLbl As Label, ByVal aText As String)
    Delegate Sub SetProgressCallback(ByVal aPB As ProgressBar, ByVal aValue As Integer)

    Private WithEvents bsVersiones As New BindingSource
    Private WithEvents dtVersiones As New DataTable
    Private WithEvents dtScriptsAntes As New DataTable
    Private WithEvents dtScriptsDespues As New DataTable
    Private WithEvents dtObjetos As New DataTable
    ''' <summary>
    ''' The latest type and name filter values are kept here so that a change to either control
    ''' rebuilds the filter from both; an empty string means no filter on that field.
    ''' </summary>
    Private pFiltroTipo As String = ""
    Private pFiltroNombre As String = ""

    ''' <summary>
    ''' Declared WithEvents so the generator's Estado event reaches pGenerador_Estado.
    ''' </summary>
    Private WithEvents pGenerador As New Generador
    ''' <summary>
    ''' The progress window that Comprobar builds, found by pGenerador_Estado through its controls
    ''' named "LBL" and "PB". Comprobar leaves it Nothing after it closes, which silences status
    ''' updates; before the first Comprobar it is a bare Form with neither control, so updates
    ''' change nothing.
    ''' </summary>
    Private pFrmAux As New Form

    Private Sub frmGeneracionVacia_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ' In empty-generation mode the GIT tab is removed; in any other mode the objects and
            ' version-control tabs are removed instead.
            If gModo = eModoEjecucion.eModoGeneracionVacia Then
                tabGenerar.TabPages.Remove(tabGIT)
                tabGIT.Visible = False
            Else
                tabGenerar.TabPages.Remove(tabItmObjetos)
                tabGenerar.TabPages.Remove(tabItmControlVersiones)
                tabItmObjetos.Visible = False
                tabItmControlVersiones.Visible = False
            End If

            ' Versions are read newest first, so the binding source's initial current row is the
            ' most recent version.
            Using lAdapVersiones As New SqlClient.SqlDataAdapter("select * from Actualizador_Versiones order by fechaversion desc", gCnVacia.ConnectString)
                lAdapVersiones.Fill(dtVersiones)
            End Using
            Using lAdapScriptsAntes As New SqlClient.SqlDataAdapter("select * from actualizador_ejecutarantes", gCnVacia.ConnectString)
                lAdapScriptsAntes.Fill(dtScriptsAntes)
            End Using
            Using lAdapScriptsDespues As New SqlClient.SqlDataAdapter("select * from actualizador_ejecutardespues", gCnVacia.ConnectString)
                lAdapScriptsDespues.Fill(dtScriptsDespues)
            End Using
            Using lAdapObjetos As New SqlClient.SqlDataAdapter("select * from actualizador_objetos", gCnVacia.ConnectString)
                lAdapObjetos.Fill(dtObjetos)
            End Using

            ' Lists the distinct object types in the database, minus the excluded ones, plus the
            ' 'UD' type and a blank entry. The blank entry lets the user clear the type filter,
            ' since Filtra treats "" as no filter.
            cboFiltroTipo.DataSource = gCnVacia.DataTable("select DISTINCT TYPE from sys.objects where type not in ('C','IT','PK','S','SQ','UQ','TT') UNION SELECT '' [Type] UNION SELECT 'UD' [Type]")
            cboFiltroTipo.DisplayMember = "Type"
            cboFiltroTipo.ValueMember = "Type"

            ' The column names configured below must exist in actualizador_objetos, because
            ' Columns.Item throws on an unknown name and the catch then stops the rest of Load.
            grdObjetos.DataSource = dtObjetos
            grdObjetos.Columns.Item("id").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("id").HeaderText = "Id"
            grdObjetos.Columns.Item("id").Width = 80
            grdObjetos.Columns.Item("xtype").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("xtype").HeaderText = "Tipo"
            grdObjetos.Columns.Item("xtype").Width = 30
            grdObjetos.Columns.Item("name").AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
            grdObjetos.Columns.Item("name").MinimumWidth = 100
            grdObjetos.Columns.Item("name").HeaderText = "Nombre"
            grdObjetos.Columns.Item("Rellenar_Si_Vacia").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("Rellenar_Si_Vacia").HeaderText = "Rellenar Si Vacia"
            grdObjetos.Columns.Item("Rellenar_Si_Vacia").Width = 60
            grdObjetos.Columns.Item("Anexar_Datos").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("Anexar_Datos").HeaderText = "Anexar Datos"
            grdObjetos.Columns.Item("Anexar_Datos").Width = 60
            grdObjetos.Columns.Item("Eliminar_No_Coincidentes").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("Eliminar_No_Coincidentes").HeaderText = "Eliminar No Coinc."
            grdObjetos.Columns.Item("Eliminar_No_Coincidentes").Width = 60
            grdObjetos.Columns.Item("Reemplazar_Datos").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("Reemplazar_Datos").HeaderText = "Reemplazar Datos"
            grdObjetos.Columns.Item("Reemplazar_Datos").Width = 60
            grdObjetos.Columns.Item("Actualizar_Coincidentes").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("Actualizar_Coincidentes").HeaderText = "Actualizar Coincid."
            grdObjetos.Columns.Item("Actualizar_Coincidentes").Width = 60
            grdObjetos.Columns.Item("NoActualizar").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("NoActualizar").HeaderText = "No Actualizar"
            grdObjetos.Columns.Item("NoActualizar").Width = 60
            ' Moves the two "No" flag columns to display positions 3 and 4, next to the
            ' identifying columns.
            grdObjetos.Columns.Item("NoActualizar").DisplayIndex = 3
            grdObjetos.Columns.Item("NoCrear").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("NoCrear").HeaderText = "No Crear"
            grdObjetos.Columns.Item("NoCrear").Width = 60
            grdObjetos.Columns.Item("NoCrear").DisplayIndex = 4
            grdObjetos.Columns.Item("Script").Visible = False
            grdObjetos.Columns.Item("Orden").Visible = False
            grdObjetos.Columns.Item("NoIncluirEnAct").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("NoIncluirEnAct").HeaderText = "No Incluir Actualización"
            grdObjetos.Columns.Item("NoIncluirEnAct").Width = 60
            grdObjetos.Columns.Item("Borrar_Si_Existe").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grdObjetos.Columns.Item("Borrar_Si_Existe").HeaderText = "Borrar si existe"
            grdObjetos.Columns.Item("Borrar_Si_Existe").Width = 60
            grdObjetos.Columns.Item("Campos_A_Actualizar").HeaderText = "Campos a Actualizar"
            grdObjetos.Columns.Item("Utilizar_Criterio").HeaderText = "Utilizar Criterio"

            ' The unfiltered tables are shown only briefly, because assigning
            ' bsVersiones.DataSource below raises CurrentChanged, which replaces both grids'
            ' sources with filtered views.
            grdScriptsAntes.DataSource = dtScriptsAntes
            grdScriptsDespues.DataSource = dtScriptsDespues

            bsVersiones.DataSource = dtVersiones
            grdVersiones.DataSource = bsVersiones

            ' The comment boxes are bound to the same binding source as grdVersiones, so they
            ' follow the selected version row.
            txtComentariosAntes.DataBindings.Add(New Binding("Text", bsVersiones, "ComentariosAntes"))
            txtComentariosDespues.DataBindings.Add(New Binding("Text", bsVersiones, "ComentariosDespues"))

            grdVersiones.Columns.Item("DesdeVersion").Width = 50
            grdVersiones.Columns.Item("DesdeVersion").HeaderText = "Desde"
            grdVersiones.Columns.Item("HastaVersion").Width = 50
            grdVersiones.Columns.Item("HastaVersion").HeaderText = "Hasta"
            grdVersiones.Columns.Item("FechaVersion").Width = 70
            grdVersiones.Columns.Item("FechaVersion").HeaderText = "Fecha"
            grdVersiones.Columns.Item("ComentariosAntes").Visible = False
            grdVersiones.Columns.Item("ComentariosDespues").Visible = False

        Catch ex As Exception
            MsgBox("frmGeneracionVacia_Load:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the scripts belonging to the selected version. It starts from the current row's last
    ''' before and after script ids. If another row's HastaVersion equals this row's DesdeVersion,
    ''' that earlier version's ids are used instead. For example, with rows 1.0→1.1 and 1.1→1.2
    ''' selected on the second, the scripts come from the 1.0→1.1 row. Each grid then gets a view of
    ''' its script table limited to that IdScript and sorted by IdDoc.
    ''' </summary>
    Private Sub bsVersiones_CurrentChanged(sender As Object, e As System.EventArgs) Handles bsVersiones.CurrentChanged
        Try
            Dim lScriptAntes As String = ""
            Dim lScriptDespues As String = ""
            Dim lFilas() As DataRow

            lScriptAntes = CStr(bsVersiones.Current.Item("UltimoScriptAntes"))
            lScriptDespues = CStr(bsVersiones.Current.Item("UltimoScriptDespues"))

            ' Current is a DataRowView reached through late binding; its DataView.Table is
            ' dtVersiones, so the search covers all versions. The DesdeVersion value is formatted
            ' by Util.SQLString before it goes into the Select expression.
            lFilas = bsVersiones.Current.DataView.Table.Select("HastaVersion=" & Util.SQLString(bsVersiones.Current.Item("DesdeVersion")))
            If Not (lFilas Is Nothing) AndAlso lFilas.Length > 0 Then
                lScriptAntes = CStr(lFilas(0).Item("UltimoScriptAntes"))
                lScriptDespues = CStr(lFilas(0).Item("UltimoScriptDespues"))
            End If
            grdScriptsAntes.DataSource = New DataView(dtScriptsAntes, String.Format("IdScript = '{0}'", lScriptAntes), "IdDoc", DataViewRowState.CurrentRows)
            grdScriptsDespues.DataSource = New DataView(dtScriptsDespues, String.Format("IdScript = '{0}'", lScriptDespues), "IdDoc", DataViewRowState.CurrentRows)
        Catch ex As Exception
            MsgBox("bsVersiones_CurrentChanged" & ex.Message)
        End Try
    End Sub

    Private Sub cboFiltroTipo_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cboFiltroTipo.SelectedValueChanged

        ' Setting DataSource before ValueMember during Load can make SelectedValue a DataRowView
        ' rather than a string for a moment; those changes are ignored.
        If TypeOf cboFiltroTipo.SelectedValue Is String Then
            pFiltroTipo = cboFiltroTipo.SelectedValue.ToString
            Filtra()
        End If

    End Sub

    Private Sub txtFiltroNombre_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFiltroNombre.TextChanged
        pFiltroNombre = txtFiltroNombre.Text
        Filtra()
    End Sub

    ''' <summary>
    ''' Rebuilds the objects grid as a new DataView over dtObjetos sorted by Name. For example, type
    ''' "P" with name "a'b" gives the filter "xtype = 'P' and name like '%a''b%'": the doubled quote
    ''' keeps the expression valid, and % matches any text on either side. With both filters empty,
    ''' every row is shown.
    ''' </summary>
    Private Sub Filtra()
        Dim lFiltro As String = ""
        Try
            ' Binding cboFiltroTipo in Load raises its change event before grdObjetos has a
            ' source; this return skips filtering until the grid is bound.
            If grdObjetos.DataSource Is Nothing Then Return

            If pFiltroTipo <> "" Then lFiltro = "xtype = '" & pFiltroTipo & "'"
            If pFiltroNombre <> "" Then
                If lFiltro <> "" Then
                    lFiltro &= " and name like '%" & pFiltroNombre.Replace("'", "''") & "%'"
                Else
                    lFiltro = "name like '%" & pFiltroNombre.Replace("'", "''") & "%'"
                End If
            End If

            grdObjetos.DataSource = New DataView(dtObjetos, lFiltro, "Name", DataViewRowState.CurrentRows)
        Catch ex As Exception
            MsgBox("Filtra:" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the message table that the generator fills during Comprobar and that grdErrores
    ''' displays: a single string column named "Mensaje".
    ''' </summary>
    Private Function DameTablaErrores() As DataTable
        Dim lRet As New DataTable
        Dim lColError As DataColumn

        Try
            lColError = New DataColumn("Mensaje", GetType(String))
            lRet.Columns.Add(lColError)
            Return lRet
        Catch ex As Exception
            Throw New Exception("frmGeneracionVacia.DameTablaErrores:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs ComprobacionesGenerar first and CompararScripts only if that returns True. When either
    ''' returns False, its messages are shown in grdErrores; when both pass, the grid stays empty.
    ''' Every exit path closes and disposes the progress window and sets pFrmAux to Nothing.
    ''' </summary>
    Public Sub Comprobar()
        Dim lErrores As DataTable
        Dim lLabel As Label
        Dim lPb As ProgressBar

        Try
            '' Ventana Awaiting
            pFrmAux = New Form
            pFrmAux.Size = New Size(600, 150)
            lLabel = New Label
            ' The names "LBL" and "PB" are the keys pGenerador_Estado uses to find these controls.
            lLabel.Name = "LBL"
            lLabel.Left = 0
            lLabel.Top = 0
            lLabel.Width = 600
            pFrmAux.Controls.Add(lLabel)
            lPb = New ProgressBar
            lPb.Name = "PB"
            lPb.Left = 50
            lPb.Top = 40
            lPb.Width = 500
            pFrmAux.Controls.Add(lPb)
            pFrmAux.StartPosition = FormStartPosition.CenterScreen
            pFrmAux.Show(Me)
            lLabel.Text = "Realizando comprobaciones previas..."
            ' Marquee style animates without a value, so progress numbers from Estado are not
            ' drawn while this style is set.
            lPb.Style = ProgressBarStyle.Marquee
            ' Lets the new window paint before the generator calls below occupy the UI thread.
            Application.DoEvents()

            lErrores = DameTablaErrores()

            ' Clears results from an earlier run, so stale messages are not left showing when the
            ' checks pass.
            grdErrores.DataSource = Nothing

            If Not pGenerador.ComprobacionesGenerar(False, lErrores) Then
                '' Cerrar Awaiting
                pFrmAux.Close()
                pFrmAux.Dispose()
                pFrmAux = Nothing

                grdErrores.DataSource = lErrores
                Return
            End If

            If Not pGenerador.CompararScripts(False, lErrores) Then
                '' Cerrar Awaiting
                pFrmAux.Close()
                pFrmAux.Dispose()
                pFrmAux = Nothing

                grdErrores.DataSource = lErrores
                Return
            End If

            '' Cerrar Awaiting
            pFrmAux.Close()
            pFrmAux.Dispose()
            pFrmAux = Nothing
        Catch ex As Exception
            '' Cerrar Awaiting
            If pFrmAux IsNot Nothing Then
                pFrmAux.Close()
                pFrmAux.Dispose()
                pFrmAux = Nothing
            End If
            MsgBox("mnuGenerar_Comprobar_Click" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Relies on flags held by the generator rather than by this form. Generation runs only when
    ''' the generator reports that its checks were done and its script comparison found no errors.
    ''' No progress window is open during generation, so its Estado events update nothing.
    ''' </summary>
    Public Sub Generar()
        Try
            If Not pGenerador.ComprobacionesOk Then
                MsgBox("No se han realizado las comprobaciones necesarias para generar versión.", MsgBoxStyle.Information, "Generar")
                Exit Sub
            End If

            If Not pGenerador.ComparacionesOk Then
                MsgBox("Existen errores de comparación de scripts.", MsgBoxStyle.Information, "Generar")
                Exit Sub
            End If

            If pGenerador.GenerarVersion(True, Nothing, Nothing) Then
                MsgBox("Generada correctamente la versión")
            End If
        Catch ex As Exception
            MsgBox("mnuGenerar_Generar_Click" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' When called from a thread that did not create the label, it calls itself again on the form's
    ''' thread through Me.BeginInvoke, which does not wait: that thread may be waiting for the caller.
    ''' </summary>
    Private Sub SetText(ByVal aLbl As Label, ByVal aText As String)
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If aLbl.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetText)
            Me.BeginInvoke(d, New Object() {aLbl, aText})
        Else
            aLbl.Text = aText
        End If
    End Sub

    ''' <summary>
    ''' Does the same thread marshalling as SetText, for a progress bar value. A value outside the
    ''' bar's Minimum to Maximum range, 0 to 100 by default, makes the assignment throw.
    ''' </summary>
    Private Sub SetProgress(ByVal aPB As ProgressBar, ByVal aValue As Integer)
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If aPB.InvokeRequired Then
            Dim d As New SetProgressCallback(AddressOf SetProgress)
            Me.BeginInvoke(d, New Object() {aPB, aValue})
        Else
            aPB.Value = aValue
        End If
    End Sub

    ''' <summary>
    ''' Forwards generator status to the progress window, if one exists. Controls.Item with a key
    ''' returns Nothing when no control has that name, and TryCast guards against a control of
    ''' another type.
    ''' </summary>
    Private Sub pGenerador_Estado(aMensaje As String, aProgreso As Integer) Handles pGenerador.Estado
        Dim lLbl As Label = Nothing
        Dim lPb As ProgressBar = Nothing

        If pFrmAux Is Nothing Then Return

        If pFrmAux.Controls.Item("LBL") IsNot Nothing Then
            lLbl = TryCast(pFrmAux.Controls.Item("LBL"), Label)
            If lLbl IsNot Nothing Then SetText(lLbl, aMensaje)
        End If
        If pFrmAux.Controls.Item("PB") IsNot Nothing Then
            lPb = TryCast(pFrmAux.Controls.Item("PB"), ProgressBar)
            If lPb IsNot Nothing Then SetProgress(lPb, aProgreso)
        End If
        ' Pumps pending messages so the label and bar repaint while the generator keeps the UI
        ' thread busy.
        Application.DoEvents()
    End Sub

End Class
