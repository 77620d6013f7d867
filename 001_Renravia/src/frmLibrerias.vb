' Maintains the Renravia_Librerias_Ficheros table of stored files: one grid lists its rows and a
' second shows the files that failed to load. A full load reads the file list from
' Renravia_Librerias_ERP and asks for a folder. It then empties the table and passes each listed
' file to CargaFichero, which base64-encodes the file, builds a version string from its file
' version info and inserts a row. Failures inside CargaFichero do not stop the loop; they become
' rows of the in-memory table pDT_Errores, which the error grid shows. Grid edits are written back
' one cell at a time, keyed by the hidden IdDoc column.
Imports Renravia.Utilidades

''' <summary>
''' Admin screen over Renravia_Librerias_Ficheros. Carga must run first, because every action uses pCn
''' and pDT_Errores.
''' </summary>
Public Class frmLibrerias
    ''' <summary>
    ''' Held only in memory and never saved. InicializarErrores replaces it with a new instance, so
    ''' the error grid shows the new table only after GridLoad_Errores binds it again.
    ''' </summary>
    Dim pDT_Errores As DataTable
    ''' <summary>
    ''' Connection handed in by the caller; every query and statement in this form goes through it.
    ''' </summary>
    Dim pCn As Renravia.Datos.DataManager

    ''' <summary>
    ''' The error table is built before the grids are bound, because GridLoad_Errores binds to
    ''' pDT_Errores and looks up its columns by name.
    ''' </summary>
    Public Sub Carga(ByRef aCn As Renravia.Datos.DataManager, ByRef aPropietario As Object)
        pCn = aCn

        InicializarErrores()

        GridLoad_Librerias()
        GridLoad_Errores()
    End Sub

    ''' <summary>
    ''' Replaces the table rather than clearing it, so earlier errors stay on screen until the grid
    ''' is rebound.
    ''' </summary>
    Sub InicializarErrores()
        pDT_Errores = New DataTable
        pDT_Errores.Columns.Add("NombreFichero", Type.GetType("System.String"))
        pDT_Errores.Columns.Add("Error", Type.GetType("System.String"))
    End Sub

    Sub GridLoad_Errores()
        Try

            'Guardamos el formato
            grdErrores.AllowUserToAddRows = False
            ' Binding creates the NombreFichero and Error grid columns that the lines below look
            ' up by name.
            grdErrores.DataSource = pDT_Errores

            grdErrores.Columns("NombreFichero").HeaderText = "Nombre del Fichero"
            grdErrores.Columns("NombreFichero").ReadOnly = True
            grdErrores.Columns("NombreFichero").Width = 200

            grdErrores.Columns("Error").HeaderText = "Error"
            grdErrores.Columns("Error").ReadOnly = True
            grdErrores.Columns("Error").Width = 250
            ' Fill lets this column take whatever width is left after the 200 pixel file name
            ' column.
            grdErrores.Columns("Error").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GridLoad_Errores")
        End Try
    End Sub

    ''' <summary>
    ''' Re-queries the table on every call, so it also serves as the refresh after each change.
    ''' FicheroBase64 and IdTipo are not selected, so the grid never holds file content.
    ''' </summary>
    Sub GridLoad_Librerias()
        Try

            'Evitamos a dejar meter una fila.
            grdLibrerias.AllowUserToAddRows = False

            'Evitamos a dejar borrar una fila
            grdLibrerias.AllowUserToDeleteRows = False

            'Cancelar edición
            grdLibrerias.CancelEdit()

            ' Sorting by Version and then Orden matches the numbering CargaFichero assigns, which
            ' steps by 10 within each Version.
            Dim DT As DataTable = pCn.DataTable("SELECT Version,Orden,NombreFichero,Directorio,NombreFicheroFinal,Registrar,Actualizar,NoComprobarVersion,IdDoc FROM Renravia_Librerias_Ficheros ORDER BY Version,Orden")

            'Guardamos el formato
            grdLibrerias.DataSource = DT

            ' Version is read-only because it comes from the file's version info at load time. It
            ' is also part of the key CargaFichero uses to find duplicates.
            grdLibrerias.Columns("Version").HeaderText = "Versión"
            grdLibrerias.Columns("Version").ReadOnly = True
            grdLibrerias.Columns("Version").Width = 70

            grdLibrerias.Columns("Orden").HeaderText = "Orden"
            ' Edits to Orden, the three name columns and the three flags are saved by
            ' grdLibrerias_CellValueChanged.
            grdLibrerias.Columns("Orden").ReadOnly = False
            grdLibrerias.Columns("Orden").Width = 40
            grdLibrerias.Columns("Orden").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            grdLibrerias.Columns("NombreFichero").HeaderText = "Nombre del Fichero"
            grdLibrerias.Columns("NombreFichero").ReadOnly = False
            grdLibrerias.Columns("NombreFichero").Width = 150

            grdLibrerias.Columns("Directorio").HeaderText = "Directorio"
            grdLibrerias.Columns("Directorio").ReadOnly = False
            grdLibrerias.Columns("Directorio").Width = 80

            grdLibrerias.Columns("NombreFicheroFinal").HeaderText = "Nombre del Fichero Final"
            grdLibrerias.Columns("NombreFicheroFinal").ReadOnly = False
            grdLibrerias.Columns("NombreFicheroFinal").Width = 150

            grdLibrerias.Columns("Registrar").HeaderText = "Registrar"
            grdLibrerias.Columns("Registrar").ReadOnly = False
            grdLibrerias.Columns("Registrar").Width = 70

            grdLibrerias.Columns("Actualizar").HeaderText = "Actualizar"
            grdLibrerias.Columns("Actualizar").ReadOnly = False
            grdLibrerias.Columns("Actualizar").Width = 70

            grdLibrerias.Columns("NoComprobarVersion").HeaderText = "No comprobar versión"
            grdLibrerias.Columns("NoComprobarVersion").ReadOnly = False
            grdLibrerias.Columns("NoComprobarVersion").Width = 120
            grdLibrerias.Columns("NoComprobarVersion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            ' IdDoc stays in the bound data but hidden, because the update and delete handlers
            ' find rows by it.
            grdLibrerias.Columns("IdDoc").Visible = False
            grdLibrerias.Columns("IdDoc").ReadOnly = True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GridLoad_Librerias")
        End Try
    End Sub

    Sub PintaMensaje(ByVal aMensaje As String)
        mnu_Mensaje.Text = aMensaje
    End Sub


    ''' <summary>
    ''' Returns the chosen folder, or an empty string on cancel, which CargarVersion takes as a
    ''' reason to stop. Reset clears settings left from an earlier use of the dialog before the
    ''' start folder is set.
    ''' </summary>
    Function GetFolder() As String

        With FolderBrowser
            .Reset()
            .Description = "Seleccione el directorio de los ficheros"
            .SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            .ShowNewFolderButton = False
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                GetFolder = FolderBrowser.SelectedPath
            Else
                GetFolder = ""
            End If
        End With

    End Function

    Private Sub mnu_CargarVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu_CargarVersion.Click
        CargarVersion()
    End Sub

    ''' <summary>
    ''' The confirmation, the source list check and the folder choice all come before the DELETE.
    ''' Cancelling at any of these steps therefore leaves the table untouched.
    ''' </summary>
    Sub CargarVersion()
        Dim lDataTable As DataTable, J As Long, lDirectorioFicheros As String

        Try

            PintaMensaje("")

            ' The question is asked only when the table already has rows; an empty table is filled
            ' without asking.
            If CLng(pCn.Valor("SELECT Count(*) FROM Renravia_Librerias_Ficheros")) > 0 Then
                If MsgBox("¿Desea eliminar todos los registros y cargar los ficheros de la versión?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Eliminar y cargar") = vbNo Then
                    Exit Sub
                End If
            End If

            'Vemos si la tabla Renravia_Librerias_ERP está poblada
            lDataTable = pCn.DataTable("SELECT * FROM Renravia_Librerias_ERP ORDER BY Orden")
            ' An empty Renravia_Librerias_ERP is handled the same as an unreadable one.
            If lDataTable.Rows.Count = 0 Then
                MsgBox("No se puede acceder a la tabla Renravia_Librerias_ERP", MsgBoxStyle.Critical, "Error")
                Exit Sub
            End If

            mnu_Progreso.Minimum = 0
            mnu_Progreso.Maximum = lDataTable.Rows.Count

            lDirectorioFicheros = GetFolder()
            If Len(lDirectorioFicheros) = 0 Then Exit Sub
            ' Adds a trailing backslash so list file names can be appended directly, e.g. C:\Libs
            ' becomes C:\Libs\ and then C:\Libs\a.dll.
            If Strings.Right(lDirectorioFicheros, 1) <> "\" Then lDirectorioFicheros += "\"

            'Eliminar datos anteriores
            Call pCn.ExecuteSqlWithError("DELETE FROM Renravia_Librerias_Ficheros")

            ' The fresh error table is bound to its grid only after the loop, by GridLoad_Errores,
            ' once it holds this run's failures.
            InicializarErrores()
            GridLoad_Librerias()

            J = 1
            For J = 0 To lDataTable.Rows.Count - 1
                ' Only NombreFichero is joined to the chosen folder; the directory, final name,
                ' flags and IdTipo are copied from the Renravia_Librerias_ERP row. Errors raised
                ' inside CargaFichero are caught there, so one missing file does not end the loop.
                CargaFichero(lDirectorioFicheros & CStr(lDataTable.Rows(J).Item("NombreFichero")), lDataTable.Rows(J).Item("directorio"), lDataTable.Rows(J).Item("NombreFicheroFinal"), CBool(lDataTable.Rows(J).Item("Registrar")), CBool(lDataTable.Rows(J).Item("Actualizar")), lDataTable.Rows(J).Item("IdTipo"), lDataTable.Rows(J).Item("NoComprobarVersion"))
                mnu_Progreso.Value = J
                ' DoEvents lets the progress bar and status text repaint between files.
                Application.DoEvents()
            Next

            mnu_Progreso.Value = 0

            GridLoad_Errores()
            GridLoad_Librerias()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Cargar versión")
            mnu_Progreso.Value = 0
        End Try
    End Sub

    ''' <summary>
    ''' Runs in this order: existence check, encoding, version string, duplicate check on version,
    ''' file name and IdTipo, then an optional delete plus the insert sent as one SQL text. Any
    ''' failure is caught and added to pDT_Errores with the file path, and the status text is
    ''' cleared in every case. This method does not refresh the grids; its callers do.
    ''' </summary>
    Sub CargaFichero(ByVal aFileName As String, ByVal aDirectorio As String, ByVal aNombreDestino As String, ByVal aRegistrar As Boolean, ByVal aActualizar As Boolean, ByVal aIdTipo As Long, ByVal aNoComprobarVersion As Boolean)
        Dim lText As String, lFicheroBase64 As String, lVersion As String
        Dim lOrden As Long, lCuantos As Integer
        Dim lDel As String = ""

        Try

            PintaMensaje("Cargando fichero: " & aFileName)
            Application.DoEvents()

            If Not IO.File.Exists(aFileName) Then
                ' Err.Raise throws, so the catch below records this message against the file.
                Err.Raise(1, , "El fichero no existe en el directorio especificado.")
            End If

            'Codificamos el fichero
            lFicheroBase64 = Codificar64(aFileName)
            If Len(lFicheroBase64) = 0 Then
                Err.Raise(1, , "No se ha podido codificar el archivo en base 64.")
            End If

            'Ver la versión del fichero
            lVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(aFileName).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(aFileName).FileMinorPart.ToString("00") & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(aFileName).FilePrivatePart.ToString("0000")
            If Len(lVersion) = 0 Then lVersion = "Versión no disponible"

            'Buscamos si existe: mismo tipo/versión y mismo nombre
            lCuantos = pCn.Valor("SELECT COUNT(IdDoc) FROM Renravia_Librerias_Ficheros WHERE Version = " & Util.SQLString(lVersion) & " AND NombreFichero = " & Util.SQLString(IO.Path.GetFileName(aFileName)) & " AND IdTipo = " & Util.SQLString(aIdTipo))
            ' A nonzero count is treated as True. Answering No keeps the existing row and skips
            ' this file with no error entry; Yes prepends a DELETE so the old row is replaced.
            If lCuantos Then
                If MsgBox("El fichero ya existe. ¿Desea sobreescribirlo?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Cargar Fichero") = vbNo Then
                    Exit Sub
                Else
                    lDel = "DELETE FROM Renravia_Librerias_Ficheros WHERE Version = " & Util.SQLString(lVersion) & " AND NombreFichero = " & Util.SQLString(IO.Path.GetFileName(aFileName)) & " AND IdTipo = " & Util.SQLString(aIdTipo) & ";"
                End If
            End If

            ' New rows go to the end of their version: the highest Orden for that version plus 10,
            ' or 10 for the first row; e.g. existing 10 and 20 give 30. This runs before the
            ' prepended DELETE, so a replaced row's Orden still counts.
            lOrden = pCn.Valor("SELECT ISNULL(MAX(Orden),0)+10 FROM Renravia_Librerias_Ficheros WHERE Version=" & Util.SQLString(lVersion))

            ' The DELETE text ends in a semicolon, so both statements run in one
            ' ExecuteSqlWithError call. Boolean flags are written as 1 or 0.
            lText = lDel & "INSERT INTO Renravia_Librerias_Ficheros(Version,Orden,NombreFichero,Directorio,NombreFicheroFinal,Registrar,Actualizar,NoComprobarVersion,IdTipo,FicheroBase64) VALUES(" & Util.SQLString(lVersion) & "," & lOrden & "," & Util.SQLString(IO.Path.GetFileName(aFileName)) & "," & Util.SQLString(aDirectorio) & "," & Util.SQLString(aNombreDestino) & "," & IIf(aRegistrar, 1, 0) & "," & IIf(aActualizar, 1, 0) & "," & IIf(aNoComprobarVersion, 1, 0) & "," & Util.SQLString(aIdTipo) & "," & Util.SQLString(lFicheroBase64) & ")"
            pCn.ExecuteSqlWithError(lText)

        Catch ex As Exception
            ' Inside a Catch, VB sets Err from the caught exception. Both Err.Raise messages and
            ' exceptions from file or database calls are therefore recorded.
            AñadeError(Err.Description, aFileName)
        Finally
            PintaMensaje("")
        End Try
    End Sub

    Sub AñadeError(ByVal aErrDescription As String, ByVal aNombreFichero As String)
        pDT_Errores.Rows.Add(New Object() {aNombreFichero, aErrDescription})
    End Sub

    ''' <summary>
    ''' Reads the whole file into memory with one ReadBytes call and returns it as base64 text. An
    ''' open failure throws to the caller; in CargaFichero that becomes an error row.
    ''' </summary>
    Function Codificar64(ByVal aFilename As String) As String
        Dim lFicheroBase64 As String = ""

        Using lStream As New System.IO.FileStream(aFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            lFicheroBase64 = Convert.ToBase64String(New System.IO.BinaryReader(lStream).ReadBytes(lStream.Length))
            lStream.Close()
        End Using

        Codificar64 = lFicheroBase64
    End Function

    ''' <summary>
    ''' With a non-empty aFileName the path is used as given, and directory, final name and flags
    ''' keep their defaults: empty strings and False. Only an empty aFileName opens the dialog and
    ''' derives them from the file name. Errors jump to lError, which records the path and resumes
    ''' at L1.
    ''' </summary>
    Sub AddFichero(ByVal aFileName As String)
        Dim lActualizar As Boolean, lRegistrar As Boolean, lNoComprobarVersion As Boolean
        Dim lFileName As String = ""
        Dim lNombreFichero As String
        Dim lDirectorio As String = ""
        Dim lExtension As String
        Dim lNombreDestino As String = ""

        On Error GoTo lError

        If Len(aFileName) > 0 Then
            lFileName = aFileName
        Else
            ' The error table is reset only on the interactive path.
            InicializarErrores()
            With FileDialog
                .Title = "Seleccione un fichero"
                .Filter = "All files (*.*)|*.*|All files (*.*)|*.*"
                .FilterIndex = 2
                .RestoreDirectory = True
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then lFileName = .FileName
            End With
            ' Cancelling the dialog leaves lFileName empty and skips straight to clearing the
            ' status.
            If Util.IsBlank(lFileName) Then GoTo L1

            ' The extension is lower-cased without its dot, e.g. Foo.DLL gives dll.
            lExtension = LCase(IO.Path.GetExtension(lFileName).Substring(1))

            lNombreFichero = IO.Path.GetFileName(lFileName)
            ' A dll or ocx whose name starts with n or N is targeted at .\Lib with the first
            ' letter dropped, e.g. nTools.dll becomes Tools.dll. Any other file keeps its name and
            ' targets the current directory.
            If LCase(lNombreFichero.Substring(0, 1)) = "n" And (lExtension = "dll" Or lExtension = "ocx") Then
                lNombreDestino = Mid(lNombreFichero, 2)
                lDirectorio = ".\Lib"
            Else
                lNombreDestino = lNombreFichero
                lDirectorio = "."
            End If

            ' Only dll and ocx are marked to be registered and updated.
            If lExtension = "dll" Or lExtension = "ocx" Then
                lRegistrar = True
                lActualizar = True
            End If

            ' Version checking is skipped for everything except dll, ocx and exe; e.g. a .txt file
            ' gets NoComprobarVersion True and both other flags False.
            If Not (lExtension = "dll" Or lExtension = "ocx" Or lExtension = "exe") Then
                lNoComprobarVersion = True
            End If
        End If

        ' Files added this way always get IdTipo 1.
        CargaFichero(lFileName, lDirectorio, lNombreDestino, lRegistrar, lActualizar, 1, lNoComprobarVersion)

        ' Grids are refreshed only in the interactive case; a caller that passes a path must
        ' refresh them itself.
        If Len(aFileName) = 0 Then
            GridLoad_Librerias()
            GridLoad_Errores()
        End If

L1:
        PintaMensaje("")
        Exit Sub
' Records the error against the path, refreshes the error grid in the interactive case, then
' resumes at L1 to clear the status text.
lError:
        AñadeError(Err.Description, lFileName)
        If Len(aFileName) = 0 Then GridLoad_Errores()

        Resume L1
    End Sub


    Private Sub mnu_CargarFichero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu_CargarFichero.Click
        AddFichero("")
    End Sub

    ''' <summary>
    ''' Writes each cell edit straight to the table by IdDoc. Columns not listed below are never
    ''' saved. The row is the grid row's own data row, so a sorted grid edits the right one.
    ''' </summary>
    Private Sub grdLibrerias_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdLibrerias.CellValueChanged
        Dim lSQL As String, lValue As Object, lValueB As Boolean

        Try

            ' Row index -1 is the header row, which has no data row behind it.
            If e.RowIndex = -1 Then Exit Sub

            ' The grid column name is used as the SQL column, so grid column names must match
            ' table columns. %v is a placeholder, filled below according to the column's type.
            lSQL = "UPDATE Renravia_Librerias_Ficheros SET " & grdLibrerias.Columns(e.ColumnIndex).Name & "=%v WHERE IdDoc=" & grdLibrerias.Rows(e.RowIndex).DataBoundItem.Row("IdDoc")

            Select Case grdLibrerias.Columns(e.ColumnIndex).Name
                Case "Orden"
                    ' Orden is formatted with two decimals and any comma swapped for a dot, so a
                    ' comma-decimal culture still yields SQL such as 30.00.
                    lSQL = lSQL.Replace("%v", Replace(Format(grdLibrerias.Rows(e.RowIndex).DataBoundItem.Row("Orden"), "0.00"), ",", "."))
                    pCn.ExecuteSqlWithError(lSQL)
                Case "NombreFichero", "Directorio", "NombreFicheroFinal"
                    ' Reads the data row by grid column index, which matches because the grid
                    ' columns were generated in the order of the select list.
                    lValue = grdLibrerias.Rows(e.RowIndex).DataBoundItem.Row(e.ColumnIndex)
                    lSQL = lSQL.Replace("%v", Util.SQLString(lValue))
                    pCn.ExecuteSqlWithError(lSQL)
                Case "Registrar", "Actualizar", "NoComprobarVersion"
                    lValueB = grdLibrerias.Rows(e.RowIndex).DataBoundItem.Row(e.ColumnIndex)
                    lSQL = lSQL.Replace("%v", Util.SQLBoolean(lValueB))
                    pCn.ExecuteSqlWithError(lSQL)
            End Select

        Catch ex As Exception
            ' After a failed save, the grid is reloaded so it shows what the table actually holds.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            GridLoad_Librerias()
        End Try
    End Sub

    Private Sub grdLibrerias_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdLibrerias.MouseDown
        Try

            ' Only a right click opens the context menu, placed at the mouse position within the
            ' grid.
            If e.Button <> MouseButtons.Right Then Exit Sub
            mnuContextual.Show(grdLibrerias, New Point(e.X, e.Y))

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub mnuLibrerias_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLibrerias.Click

    End Sub

    Private Sub mnuEliminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEliminar.Click
        Dim IdDoc As Long, lSQL As String

        Try

            ' Acts on the grid's CurrentRow, the row of the selected cell.
            If MsgBox("¿Está seguro que desea eliminar el fichero " & grdLibrerias.CurrentRow.Cells("NombreFichero").Value & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = vbNo Then Exit Sub

            IdDoc = grdLibrerias.CurrentRow.Cells("IdDoc").Value

            If Util.IsBlank(IdDoc) Then Exit Sub

            lSQL = "DELETE FROM Renravia_Librerias_Ficheros WHERE IdDoc=" & IdDoc

            pCn.ExecuteSqlWithError(lSQL)

            GridLoad_Librerias()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub mnu_MarcarActualizable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu_MarcarActualizable.Click
        Dim lSQL As String

        Try

            ' Sets the flag on every row of every version, with no confirmation.
            lSQL = "UPDATE Renravia_Librerias_Ficheros SET Actualizar=1"

            pCn.ExecuteSqlWithError(lSQL)

            GridLoad_Librerias()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub mnu_DesmarcarActualizable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu_DesmarcarActualizable.Click
        Dim lSQL As String

        Try

            ' Clears the flag on every row of every version, with no confirmation.
            lSQL = "UPDATE Renravia_Librerias_Ficheros SET Actualizar=0"

            pCn.ExecuteSqlWithError(lSQL)

            GridLoad_Librerias()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

End Class
