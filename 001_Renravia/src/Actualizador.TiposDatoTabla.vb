' Brings the user-defined table types listed in a DataView into line with a reference database,
' one row per type name. Each type is scripted from the reference SMO model pSMOVacia, ensured on
' the temporary connection, then created on the client connection when missing or dropped and
' recreated when its client script differs. When recreation fails, a fallback installs helper
' routines on the client and calls zCambiaTipoDatoTabla with the type's column list. Results go
' back through each row's ActualizadorOK flag and Mensaje entries in aMensajes, and progress is
' raised through ActualizaEstado.
Imports System.Collections.Specialized
Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Microsoft.VisualBasic.Collection
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class Actualizador

    ''' <summary>
    ''' Rows must carry Name, NoCrear, NoActualizar and ActualizadorOK columns. A Nothing or empty
    ''' view only restores the scripter options. Failures caught by the inner Try blocks are
    ''' recorded and the loop moves on; any other exception ends the loop and reaches the outer
    ''' handler.
    ''' </summary>
    Private Sub ActualizaTipoDatoTabla(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim scriptTablaCliente As StringCollection
        Dim scriptTablaVacia As StringCollection

        ' Set to True at the start of each row and cleared by any recorded failure, so
        ' ActualizadorOK is only set for rows that went through cleanly.
        Dim ok As Boolean

        ' These scripter options are shared, so their values are saved here and restored after the
        ' Try, or before the console-mode rethrow.
        Dim bindingsOriginal As Boolean = ScripterBD.Options.Bindings
        Dim defaultOriginal As Boolean = ScripterBD.Options.Default
        Dim noCollationOriginal As Boolean = ScripterBD.Options.NoCollation

        Try

            If Not aRows Is Nothing Then
                If aRows.Count > 0 Then

                    ' Every script made below, from both the reference and the client model, uses
                    ' these same settings, so ComparaScripts compares like with like: bound rules
                    ' and defaults included, collation clauses left out.
                    ScripterBD.Options.Bindings = True
                    ScripterBD.Options.Default = True
                    ScripterBD.Options.NoCollation = True

                    ' Reloads the reference collection so type lookups reflect the server's
                    ' current state.
                    pSMOVacia.UserDefinedTableTypes.Refresh()

                    Dim contadorActual As Long = 0
                    Dim contadorMax As Long = 0
                    contadorMax = aRows.Count
                    Dim row As DataRowView

                    For Each row In aRows
                        Dim TipoDato As String
                        TipoDato = row.Item("Name").ToString()

                        ' Percentage done before this row; with 4 rows, the third (contadorActual
                        ' = 2) reports 100 * 2 / 4 = 50, so the loop never reports 100 itself.
                        Me.ActualizaEstado("Actualizando Tipo de Dato " & TipoDato, CInt(100 * contadorActual / contadorMax))
                        ok = True

                        ' Scripted once and reused for the temporary connection, client creation,
                        ' drop-and-recreate, and the text attached to error messages.
                        scriptTablaVacia = pSMOVacia.UserDefinedTableTypes(TipoDato).Script(ScripterBD.Options)

                        ' The IF NOT EXISTS wrapper makes this a no-op when the temporary database
                        ' already has the type.
                        pCnTmp.ExecuteSqlWithError("IF NOT EXISTS(SELECT * FROM sys.types WHERE name = N" & SQLString(TipoDato) & ") BEGIN" & vbCrLf & Unir(scriptTablaVacia, "") & vbCrLf & "END")

                        ' An empty result is taken to mean the client database does not have the
                        ' type yet.
                        If VGetString(pCnCliente.Valor("Select name From sys.types where name=N" & SQLString(TipoDato))) = "" Then
                            ' With NoCrear set the missing type is left alone and ok stays True,
                            ' so the row is still flagged OK.
                            If Not row.Item("NoCrear") Then
                                'crear
                                Try
                                    pCnCliente.ExecuteSqlWithError(scriptTablaVacia)
                                Catch ex As Exception
                                    aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tipo de Dato: " & TipoDato, ex.Message, Unir(scriptTablaVacia, "")))
                                    ok = False
                                End Try
                            End If

                        Else
                            If Not row.Item("NoActualizar") Then

                                ' The SMO indexer returns Nothing for a name missing from the
                                ' cached collection, for example a type created after it was
                                ' loaded; refreshing reloads it from the server.
                                If pSMOCliente.UserDefinedTableTypes(TipoDato) Is Nothing Then
                                    pSMOCliente.UserDefinedTableTypes.Refresh()
                                End If

                                ' Refreshes the type's own cached definition so its script shows
                                ' the client's current columns.
                                pSMOCliente.UserDefinedTableTypes(TipoDato).Refresh()
                                scriptTablaCliente = pSMOCliente.UserDefinedTableTypes(TipoDato).Script(ScripterBD.Options)

                                If Not ComparaScripts(scriptTablaCliente, scriptTablaVacia) Then

                                    ' Drop and create share one transaction, so a failing create
                                    ' is rolled back together with the drop and the old type
                                    ' remains.
                                    Try
                                        pCnCliente.BeginTrans()
                                        ' Doubling any ] keeps the name a valid bracket-quoted
                                        ' identifier.
                                        pCnCliente.ExecuteSqlWithError("DROP TYPE [" & TipoDato.Replace("]", "]]") & "]")
                                        pCnCliente.ExecuteSqlWithError(scriptTablaVacia)
                                        pCnCliente.CommitTrans()
                                    Catch ex As Exception
                                        pCnCliente.RollbackTrans()

                                        pSMOVacia.UserDefinedTableTypes.Refresh()

                                        Dim tipo As String = ""

                                        ' Scripted with default options here, not
                                        ' ScripterBD.Options, to get the plain CREATE TYPE text
                                        ' whose column list is cut out below.
                                        For Each s As String In pSMOVacia.UserDefinedTableTypes(TipoDato).Script()
                                            tipo = tipo & s
                                        Next

                                        ' For "CREATE TYPE [dbo].[T] AS TABLE([Id] int NULL)" this
                                        ' skips past "TABLE(" (6 characters), and the next line
                                        ' cuts at the last ")", leaving "[Id] int NULL".
                                        tipo = tipo.Substring(tipo.ToUpper.IndexOf("TABLE(") + 6)

                                        tipo = tipo.Substring(0, tipo.LastIndexOf(")"))

                                        Try

                                            ' The three helper routines are dropped first so the
                                            ' copies scripted from the reference database below
                                            ' can be created without name clashes.
                                            pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoTabla]') AND type in (N'P', N'PC')) " &
                                                                      "DROP PROCEDURE [dbo].[ZCambiaTipoDatoTabla]")
                                            pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Traducir]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) " &
                                                                      "DROP FUNCTION [dbo].[Traducir]")
                                            pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Sprintf]') AND type in (N'P', N'PC')) " &
                                                                      "DROP PROCEDURE [dbo].[Sprintf]")

                                            ' Adds Perfiles.ValorNet when absent: through
                                            ' zInsertaCampoTabla with IdDoc as an argument when an
                                            ' IdDoc column exists, otherwise by a plain ALTER
                                            ' TABLE. The nested EXEC strings are why the quotes
                                            ' are doubled.
                                            pCnCliente.ExecuteSqlWithError("IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='ValorNet') " &
                                                                      "BEGIN " &
                                                                      "IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='IdDoc') " &
                                                                      "BEGIN " &
                                                                      "EXEC('ALTER TABLE Perfiles ADD ValorNet VARCHAR(255) NULL') " &
                                                                      "END " &
                                                                      "ELSE " &
                                                                      "BEGIN " &
                                                                      "EXEC('EXEC zInsertaCampoTabla ''Perfiles'',''ValorNet'',''VARCHAR(255)'',1,''IdDoc''') " &
                                                                      "END " &
                                                                      "END")

                                            ' Sprintf and Traducir are created before
                                            ' ZCambiaTipoDatoTabla, which is then run with the
                                            ' type name and the extracted column list.
                                            pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures("Sprintf").Script())
                                            pCnCliente.ExecuteSqlWithError(pSMOVacia.UserDefinedFunctions("Traducir").Script())
                                            pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures("ZCambiaTipoDatoTabla").Script())
                                            pCnCliente.ExecuteSqlWithError("EXEC zCambiaTipoDatoTabla " & SQLString(TipoDato) & " , " & SQLString(tipo))

                                        Catch ex1 As Exception
                                            aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tipo de Dato: " & TipoDato, ex1.Message, Unir(scriptTablaVacia, "")))
                                            ok = False
                                        End Try

                                    End Try

                                End If

                            End If
                        End If

                        ' Successful rows are only ever marked True; a failed row keeps whatever
                        ' value it already had.
                        If ok Then
                            row.Item("ActualizadorOK") = True
                        End If
                        contadorActual += 1

                        ' In creation mode the reference type's extended property scripts are
                        ' collected, keyed as type name and property name joined by a dot, e.g.
                        ' type T with property P gives "T.P".
                        If gModo = eModoEjecucion.eModoCrear Then
                            Dim smoTipoDato As UserDefinedTableType
                            smoTipoDato = pSMOVacia.UserDefinedTableTypes(TipoDato)

                            For Each smoPropiedadExtendida As ExtendedProperty In smoTipoDato.ExtendedProperties
                                Dim nombre As String = smoTipoDato.Name & "." & smoPropiedadExtendida.Name
                                Dim s As StringCollection
                                s = smoPropiedadExtendida.Script(ScripterBD.Options)

                                pScriptsPropiedadesExtendidas.Add(nombre, s)
                            Next
                        End If

                    Next

                End If

            End If

        Catch ex As Exception
            ' Console mode restores the options itself and rethrows with the method name prefixed;
            ' otherwise a message box is shown and execution falls through to the restore below.
            If pModoConsola Then
                ScripterBD.Options.Bindings = bindingsOriginal
                ScripterBD.Options.Default = defaultOriginal
                ScripterBD.Options.NoCollation = noCollationOriginal
                Throw New Exception("Actualizador.ActualizaTipoDatoTabla:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.ActualizaTipoDatoTabla")
            End If

        End Try

        ScripterBD.Options.Bindings = bindingsOriginal
        ScripterBD.Options.Default = defaultOriginal
        ScripterBD.Options.NoCollation = noCollationOriginal

    End Sub


    ''' <summary>
    ''' Forwards progress to listeners of the EstadoProceso event.
    ''' </summary>
    Private Sub ActualizaEstado(ByVal aMensaje As String, ByRef aPorcentaje As Integer)
        RaiseEvent EstadoProceso(aMensaje, aPorcentaje)
    End Sub

End Class
