''' <summary>
''' Loads every row of zActualizador_Scripts_Clientes into pDtScript and shows them in grdScripts
''' through a view that filters on Notas and sorts by Orden, while txtScript shows the current row's
''' CodigoScript. Edits and deletions are written back as soon as they happen through pDaScript,
''' whose commands the command builder generates. Rows added by the user are sent when Guardar is
''' clicked or with the next Update, because each Update sends every pending change. Load must run
''' first, since every handler uses the adapter and view it creates.
''' </summary>
Public Class frmScriptsCliente
    Dim pDaScript As SqlClient.SqlDataAdapter
    Dim pCnScript As SqlClient.SqlConnection
    Private WithEvents pDtScript As New DataTable
    Dim pDvScript As DataView

    Private Sub frmScriptsCliente_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try

            pCnScript = New SqlClient.SqlConnection(gCnCliente.ConnectString)
            pDaScript = New SqlClient.SqlDataAdapter("select * from zActualizador_Scripts_Clientes", pCnScript)
            ' The builder derives the insert, update and delete commands from the select, which
            ' needs a primary key in the result.
            Dim aCommandsBuilder As New SqlClient.SqlCommandBuilder(pDaScript)
            pDaScript.Fill(pDtScript)


            ' Filter text "alta" keeps only rows whose Notas contains "alta". CurrentRows hides
            ' deleted rows.
            pDvScript = New DataView(pDtScript, "Notas Like '%" & txtFiltro.Text & "%'", "Orden", DataViewRowState.CurrentRows)
            grdScripts.DataSource = pDvScript
            grdScripts.Columns("Orden").DisplayIndex = 1
            grdScripts.Columns("Ejecutar").DisplayIndex = 2
            grdScripts.Columns("IdScript").Width = 50
            grdScripts.Columns("Orden").Width = 50
            grdScripts.Columns("Ejecutar").Width = 50
            grdScripts.Columns("Notas").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            grdScripts.Columns("CodigoScript").Visible = False
            grdScripts.Columns("actualizador").Visible = False
            grdScripts.Columns("iddoc").Visible = False
            grdScripts.Columns("insertupdate").Visible = False
            grdScripts.Columns("fechainsertupdate").Visible = False
            grdScripts.Columns("usuario").Visible = False

            txtScript.DataBindings.Add(New Binding("Text", pDvScript, "CodigoScript"))
        Catch ex As Exception
            MsgBox("frmScriptsCliente_Load" & ex.Message)
        End Try
    End Sub

    Private Sub txtFiltro_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFiltro.TextChanged
        ' Commits a pending cell edit before the filter changes which rows are shown.
        If Me.grdScripts.IsCurrentRowDirty Then Me.grdScripts.EndEdit()
        ' Quotes are doubled so that "O'Brien" becomes 'O''Brien' inside the filter expression.
        pDvScript.RowFilter = "Notas Like '%" & txtFiltro.Text.Replace("'", "''") & "%'"
    End Sub

    Private Sub pDtScript_RowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs) Handles pDtScript.RowChanged
        Try
            Select Case e.Action
                Case DataRowAction.Change
                    ' Writes the edited row, and any other pending changes, at once.
                    pDaScript.Update(pDtScript)
            End Select
        Catch ex As Exception
            MsgBox("pDtScript_RowChanged" & ex.Message)
        End Try
    End Sub

    Private Sub pDtScript_RowDeleted(sender As Object, e As System.Data.DataRowChangeEventArgs) Handles pDtScript.RowDeleted
        Try
            Select Case e.Action
                Case DataRowAction.Delete
                    pDaScript.Update(pDtScript)
            End Select
        Catch ex As Exception
            MsgBox("pDtScript_RowChanged" & ex.Message)
        End Try
    End Sub

    Private Sub mnuScripts_Guardar_Click(sender As System.Object, e As System.EventArgs) Handles mnuScripts_Guardar.Click
        pDaScript.Update(pDtScript)

    End Sub

    ''' <summary>
    ''' Each new row starts with Ejecutar checked, Orden and IdScript at 0 and empty code before the
    ''' user types.
    ''' </summary>
    Private Sub pDtScript_TableNewRow(sender As Object, e As System.Data.DataTableNewRowEventArgs) Handles pDtScript.TableNewRow
        Try
            e.Row("Actualizador") = False
            e.Row("Ejecutar") = True
            e.Row("Orden") = 0
            e.Row("IdScript") = 0
            e.Row("CodigoScript") = ""
        Catch ex As Exception
            MsgBox("pDtScript_TableNewRow" & ex.Message)
        End Try

    End Sub


End Class
