''' <summary>
''' Shows the languages from Renravia_Idiomas in a read-only, full-row-select grid as a modal
''' dialog, then returns the chosen IdIdioma. It returns -1 when the dialog closes without a valid
''' Aceptar or when loading fails. Aceptar takes the first cell of the only selected row, which
''' holds IdIdioma because the query selects it first.
''' </summary>
Public Class frmSeleccionarIdioma
    Dim pIdIdioma As Integer
    Public Function Carga(ByVal aConnectString As String) As Integer
        Try

            Dim aCn As New Renravia.Datos.DataManager(aConnectString, Renravia.Datos.eDBType.SQL, Nothing)
            Dim aDT = aCn.DataTable("select IdIdioma, Descrip from Renravia_Idiomas order by 1")
            pIdIdioma = -1

            aDT.TableName = "Renravia_Idiomas"
            grdIdiomas.DataSource = aDT
            grdIdiomas.ReadOnly = True
            grdIdiomas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Me.ShowDialog()
            Return pIdIdioma
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "botAceptar_Click")
            Return -1
        End Try
    End Function
    Private Sub botAceptar_Click(sender As System.Object, e As System.EventArgs) Handles botAceptar.Click
        Try
            If grdIdiomas.SelectedRows Is Nothing OrElse grdIdiomas.SelectedRows.Count = 0 OrElse grdIdiomas.SelectedRows.Count > 1 Then
                MsgBox("Solamente se puede seleccionar un idioma.", MsgBoxStyle.Information, "Aceptar")
                ' Resetting the result keeps the modal dialog open so the user can pick exactly
                ' one row.
                DialogResult = DialogResult.None
                Exit Sub
            End If
            pIdIdioma = grdIdiomas.SelectedRows(0).Cells(0).Value

            DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "botAceptar_Click")
        End Try
    End Sub

End Class
