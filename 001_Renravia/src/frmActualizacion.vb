''' <summary>
''' Lists the messages raised by gActualizador's NuevoMensaje event in a grid, one row per message
''' with an icon for its type. It also mirrors the newest or currently entered row's message and
''' script into two text boxes. The handler is attached on Load and detached on Disposed, so
''' messages only reach the form while it is alive. Errors in either handler are shown in a message
''' box instead of being rethrown.
''' </summary>
Public Class frmActualizacion

    Private Sub ActualizaGrid(ByVal aMensaje As Mensaje)
        Try
            grdMensajes.Rows.Add()
            ' The row just added is taken as the last row in the grid.
            Dim row As DataGridViewRow = grdMensajes.Rows(grdMensajes.Rows.Count - 1)
            Dim cel As DataGridViewImageCell
            cel = CType(row.Cells("Tipo"), DataGridViewImageCell)
            Select Case aMensaje.Tipo
                Case eTiposMensajesActualizador.eAviso
                    cel.Value = My.Resources.imgExclamacion
                Case eTiposMensajesActualizador.eError
                    cel.Value = My.Resources.imgError
                Case eTiposMensajesActualizador.eInformacion
                    cel.Value = My.Resources.imgInformacion
                ' A type outside the three known kinds leaves the icon cell empty.
                Case Else
                    cel.Value = Nothing
            End Select
            row.Cells("Paso").Value = aMensaje.Paso
            row.Cells("Objeto").Value = aMensaje.Objeto
            row.Cells("Mensaje").Value = aMensaje.Mensaje
            row.Cells("Script").Value = aMensaje.Script
            txtMensaje.Text = aMensaje.Mensaje
            txtScript.Text = aMensaje.Script
            ' Pumps pending window messages so the new row and text are painted before control
            ' returns to whoever raised the event.
            Application.DoEvents()
        Catch ex As Exception
            MsgBox("ActualizaGrid:" & ex.Message)
        End Try
    End Sub
    Private Sub frmActualizacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler gActualizador.NuevoMensaje, AddressOf ActualizaGrid
    End Sub
    Private Sub frmActualizacion_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Without this removal, the event would keep holding and calling this form after it has
        ' been disposed.
        RemoveHandler gActualizador.NuevoMensaje, AddressOf ActualizaGrid
    End Sub

    Private Sub grdMensajes_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles grdMensajes.RowEnter
        Try
            txtMensaje.Text = ""
            txtScript.Text = ""
            ' Both boxes were cleared first, so an out-of-range row or a cell with no value leaves
            ' them empty.
            If grdMensajes.Rows.Count > 0 AndAlso e.RowIndex < grdMensajes.Rows.Count Then
                If grdMensajes.Rows(e.RowIndex).Cells("Mensaje").Value IsNot Nothing Then txtMensaje.Text = grdMensajes.Rows(e.RowIndex).Cells("Mensaje").Value.ToString()
                If grdMensajes.Rows(e.RowIndex).Cells("Script").Value IsNot Nothing Then txtScript.Text = grdMensajes.Rows(e.RowIndex).Cells("Script").Value.ToString()
            End If
        Catch ex As Exception
            MsgBox("grdMensajes_RowEnter:" & ex.Message)
        End Try
    End Sub
End Class
