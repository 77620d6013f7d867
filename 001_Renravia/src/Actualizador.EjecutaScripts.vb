#Region "Imports"

Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Dac
Imports VB = Microsoft.VisualBasic
Imports Util = Renravia.Utilidades.Util
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo.Mail
Imports Microsoft.SqlServer.Management.Sdk.Sfc

#End Region

Partial Public Class Actualizador

    ''' <summary>
    ''' Returns True when the selected branch gets through all its scripts. Returns False when a
    ''' script leaves a transaction open, or when the outer Try catches an error outside console
    ''' mode; in console mode the error is rethrown instead. aVersionCliente is where the version
    ''' chain starts and aVersionVacia where it ends. aAntes picks the Actualizador_EjecutarAntes
    ''' table and the EjecucionScriptsPrevios step, or the after table and
    ''' EjecucionScriptsPosteriores.
    ''' </summary>
    Private Function EjecutaScripts(ByVal aVersionCliente As String, ByVal aVersionVacia As String, ByVal aAntes As Boolean) As Boolean
        ' Stays False unless a branch reaches its last line, so every Exit Function and every
        ' error shown in a message box returns False.
        Dim wCorrecto As Boolean
        Dim wScript As String
        ' Collects, for each version crossed that has a comment, a "---Desde Version x hasta y
        ' ---" header followed by the comment text.
        Dim wCadenaComentarios As String = ""
        Dim wTablaScripts As DataTable
        Dim wTablaScriptsVersion As DataTable
        Dim wScriptCol As String
        Dim wVersHasta As String = aVersionVacia
        Dim wFin As Boolean
        ' wContador counts every processed row, including empty scripts, and wTotal is the
        ' denominator of the progress percentage; both are reset per walk.
        Dim wContador As Long = 0
        Dim wTotal As Long = 0
        Dim wEstado As String
        Dim wPercent As Integer

        If pModo = eModoEjecucion.eModoCrear Then
            ' En modo Crear no hace nada
            wCorrecto = True
            GoTo ExitProc
        End If


        ' Both probes query the reference database, not the client. ISNULL(MIN(object_id),0)
        ' yields 0 when the table is missing. With no Actualizador_Actualizaciones the
        ' version-chain branch runs whatever the second probe says. With only that table, the
        ' IdDoc watermark branch runs. With both tables, the per-script record branch runs.
        Dim wHayTablaUps As Integer
        Dim wTablaPasosUps As Integer
        wHayTablaUps = pCnVacia.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='Actualizador_Actualizaciones' AND type='U'")
        wTablaPasosUps = pCnVacia.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='Actualizador_Actualizaciones_Scripts' AND type='U'")

        'si no dispone de la tabla Actualizador_Actualizaciones, no dispone de la nueva estructura para el control de actualización y utiliza el tratamiento anterior
        If wHayTablaUps = 0 Then
            ' The helper objects are dropped and then recreated from the reference database's SMO
            ' definitions. Scripting an SMO object produces CREATE statements, which would fail if
            ' the object were still there. zInsertaCampoTabla is recreated right after its drop,
            ' because the ValorNet step calls it.
            Try
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoTabla]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoCampoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoCampoTabla]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[zInsertaCampoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[zInsertaCampoTabla]")
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("zInsertaCampoTabla").Script)

                ' Adds Perfiles.ValorNet only when it is missing, so repeated runs change nothing.
                ' If Perfiles has no IdDoc column, a plain ALTER TABLE appends ValorNet. Otherwise
                ' zInsertaCampoTabla is called with IdDoc as its last argument.
                pCnCliente.ExecuteSqlWithError("IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='ValorNet') BEGIN IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='IdDoc') BEGIN EXEC('ALTER TABLE Perfiles ADD ValorNet VARCHAR(255) NULL') END ELSE BEGIN EXEC('EXEC zInsertaCampoTabla ''Perfiles'',''ValorNet'',''VARCHAR(255)'',1,''IdDoc''') END END")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Traducir]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[Traducir]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Sprintf]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[Sprintf]")

                ' These four objects were dropped above and are now recreated from the reference
                ' definitions, so the client ends up with the reference version of each.
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("Sprintf").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.UserDefinedFunctions.Item("Traducir").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("ZCambiaTipoDatoTabla").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("ZCambiaTipoDatoCampoTabla").Script)


                'Ejecutar Scripts Versiones intermedias
                wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(aVersionCliente))
                ' Follows the version chain. Each pass reads the rows whose DesdeVersion is the
                ' current version and moves wVersHasta to the HastaVersion of the last row read.
                ' The loop ends when that equals aVersionVacia or when a step returns no row. For
                ' A→B→C with target C, it reads the A row, then the B row, then stops.
                While (Not wTablaScripts Is Nothing AndAlso wTablaScripts.Rows.Count > 0) And Not wFin
                    Try
                        For Each wrow As DataRow In wTablaScripts.Rows
                            If aAntes Then
                                'Scripts Antes antes de actualizar estructuras
                                If Len(wrow("ComentariosAntes").ToString) > 0 Then
                                    ' ToString turns a DBNull comment into an empty string, so
                                    ' null and empty comments both add nothing, not even a header.
                                    wCadenaComentarios = wCadenaComentarios & "---Desde Version " & wrow("DesdeVersion") & " hasta " & wrow("hastaVersion") & " ---" & vbCrLf
                                    wCadenaComentarios = wCadenaComentarios & wrow("ComentariosAntes") & vbCrLf & vbCrLf
                                End If
                            Else
                                'Scripts después de actualizar estructuras
                                If Len(wrow("ComentariosDespues").ToString) > 0 Then
                                    wCadenaComentarios = wCadenaComentarios & "---Desde Version " & wrow("DesdeVersion") & " hasta " & wrow("hastaVersion") & " ---" & vbCrLf
                                    wCadenaComentarios = wCadenaComentarios & wrow("ComentariosDespues") & vbCrLf & vbCrLf
                                End If
                            End If
                            ' Set after the If, so the chain advances on every row, including rows
                            ' that carry no comment.
                            wVersHasta = wrow("hastaVersion")
                        Next
                    Finally
                    End Try

                    ' When one DesdeVersion has several rows, only the HastaVersion of the last
                    ' one read decides where the chain continues.
                    If wVersHasta = aVersionVacia Then
                        wFin = True
                    Else
                        wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(wVersHasta))
                    End If

                End While

                ' Sent once, as a single eInformacion message for the whole chain, tagged with the
                ' before or after step.
                If Len(wCadenaComentarios) > 0 Then
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eInformacion,
                                         IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "",
                                         wCadenaComentarios, ""))
                End If

                ' Counts the non-null TextoScript rows of every version whose FechaVersion lies,
                ' inclusively, between the date of the row leaving aVersionCliente and the date of
                ' the row arriving at aVersionVacia. The count is taken by date, separately from
                ' the chain walk that actually runs the scripts.
                If aAntes Then
                    wTotal = pCnVacia.Valor("SELECT ISNULL(COUNT(AE.TextoScript),0) FROM Actualizador_EjecutarAntes AE " &
                                            "INNER JOIN Actualizador_Versiones AV ON AE.Version = AV.HastaVersion " &
                                            "WHERE AV.FechaVersion BETWEEN (SELECT FechaVersion FROM Actualizador_Versiones WHERE DesdeVersion = " & Util.SQLString(aVersionCliente) & ") AND (SELECT FechaVersion FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(aVersionVacia) & ")")
                Else
                    wTotal = pCnVacia.Valor("SELECT ISNULL(COUNT(AD.TextoScript),0) FROM Actualizador_EjecutarDespues AD " &
                                            "INNER JOIN Actualizador_Versiones AV ON AD.Version = AV.HastaVersion " &
                                            "WHERE AV.FechaVersion BETWEEN (SELECT FechaVersion FROM Actualizador_Versiones WHERE DesdeVersion = " & Util.SQLString(aVersionCliente) & ") AND (SELECT FechaVersion FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(aVersionVacia) & ")")
                End If

                'Ejecutar Scripts
                wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(aVersionCliente))
                ' Reset so the second walk starts again from aVersionCliente; the first walk left
                ' wFin True.
                wFin = False
                wContador = 0
                While (Not wTablaScripts Is Nothing AndAlso wTablaScripts.Rows.Count > 0) And Not wFin

                    Try

                        For Each Drow As DataRow In wTablaScripts.Rows
                            ' Set before the version's scripts run, so status lines and error keys
                            ' name the version that owns the script.
                            wVersHasta = Drow("hastaVersion")
                            If aAntes Then
                                'Scripts Antes
                                wScript = "Select Orden,TextoScript From Actualizador_EjecutarAntes Where Version=" & Util.SQLString(wVersHasta) & " Order By Orden"
                            Else
                                'Scripts Después
                                wScript = "Select Orden,TextoScript From Actualizador_EjecutarDespues Where Version=" & Util.SQLString(wVersHasta) & " Order By Orden"
                            End If

                            ' Returns one version's scripts in Orden order; errors are keyed as
                            ' version:Orden, e.g. "B:3".
                            wTablaScriptsVersion = pCnVacia.DataTable(wScript)
                            If Not wTablaScriptsVersion Is Nothing AndAlso wTablaScripts.Rows.Count > 0 Then

                                Try
                                    For Each wDRow As DataRow In wTablaScriptsVersion.Rows

                                        'Ejecutar el Script
                                        wScriptCol = "" & wDRow("textoscript")
                                        If Len(wScriptCol) > 0 Then
                                            ' @BDCliente@ and @BDActa@ are replaced by the client
                                            ' and reference database names, so a stored script can
                                            ' refer to objects in either database.
                                            wScriptCol = Replace(wScriptCol, "@BDCliente@", pBBDDCliente)
                                            wScriptCol = Replace(wScriptCol, "@BDActa@", pBBDDVacia)

                                            If aAntes Then
                                                wEstado = "Ejecutando Script Previo Versión: " & wVersHasta & ", Orden: " & wDRow("ORDEN")
                                                ' Shows the share of scripts done before this one.
                                                ' With wContador 3 and wTotal 12 the status shows
                                                ' 25. The Integer assignment rounds the quotient, so
                                                ' 1 of 3 shows 33.
                                                wPercent = ((100 * wContador) / wTotal)
                                                ActualizaEstado(wEstado, wPercent)
                                            Else
                                                wEstado = "Ejecutando Script Posterior Versión: " & wVersHasta & ", Orden: " & wDRow("ORDEN")
                                                wPercent = ((100 * wContador) / wTotal)
                                                ActualizaEstado(wEstado, wPercent)
                                            End If

                                            ' A failing script is logged with its text, and the
                                            ' loop moves on to the next one. The exception never
                                            ' reaches the outer Catch, so the method can still
                                            ' return True.
                                            Try
                                                pCnCliente.ExecuteSqlWithError(wScriptCol)
                                            Catch ex As Exception
                                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), wVersHasta & ":" & wDRow("Orden").ToString, ex.Message, wScriptCol))
                                            End Try

                                            'Controlamos que no nos deje una transacción abierta
                                            If pCnCliente.Valor("SELECT @@Trancount tc", "tc") > 0 Then
                                                ' A nonzero @@TRANCOUNT on the client connection
                                                ' means the script opened a transaction it did not
                                                ' close. Leaving here skips every remaining script
                                                ' and returns False, so later scripts do not run
                                                ' inside that transaction.
                                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), wVersHasta & ":" & wDRow("Orden").ToString, "¡Se ha quedado una transacción abierta! El actualizador no puede continuar.", wScriptCol))
                                                Exit Function
                                            End If

                                        End If
                                        ' Incremented for every row, empty or not, so the
                                        ' percentage also moves past skipped rows.
                                        wContador = wContador + 1
                                    Next
                                Finally
                                End Try
                            End If

                        Next
                    Finally
                    End Try

                    ' Same chain step as the comment walk, so both walks visit the same versions
                    ' in the same order.
                    If wVersHasta = aVersionVacia Then
                        wFin = True
                    Else
                        wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(wVersHasta))
                    End If


                End While
                ' Reached only when both walks finished without an uncaught exception and no
                ' transaction was left open.
                wCorrecto = True

            Catch ex As Exception
                ' In console mode the error is rethrown with the method name prefixed for the
                ' caller. Otherwise it is shown in a message box and the method returns False.
                If pModoConsola Then
                    Throw New Exception("Actualizador.EjecutaScripts:" & ex.Message)
                Else
                    MsgBox("EjecutaScripts:" & ex.Message)
                End If
            Finally
            End Try

        ElseIf wTablaPasosUps = 0 Then

            Try
                ' Same helper refresh as in the first branch; it runs on both the before and the
                ' after pass.
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoTabla]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoCampoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoCampoTabla]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[zInsertaCampoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[zInsertaCampoTabla]")
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("zInsertaCampoTabla").Script)

                pCnCliente.ExecuteSqlWithError("IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='ValorNet') BEGIN IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='IdDoc') BEGIN EXEC('ALTER TABLE Perfiles ADD ValorNet VARCHAR(255) NULL') END ELSE BEGIN EXEC('EXEC zInsertaCampoTabla ''Perfiles'',''ValorNet'',''VARCHAR(255)'',1,''IdDoc''') END END")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Traducir]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[Traducir]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Sprintf]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[Sprintf]")

                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("Sprintf").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.UserDefinedFunctions.Item("Traducir").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("ZCambiaTipoDatoTabla").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("ZCambiaTipoDatoCampoTabla").Script)

                ' Unlike the probe that chose this branch, this one checks the client database, to
                ' learn whether the tracking table must be created there.
                Dim wTabUps As Integer = pCnCliente.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='Actualizador_Actualizaciones' AND type='U'")
                Dim wLastScriptAntes As Integer = 0
                Dim wLastScriptDespues As Integer = 0
                ' Only the before pass creates the tracking table and inserts a tracking row. The
                ' after pass only reads the row that pass inserted.
                If aAntes Then
                    If wTabUps = 0 Then
                        Dim wDefaultTipo As Long
                        Dim ScriptOptions As New ScriptingOptions
                        ' Default constraints are scripted only when the type
                        ' T_LORNEVAN_Insert_Update has no bound default (default_object_id 0).
                        wDefaultTipo = pCnCliente.Valor("SELECT default_object_id FROM sys.types WHERE name='T_LORNEVAN_Insert_Update'")
                        If wDefaultTipo = 0 Then
                            ScriptOptions.DriDefaults = True
                        Else
                            ScriptOptions.DriDefaults = False
                        End If
                        ' Creates the tracking table from the reference definition on first use.
                        ' Its starting watermarks are the UltimoScriptAntes and
                        ' UltimoScriptDespues values of the reference version row whose
                        ' HastaVersion is pVersionCliente.
                        pCnCliente.ExecuteSqlWithError(pSMOVacia.Tables("Actualizador_Actualizaciones").Script(ScriptOptions))

                        wLastScriptAntes = pCnVacia.Valor("SELECT UltimoScriptAntes FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente))
                        wLastScriptDespues = pCnVacia.Valor("SELECT UltimoScriptDespues FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente))
                    Else
                        ' The newest tracking row, the one with the highest IdActualizacion, holds
                        ' the last IdDoc run. A 0 there falls back to the reference version row.
                        wLastScriptAntes = pCnCliente.Valor("SELECT TOP 1 UltimoScriptAntes FROM Actualizador_Actualizaciones ORDER BY IdActualizacion DESC")
                        If wLastScriptAntes = 0 Then
                            wLastScriptAntes = pCnVacia.Valor("SELECT UltimoScriptAntes FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente))
                        End If
                        wLastScriptDespues = pCnCliente.Valor("SELECT TOP 1 UltimoScriptDespues FROM Actualizador_Actualizaciones ORDER BY IdActualizacion DESC")
                        If wLastScriptDespues = 0 Then
                            wLastScriptDespues = pCnVacia.Valor("SELECT UltimoScriptDespues FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente))
                        End If
                    End If

                    ' Inserts a new tracking row carrying both watermarks forward and keeps its
                    ' SCOPE_IDENTITY in pIdActualizacion. The per-script UPDATEs below, in this
                    ' pass and in the after pass, advance this row.
                    pIdActualizacion = pCnCliente.Valor("INSERT INTO Actualizador_Actualizaciones(Fecha, VersionAnterior, VersionPosterior,UltimoScriptAntes,UltimoScriptDespues,Usuario,InsertUpdate,FechaInsertUpdate)" & _
                         "VALUES(" & Util.SqlFecha(Date.Now) & "," & Util.SQLString(pVersionCliente) & "," & Util.SQLString(pVersionVacia) & "," & wLastScriptAntes & "," & wLastScriptDespues & ",USER,0,GETDATE()) Select SCOPE_IDENTITY()")

                Else
                    ' The after pass takes its watermark from the newest tracking row, the one the
                    ' before pass inserted. Its UPDATEs rely on the pIdActualizacion set there, so
                    ' the before pass must run first.
                    wLastScriptDespues = pCnCliente.Valor("SELECT TOP 1 UltimoScriptDespues FROM Actualizador_Actualizaciones ORDER BY IdActualizacion DESC")
                End If

                'Ejecutar Scripts Versiones intermedias
                wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(aVersionCliente))
                ' Same comment walk as in the first branch. Here it only feeds the information
                ' message, because scripts are picked by IdDoc rather than by version.
                While (Not wTablaScripts Is Nothing AndAlso wTablaScripts.Rows.Count > 0) And Not wFin
                    Try
                        For Each wrow As DataRow In wTablaScripts.Rows
                            If aAntes Then
                                'Scripts Antes antes de actualizar estructuras
                                If Len(wrow("ComentariosAntes").ToString) > 0 Then
                                    wCadenaComentarios = wCadenaComentarios & "---Desde Version " & wrow("DesdeVersion") & " hasta " & wrow("hastaVersion") & " ---" & vbCrLf
                                    wCadenaComentarios = wCadenaComentarios & wrow("ComentariosAntes") & vbCrLf & vbCrLf
                                End If
                            Else
                                'Scripts después de actualizar estructuras
                                If Len(wrow("ComentariosDespues").ToString) > 0 Then
                                    wCadenaComentarios = wCadenaComentarios & "---Desde Version " & wrow("DesdeVersion") & " hasta " & wrow("hastaVersion") & " ---" & vbCrLf
                                    wCadenaComentarios = wCadenaComentarios & wrow("ComentariosDespues") & vbCrLf & vbCrLf
                                End If
                            End If
                            wVersHasta = wrow("hastaVersion")
                        Next
                    Finally
                    End Try

                    If wVersHasta = aVersionVacia Then
                        wFin = True
                    Else
                        wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(wVersHasta))
                    End If
                End While

                If Len(wCadenaComentarios) > 0 Then
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eInformacion,
                                             IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "",
                                             wCadenaComentarios, ""))
                End If


                'Ejecutar Scripts
                If aAntes Then
                    'Scripts Antes
                    wScript = "Select IdDoc,TextoScript From Actualizador_EjecutarAntes Where IdDoc > " & wLastScriptAntes & " ORDER BY IdDoc"
                Else
                    'Scripts Después
                    wScript = "Select IdDoc,TextoScript From Actualizador_EjecutarDespues Where IdDoc > " & wLastScriptDespues & " ORDER BY IdDoc"
                End If
                ' Scripts are picked by IdDoc alone, across all versions. With a watermark of 40,
                ' every script with IdDoc 41 and above runs in IdDoc order, whichever version it
                ' belongs to.
                wTablaScripts = pCnVacia.DataTable(wScript)
                wContador = 0
                If Not wTablaScripts Is Nothing AndAlso wTablaScripts.Rows.Count > 0 Then

                    ' The denominator is the number of rows fetched, so the percentage covers
                    ' exactly this list.
                    wTotal = wTablaScripts.Rows.Count

                    For Each Drow As DataRow In wTablaScripts.Rows

                        'Ejecutar el Script
                        wScriptCol = "" & Drow("textoscript")
                        If Len(wScriptCol) > 0 Then
                            wScriptCol = Replace(wScriptCol, "@BDCliente@", pBBDDCliente)
                            wScriptCol = Replace(wScriptCol, "@BDActa@", pBBDDVacia)

                            If aAntes Then
                                ' The status line names the IdDoc, since this scheme has no
                                ' version or Orden to show.
                                wEstado = "Ejecutando Script Previo IdDoc: " & Drow("IdDoc")
                                wPercent = ((100 * wContador) / wTotal)
                                ActualizaEstado(wEstado, wPercent)
                            Else
                                wEstado = "Ejecutando Script Posterior IdDoc: " & Drow("IdDoc")
                                wPercent = ((100 * wContador) / wTotal)
                                ActualizaEstado(wEstado, wPercent)
                            End If

                            Try
                                pCnCliente.ExecuteSqlWithError(wScriptCol)
                                ' The watermark moves to this script's IdDoc only after the script
                                ' succeeds. Each success overwrites it, so a failure on 41
                                ' followed by a success on 42 leaves the watermark at 42.
                                If aAntes Then
                                    pCnCliente.ExecuteSql("UPDATE Actualizador_Actualizaciones SET UltimoScriptAntes = " & Drow("IdDoc") & " WHERE IdActualizacion = " & pIdActualizacion)
                                Else
                                    pCnCliente.ExecuteSql("UPDATE Actualizador_Actualizaciones SET UltimoScriptDespues = " & Drow("IdDoc") & " WHERE IdActualizacion = " & pIdActualizacion)
                                End If
                            Catch ex As Exception
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "IdDoc:" & Drow("IdDoc").ToString, ex.Message, wScriptCol))
                            End Try

                            'Controlamos que no nos deje una transacción abierta
                            If pCnCliente.Valor("SELECT @@Trancount tc", "tc") > 0 Then
                                ' Stops the run as in the first branch. The watermark keeps the
                                ' IdDoc of the last script that succeeded before this one.
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "IdDoc:" & Drow("IdDoc").ToString, "¡Se ha quedado una transacción abierta! El actualizador no puede continuar.", wScriptCol))
                                Exit Function
                            End If
                        End If
                        wContador = wContador + 1

                    Next
                End If
                wCorrecto = True


            Catch ex As Exception
                If pModoConsola Then
                    Throw New Exception("Actualizador.EjecutaScripts:" & ex.Message)
                Else
                    MsgBox("EjecutaScripts:" & ex.Message)
                End If
            Finally
            End Try

        Else
            Try
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoTabla]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoCampoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoCampoTabla]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[zInsertaCampoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[zInsertaCampoTabla]")
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("zInsertaCampoTabla").Script)

                pCnCliente.ExecuteSqlWithError("IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='ValorNet') BEGIN IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='IdDoc') BEGIN EXEC('ALTER TABLE Perfiles ADD ValorNet VARCHAR(255) NULL') END ELSE BEGIN EXEC('EXEC zInsertaCampoTabla ''Perfiles'',''ValorNet'',''VARCHAR(255)'',1,''IdDoc''') END END")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Traducir]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[Traducir]")
                pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Sprintf]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[Sprintf]")

                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("Sprintf").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.UserDefinedFunctions.Item("Traducir").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("ZCambiaTipoDatoTabla").Script)
                pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures.Item("ZCambiaTipoDatoCampoTabla").Script)

                Dim wHayTablaUpsCliente As Integer
                Dim wTablaPasosUpsCliente As Integer
                ' Probed in the client database to decide which of the two tracking tables still
                ' have to be created there.
                wHayTablaUpsCliente = pCnCliente.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='Actualizador_Actualizaciones' AND type='U'")
                wTablaPasosUpsCliente = pCnCliente.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='Actualizador_Actualizaciones_Scripts' AND type='U'")
                ' In this scheme the watermarks are IdScript strings rather than IdDoc numbers,
                ' and only the before pass fills them.
                Dim wLastScriptAntes As String = ""
                Dim wLastScriptDespues As String = ""
                Dim wLastScriptNumero As Integer
                If aAntes Then
                    Dim wDefaultTipo As Long
                    ' The same options object is used to script the user type and both tracking
                    ' tables, so the DriDefaults choice applies to all three.
                    Dim ScriptOptions As New ScriptingOptions

                    wDefaultTipo = pCnCliente.Valor("SELECT default_object_id FROM sys.types WHERE name='T_LORNEVAN_Insert_Update'")
                    If wDefaultTipo = 0 Then
                        ScriptOptions.DriDefaults = True
                    Else
                        ScriptOptions.DriDefaults = False
                    End If
                    ' Si no existe el tipo T_LORNEVAN_Usuario en la base del cliente, lo creamos
                    If Util.VGetString(pCnCliente.Valor("SELECT name FROM sys.types WHERE name='T_LORNEVAN_Usuario'")).Length = 0 Then
                        ' A zero-length name means the type is missing. It is created before the
                        ' tables that are scripted below.
                        pCnCliente.ExecuteSqlWithError(pSMOVacia.UserDefinedDataTypes("T_LORNEVAN_Usuario").Script(ScriptOptions))
                    End If
                    If wHayTablaUpsCliente = 0 Then
                        'Creamos la tabla
                        pCnCliente.ExecuteSqlWithError(pSMOVacia.Tables("Actualizador_Actualizaciones").Script(ScriptOptions))

                        ' With a freshly created tracking table, the starting IdScripts come from
                        ' the reference version row for pVersionCliente.
                        wLastScriptAntes = pCnVacia.Valor("SELECT UltimoScriptAntes FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente))
                        wLastScriptDespues = pCnVacia.Valor("SELECT UltimoScriptDespues FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente))

                    Else
                        ' Convertimos el campo UltimoScriptAntes a VARCHAR(100)
                        pCnCliente.ExecuteSqlWithError("ALTER TABLE Actualizador_Actualizaciones ALTER COLUMN UltimoScriptAntes VARCHAR(100) NULL")
                        ' Both watermark columns are widened on every before pass so they can hold
                        ' IdScript strings; numeric values already stored are converted below.
                        pCnCliente.ExecuteSqlWithError("ALTER TABLE Actualizador_Actualizaciones ALTER COLUMN UltimoScriptDespues VARCHAR(100) NULL")
                        ' Reads the newest tracking row's value; an empty result falls back to the
                        ' reference version row.
                        wLastScriptAntes = Util.VGetString(pCnCliente.Valor("SELECT TOP 1 UltimoScriptAntes FROM Actualizador_Actualizaciones ORDER BY IdActualizacion DESC"))
                        If wLastScriptAntes = "" Then
                            wLastScriptAntes = Util.VGetString(pCnVacia.Valor("SELECT UltimoScriptAntes FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente)))
                        Else
                            ' Si la versión antigua tiene números, tenemos que saber a qué letra corresponde
                            If IsNumeric(wLastScriptAntes) Then
                                ' A numeric value is an IdDoc watermark written by the previous
                                ' scheme and must become an IdScript. For example, 42 is padded to
                                ' "00042" and matched with LIKE '_ANTES_00042%', where each
                                ' underscore matches any single character. A failed lookup is
                                ' swallowed. A blank result falls back to the IdScript of the
                                ' highest IdDoc not above 42.
                                wLastScriptNumero = wLastScriptAntes
                                Try
                                    wLastScriptAntes = pCnVacia.Valor(String.Format("SELECT IdScript FROM Actualizador_EjecutarAntes WHERE IdScript LIKE '_ANTES_{0}%'", wLastScriptNumero.ToString("00000")))
                                Catch ex As Exception

                                End Try
                                If Util.IsBlank(wLastScriptAntes) Then
                                    wLastScriptAntes = pCnVacia.Valor("SELECT TOP 1 IdScript FROM Actualizador_EjecutarAntes WHERE IdDoc <= " & wLastScriptNumero & " ORDER BY IdDoc DESC")
                                End If
                            End If
                        End If

                        wLastScriptDespues = Util.VGetString(pCnCliente.Valor("SELECT TOP 1 UltimoScriptDespues FROM Actualizador_Actualizaciones ORDER BY IdActualizacion DESC"))
                        If wLastScriptDespues = "" Then
                            wLastScriptDespues = Util.VGetString(pCnVacia.Valor("SELECT UltimoScriptDespues FROM Actualizador_Versiones WHERE HastaVersion = " & Util.SQLString(pVersionCliente)))
                        Else
                            ' Si la versión antigua tiene números, tenemos que saber a qué letra corresponde
                            If IsNumeric(wLastScriptDespues) Then
                                ' Same conversion for the after watermark, matched with the
                                ' '_DESPUES_' pattern against Actualizador_EjecutarDespues.
                                wLastScriptNumero = wLastScriptDespues
                                Try
                                    wLastScriptDespues = pCnVacia.Valor(String.Format("SELECT IdScript FROM Actualizador_EjecutarDespues WHERE IdScript LIKE '_DESPUES_{0}%'", wLastScriptNumero.ToString("00000")))
                                Catch ex As Exception

                                End Try
                                If Util.IsBlank(wLastScriptDespues) Then
                                    wLastScriptDespues = pCnVacia.Valor("SELECT TOP 1 IdScript FROM Actualizador_EjecutarDespues WHERE IdDoc <= " & wLastScriptNumero & " ORDER BY IdDoc DESC")
                                End If
                            End If
                        End If
                    End If

                    'Insertar el registro con los datos de la actualización
                    pIdActualizacion = pCnCliente.Valor("INSERT INTO Actualizador_Actualizaciones(Fecha, VersionAnterior, VersionPosterior,Usuario,InsertUpdate,FechaInsertUpdate)" & _
                         "VALUES(" & Util.SqlFecha(Date.Now) & "," & Util.SQLString(pVersionCliente) & "," & Util.SQLString(pVersionVacia) & ",USER,0,GETDATE()) Select SCOPE_IDENTITY()")

                    ' The tracking row just inserted, whose identity is in pIdActualizacion, no
                    ' longer carries watermarks; this scripts table takes their place. Its
                    ' user-defined column types are scripted as their base types.
                    If wTablaPasosUpsCliente = 0 Then
                        'Creamos la tabla
                        ScriptOptions.ConvertUserDefinedDataTypesToBaseType = True
                        pCnCliente.ExecuteSqlWithError(pSMOVacia.Tables("Actualizador_Actualizaciones_Scripts").Script(ScriptOptions))
                    End If
                    ' Seeding happens only while the table is empty, which is the first time this
                    ' scheme runs on the client. Every before script up to the IdDoc of
                    ' wLastScriptAntes is recorded with IdPaso 0, and every after script up to
                    ' wLastScriptDespues with IdPaso 1, all under the current pIdActualizacion. If
                    ' a named IdScript is absent, its subquery yields NULL, no row matches, and
                    ' nothing is seeded for that step.
                    If pCnCliente.Valor("SELECT COUNT(*) FROM Actualizador_Actualizaciones_Scripts") = 0 Then
                        ' cargamos la tabla con los scripts ya ejecutados
                        pCnCliente.ExecuteSqlWithError("INSERT INTO Actualizador_Actualizaciones_Scripts(IdScript,IdPaso,IdActualizacion,InsertUpdate,Usuario,FechaInsertUpdate)" & _
                                                       "SELECT IdScript,0," & pIdActualizacion & ",0,USER,GETDATE() " & _
                                                       "FROM [" & pBBDDVacia & "]..Actualizador_EjecutarAntes " & _
                                                       "WHERE IdDoc <= (SELECT IdDoc FROM [" & pBBDDVacia & "]..Actualizador_EjecutarAntes WHERE IdScript = " & Util.SQLString(wLastScriptAntes) & ")")
                        pCnCliente.ExecuteSqlWithError("INSERT INTO Actualizador_Actualizaciones_Scripts(IdScript,IdPaso,IdActualizacion,InsertUpdate,Usuario,FechaInsertUpdate)" & _
                                                       "SELECT IdScript,1," & pIdActualizacion & ",0,USER,GETDATE() " & _
                                                       "FROM [" & pBBDDVacia & "]..Actualizador_EjecutarDespues " & _
                                                       "WHERE IdDoc <= (SELECT IdDoc FROM [" & pBBDDVacia & "]..Actualizador_EjecutarDespues WHERE IdScript = " & Util.SQLString(wLastScriptDespues) & ")")
                    End If
                End If

                'Ejecutar Scripts Versiones intermedias
                wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(aVersionCliente))
                ' Comment walk only; the scripts to run are chosen by recorded IdScript below.
                While (Not wTablaScripts Is Nothing AndAlso wTablaScripts.Rows.Count > 0) And Not wFin
                    Try
                        For Each wrow As DataRow In wTablaScripts.Rows
                            If aAntes Then
                                'Scripts Antes antes de actualizar estructuras
                                If Len(wrow("ComentariosAntes").ToString) > 0 Then
                                    wCadenaComentarios = wCadenaComentarios & "---Desde Version " & wrow("DesdeVersion") & " hasta " & wrow("hastaVersion") & " ---" & vbCrLf
                                    wCadenaComentarios = wCadenaComentarios & wrow("ComentariosAntes") & vbCrLf & vbCrLf
                                End If
                            Else
                                'Scripts después de actualizar estructuras
                                If Len(wrow("ComentariosDespues").ToString) > 0 Then
                                    wCadenaComentarios = wCadenaComentarios & "---Desde Version " & wrow("DesdeVersion") & " hasta " & wrow("hastaVersion") & " ---" & vbCrLf
                                    wCadenaComentarios = wCadenaComentarios & wrow("ComentariosDespues") & vbCrLf & vbCrLf
                                End If
                            End If
                            wVersHasta = wrow("hastaVersion")
                        Next
                    Finally
                    End Try

                    If wVersHasta = aVersionVacia Then
                        wFin = True
                    Else
                        wTablaScripts = pCnVacia.DataTable("Select * From Actualizador_Versiones Where DesdeVersion=" & Util.SQLString(wVersHasta))
                    End If
                End While

                If Len(wCadenaComentarios) > 0 Then
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eInformacion,
                                             IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "",
                                             wCadenaComentarios, ""))
                End If


                'Ejecutar Scripts
                Dim wIdDoc As Integer = 0
                ' wIdDoc is the IdDoc of the script named by the watermark, or 0 when none
                ' matches, and serves as a lower bound. The NOT IN filter then drops every script
                ' already recorded for this step. With a lower bound of 40 and scripts 41 and 43
                ' recorded, 42, 44 and later remain. COLLATE DATABASE_DEFAULT on both sides allows
                ' IdScript values from the two databases to be compared when their collations
                ' differ.
                If aAntes Then
                    wIdDoc = pCnVacia.Valor("SELECT ISNULL(MAX(IdDoc),0) FROM Actualizador_EjecutarAntes WHERE IdScript = " & Util.SQLString(wLastScriptAntes))
                    'Scripts Antes
                    wScript = "Select IdScript,IdDoc,TextoScript From Actualizador_EjecutarAntes " &
                        "WHERE IdScript COLLATE DATABASE_DEFAULT NOT IN (SELECT IdScript COLLATE DATABASE_DEFAULT FROM [" & pBBDDCliente & "]..Actualizador_Actualizaciones_Scripts WHERE IdPaso = 0) AND IdDoc > " & wIdDoc & " ORDER BY IdDoc"
                Else
                    wIdDoc = pCnVacia.Valor("SELECT ISNULL(MAX(IdDoc),0) FROM Actualizador_EjecutarDespues WHERE IdScript = " & Util.SQLString(wLastScriptAntes))
                    'Scripts Después
                    wScript = "Select IdScript,IdDoc,TextoScript From Actualizador_EjecutarDespues " &
                        "WHERE IdScript COLLATE DATABASE_DEFAULT NOT IN (SELECT IdScript COLLATE DATABASE_DEFAULT FROM [" & pBBDDCliente & "]..Actualizador_Actualizaciones_Scripts WHERE IdPaso = 1) AND IdDoc > " & wIdDoc & " ORDER BY IdDoc"
                End If
                wTablaScripts = pCnVacia.DataTable(wScript)
                wContador = 0
                ' A Nothing table together with a LastError means the selection query itself
                ' failed. This is thrown to the outer Catch instead of being read as having
                ' nothing to run.
                If wTablaScripts Is Nothing AndAlso Not pCnVacia.LastError Is Nothing AndAlso pCnVacia.LastError.Length > 0 Then
                    Throw New Exception("Error calculando scripts a ejecutar:" & pCnVacia.LastError)
                End If
                If Not wTablaScripts Is Nothing AndAlso wTablaScripts.Rows.Count > 0 Then

                    ' The denominator is the number of pending scripts fetched.
                    wTotal = wTablaScripts.Rows.Count

                    For Each Drow As DataRow In wTablaScripts.Rows

                        'Ejecutar el Script
                        wScriptCol = "" & Drow("textoscript")
                        If Len(wScriptCol) > 0 Then
                            wScriptCol = Replace(wScriptCol, "@BDCliente@", pBBDDCliente)
                            wScriptCol = Replace(wScriptCol, "@BDActa@", pBBDDVacia)

                            If aAntes Then
                                wEstado = "Ejecutando Script Previo: " & Drow("IdScript")
                                ' Same percentage as in the other branches: the third of eight
                                ' scripts shows 25.
                                wPercent = ((100 * wContador) / wTotal)
                                ActualizaEstado(wEstado, wPercent)
                            Else
                                wEstado = "Ejecutando Script Posterior: " & Drow("IdScript")
                                wPercent = ((100 * wContador) / wTotal)
                                ActualizaEstado(wEstado, wPercent)
                            End If

                            Try
                                ' A script that succeeds is recorded with this step's IdPaso and
                                ' the current pIdActualizacion, which excludes it from later
                                ' selections. A failure records nothing, so the script stays
                                ' pending while its IdDoc is above the lower bound.
                                pCnCliente.ExecuteSqlWithError(wScriptCol)
                                If aAntes Then
                                    pCnCliente.ExecuteSql("INSERT INTO Actualizador_Actualizaciones_Scripts(IdScript,IdPaso,IdActualizacion,InsertUpdate,Usuario,FechaInsertUpdate)" &
                                        " SELECT " & Util.SQLString(Drow("IdScript")) & ",0," & pIdActualizacion & ",0,USER,GETDATE()")
                                Else
                                    pCnCliente.ExecuteSql("INSERT INTO Actualizador_Actualizaciones_Scripts(IdScript,IdPaso,IdActualizacion,InsertUpdate,Usuario,FechaInsertUpdate)" &
                                        " SELECT " & Util.SQLString(Drow("IdScript")) & ",1," & pIdActualizacion & ",0,USER,GETDATE()")
                                End If
                            Catch ex As Exception
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "IdScript:" & Drow("IdScript").ToString, ex.Message, wScriptCol))
                            End Try

                            'Controlamos que no nos deje una transacción abierta
                            If pCnCliente.Valor("SELECT @@Trancount tc", "tc") > 0 Then
                                ' Stops the run as in the other branches, returning False without
                                ' setting wCorrecto.
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, IIf(aAntes, ePasosActualizador.EjecucionScriptsPrevios, ePasosActualizador.EjecucionScriptsPosteriores), "IdScript:" & Drow("IdScript").ToString, "¡Se ha quedado una transacción abierta! El actualizador no puede continuar.", wScriptCol))
                                Exit Function
                            End If
                        End If
                        wContador = wContador + 1

                    Next
                End If
                ' Reached only when every fetched script was attempted and none left a transaction
                ' open; individual script failures are only logged.
                wCorrecto = True

            Catch ex As Exception
                If pModoConsola Then
                    Throw New Exception("Actualizador.EjecutaScripts:" & ex.Message)
                Else
                    MsgBox("EjecutaScripts:" & ex.Message)
                End If
            Finally
            End Try

        End If

ExitProc:
        ' Also returns True in create mode, where no script runs at all.
        Return wCorrecto
    End Function


End Class
