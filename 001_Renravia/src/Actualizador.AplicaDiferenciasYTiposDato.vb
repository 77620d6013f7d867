' Applies the reviewed data differences to the client database and brings the client's
' user-defined data types in line with the reference database pBBDDVacia. AplicaDiferencias stops
' while any conflict has no side chosen, merges the chosen values into DiferenciasAplicarVacia and
' has pComparadorVacias turn them into SQL statements. It runs those statements on pCnCliente in
' one transaction with constraints and triggers switched off, retrying the failed ones until a
' pass makes no progress. It then copies the comparator configuration tables and rebuilds the
' zVersion_ snapshot tables. ActualizaTipoDato creates missing types and replaces differing ones,
' falling back to the zCambiaTipoDatoTabla procedure when a plain drop and recreate fails. In
' console mode errors are rethrown with the method name as a prefix; otherwise they are shown in a
' message box.
Option Strict Off
Option Explicit On

Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Microsoft.SqlServer.Management.Smo
Imports System.Collections.Specialized

Partial Public Class Actualizador



    ''' <summary>
    ''' Returns True once the data statements and the snapshot steps have been attempted; errors in
    ''' single statements are only logged through AñadeMensaje. Returns False on an unresolved
    ''' conflict outside console mode, on a script generation failure, or when the main data
    ''' transaction fails.
    ''' </summary>
    Private Function AplicaDiferencias() As Boolean
        Dim vSql As String = ""
        Try
            ' A conflict row with both OkOrigen and OkDestino at 0 has no chosen side, and one
            ' such row blocks the whole apply. The console-mode Throw is caught by the outer
            ' handler, which rethrows it with the method prefix.
            If DiferenciasConflicto.Rows.Count > 0 AndAlso DiferenciasConflicto.Select("OkOrigen=0 AND OkDestino=0").Length > 0 Then
                If pModoConsola Then
                    Throw New Exception("Existen diferencias pendientes de resolver. No es posible continuar.")
                Else
                    MsgBox("Existen diferencias pendientes de resolver. No es posible continuar.", vbExclamation, "Aplicar Diferencias")
                    Return False
                End If
            End If

            Dim vSql_RestoSQL As New Microsoft.VisualBasic.Collection
            Dim vError As String = ""
            Dim vTablasBorrar As DataTable
            With pComparadorVacias
                If DiferenciasConflicto.Rows.Count > 0 Then
                    For Each vDRConf As DataRow In DiferenciasConflicto.Rows
                        ' Matches the conflict to its DiferenciasVacia row by table, field, origin
                        ' key and difference type, with TipoDiferencia concatenated unquoted.
                        ' Taking element (0) means a conflict with no match raises an exception,
                        ' which ends the method through the outer handler.
                        Dim vDROrigen As DataRow = DiferenciasVacia.Select("Tabla=" & SQLString(vDRConf("Tabla")) & " AND Campo = " & SQLString(vDRConf("Campo")) & " AND ClaveOrigen = " & SQLString(vDRConf("ClaveOrigen")) & " AND TipoDiferencia = " & vDRConf("TipoDiferencia"))(0)
                        ' The chosen side decides the value to apply: ValorOrigen when OkOrigen is
                        ' set, otherwise ValorDestino. Both branches keep the matched row's
                        ' ValorDestino as the last column.
                        If CBool(vDRConf("OkOrigen")) Then
                            DiferenciasAplicarVacia.Rows.Add(vDRConf("Tabla"), vDRConf("Campo"), vDRConf("ClaveOrigen"), vDRConf("ClaveDestino"), vDRConf("TipoDiferencia"), True, vDRConf("ValorOrigen"), False, vDROrigen("ValorDestino"))
                        Else
                            DiferenciasAplicarVacia.Rows.Add(vDRConf("Tabla"), vDRConf("Campo"), vDRConf("ClaveOrigen"), vDRConf("ClaveDestino"), vDRConf("TipoDiferencia"), True, vDRConf("ValorDestino"), False, vDROrigen("ValorDestino"))
                        End If
                    Next
                End If

                ' On success vSql_RestoSQL holds the statements to run; on failure vError carries
                ' the reason, which is logged.
                If Not .GeneraScriptActualiza(.Origen, pComparadorCliente.Origen, DiferenciasAplicarVacia, vSql_RestoSQL, vError) Then
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "", vError, ""))
                    Return False
                End If
            End With

            Try
                pCnCliente.BeginTrans()
                ' Disabling constraint checks and triggers on every table lets the statements run
                ' in any order without foreign key failures or trigger side effects. Both are
                ' switched back on before the commit.
                pCnCliente.ExecuteSql("EXEC sp_msforeachtable ""ALTER TABLE ? NOCHECK CONSTRAINT ALL"";")
                pCnCliente.ExecuteSql("EXEC sp_msforeachtable ""ALTER TABLE ? DISABLE TRIGGER ALL"";")
                Dim i As Integer = 1
                Dim vNumErrores As Integer = 0
                Dim vNumErroresInicio As Integer = 0
                ' Each pass runs every pending statement and drops the ones that succeed. The loop
                ' ends when a pass has no errors or has as many errors as the previous pass.
                ' Example: with 5 statements, pass 1 fails 3, pass 2 fails 1, pass 3 fails 1
                ' again, so the loop stops with 1 left.
                Do
                    If vNumErrores <> 0 Then
                        vNumErroresInicio = vNumErrores
                    End If
                    vNumErrores = 0
                    i = 1
                    Do While i <= vSql_RestoSQL.Count
                        Try
                            pCnCliente.ExecuteSqlWithError(vSql_RestoSQL.Item(i))
                            ' The Collection is 1-based, and removing item i shifts the later
                            ' items down. Decrementing i here cancels the increment below, so the
                            ' same index is tried again.
                            vSql_RestoSQL.Remove(i)
                            i = i - 1
                        Catch e As Exception
                            vNumErrores = vNumErrores + 1
                        End Try
                        i = i + 1
                    Loop
                Loop Until (vNumErrores = 0) Or (vNumErrores = vNumErroresInicio)

                Dim vRestoSql As String
                ' Statements that still fail after the retries are run once more, and each error
                ' is logged with its SQL. They do not stop the commit.
                For Each vRestoSql In vSql_RestoSQL
                    Try
                        pCnCliente.ExecuteSqlWithError(vRestoSql)
                    Catch ex As Exception
                        AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "", ex.Message, vRestoSql))
                    End Try
                Next

                Try
                    vSql = "EXEC sp_msforeachtable ""ALTER TABLE ? ENABLE TRIGGER ALL"";"
                    pCnCliente.ExecuteSqlWithError(vSql)
                Catch ex As Exception
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "", ex.Message, vSql))
                End Try

                Try
                    ' WITH CHECK revalidates existing rows against the re-enabled constraints, so
                    ' data written while checks were off is verified. A failure is logged and the
                    ' transaction is still committed.
                    vSql = "EXEC sp_msforeachtable ""ALTER TABLE ? WITH CHECK CHECK CONSTRAINT ALL"";"
                    pCnCliente.ExecuteSqlWithError(vSql)
                Catch ex As Exception
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "", ex.Message, vSql))
                End Try

                pCnCliente.CommitTrans()
            Catch ex As Exception
                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "", ex.Message, ""))
                If pCnCliente.InTrans Then
                    pCnCliente.RollbackTrans()
                End If
                Return False
            End Try

            ' Replaces the client's comparator configuration with the reference database's copy,
            ' read through three-part names on the same server. A failure is logged and rolled
            ' back, but the method goes on.
            Try
                pCnCliente.BeginTrans()
                vSql = "DELETE FROM Actualizador_Comparador_Relaciones"
                pCnCliente.ExecuteSqlWithError(vSql)
                vSql = "DELETE FROM Actualizador_Comparador_Campos"
                pCnCliente.ExecuteSqlWithError(vSql)
                vSql = "DELETE FROM Actualizador_Comparador_Tablas"
                pCnCliente.ExecuteSqlWithError(vSql)

                ' Doubling "]" keeps the database name valid inside bracket quoting.
                vSql = "INSERT INTO Actualizador_Comparador_Relaciones (TablaOrigen,CampoOrigen,TablaDestino,CampoDestino,FiltroRelacion) " _
                & "SELECT TablaOrigen,CampoOrigen,TablaDestino,CampoDestino,FiltroRelacion FROM [" & Replace(pBBDDVacia, "]", "]]") & "]..Actualizador_Comparador_Relaciones"
                pCnCliente.ExecuteSqlWithError(vSql)

                vSql = "INSERT INTO Actualizador_Comparador_Campos (Tabla,Campo,Clave,ComparaValor,ComparaRelacion) " _
                & "SELECT Tabla,Campo,Clave,ComparaValor,ComparaRelacion FROM [" & Replace(pBBDDVacia, "]", "]]") & "]..Actualizador_Comparador_Campos"
                pCnCliente.ExecuteSqlWithError(vSql)

                vSql = "INSERT INTO Actualizador_Comparador_Tablas (Tabla,FiltroComparacion) " _
                & "SELECT Tabla,FiltroComparacion FROM [" & Replace(pBBDDVacia, "]", "]]") & "]..Actualizador_Comparador_Tablas"
                pCnCliente.ExecuteSqlWithError(vSql)

                pCnCliente.CommitTrans()
            Catch ex As Exception
                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "Copiado tablas estructura comparación", ex.Message, vSql))
                If pCnCliente.InTrans Then
                    pCnCliente.RollbackTrans()
                End If
            End Try

            ' Drops every earlier snapshot table, each drop logged on its own if it fails. In
            ' LIKE, "_" matches any single character.
            vTablasBorrar = pCnCliente.DataTable("SELECT Name FROM sys.Objects where type = 'u' and name like 'zversion_%' and is_ms_shipped=0")
            For Each rwTabla As DataRow In vTablasBorrar.Rows
                Try
                    vSql = "DROP TABLE [" & Replace(CStr(rwTabla("Name")), "]", "]]") & "]"
                    pCnCliente.ExecuteSqlWithError(vSql)
                Catch ex As Exception
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, CStr(rwTabla("Name")), ex.Message, vSql))
                End Try
            Next

            ' Copies each reference user table, except the snapshots, into the client as zVersion_
            ' plus its name. SELECT INTO creates the target table, so the drops above must come
            ' first. This step runs outside any transaction.
            vTablasBorrar = pCnVacia.DataTable("SELECT Name FROM sys.Objects where type = 'u' and name not like 'zversion_%' and is_ms_shipped=0 ")
            For Each rwTabla As DataRow In vTablasBorrar.Rows
                Try
                    vSql = "SELECT * INTO [zVersion_" & Replace(CStr(rwTabla("Name")), "]", "]]") & "] FROM [" & Replace(pBBDDVacia, "]", "]]") & "]..[" & Replace(CStr(rwTabla("Name")), "]", "]]") & "]"
                    pCnCliente.ExecuteSqlWithError(vSql)
                Catch ex As Exception
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, CStr(rwTabla("Name")), ex.Message, vSql))
                End Try
            Next

            Return True

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.AplicaDiferencias:" & ex.Message)
            Else
                MsgBox(ex.Message, vbExclamation, "Actualizador.AplicaDiferencias")
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Each row of aRows supplies Name, NoActualizar and NoCrear, and receives ActualizadorOK =
    ''' True only when no step for that type failed. Per-type failures go into aMensajes; any other
    ''' error ends the loop.
    ''' </summary>
    Private Sub ActualizaTipoDato(ByVal aRows As DataView, ByRef aMensajes As Collection)
        ' Saves the scripter options so they can be restored at the end, or before the console-mode
        ' rethrow.
        Dim vScripterBindingsActual As Boolean = ScripterBD.Options.Bindings
        Dim vScripterDefaultActual As Boolean = ScripterBD.Options.Default
        Dim vScriptCrearTipo As StringCollection
        Dim vScriptVacia As StringCollection
        Dim vScript As String
        Dim vNombreTipo As String
        Dim vOkAplicada As Boolean
        Dim vPalabra As String = ""
        Dim vTipoBase As String = ""
        Dim vTipoNulo As String = ""
        Dim vDefault As String = ""

        Dim vReg As Long = 0
        Dim vTotal As Long = 0


        Try
            If aRows IsNot Nothing AndAlso aRows.Count > 0 Then
                ' With Bindings and Default on, the scripts include the sp_bindefault calls, which
                ' are re-run after zCambiaTipoDatoTabla.
                ScripterBD.Options.Bindings = True
                ScripterBD.Options.Default = True
                pSMOVacia.UserDefinedDataTypes.Refresh()
                vTotal = aRows.Count
                For Each vR As DataRowView In aRows
                    vNombreTipo = vR("Name").ToString
                    ' Progress is the share of types already handled, e.g. the third of four types
                    ' reports 100 * 2 / 4 = 50.
                    ActualizaEstado("Actualizando Tipo de Dato " & vNombreTipo, 100 * vReg / vTotal)
                    vOkAplicada = True
                    vScriptVacia = pSMOVacia.UserDefinedDataTypes(vNombreTipo).Script(ScripterBD.Options)
                    ' Wrapping the reference script in IF NOT EXISTS creates the type on pCnTmp
                    ' only if it is not already there.
                    pCnTmp.ExecuteSqlWithError("IF NOT EXISTS(SELECT * FROM sys.types WHERE name = N" & SQLString(vNombreTipo) & ") BEGIN" & vbCrLf & Unir(vScriptVacia, "") & vbCrLf & "END")
                    ' A non-empty name from the client's sys.types means the type already exists
                    ' there.
                    If VGetString(pCnCliente.Valor("Select name From sys.types where name=N" & SQLString(vNombreTipo))) <> "" Then
                        If Not vR("NoActualizar") Then
                            ' Si existe, creamos el script para comparar, y si no, aplicamos
                            If pSMOCliente.UserDefinedDataTypes(vNombreTipo) Is Nothing Then
                                pSMOCliente.UserDefinedDataTypes.Refresh()
                            End If
                            pSMOCliente.UserDefinedDataTypes(vNombreTipo).Refresh()
                            vScriptCrearTipo = pSMOCliente.UserDefinedDataTypes(vNombreTipo).Script(ScripterBD.Options)
                            ' Only differing types are touched. The first attempt drops and
                            ' recreates the type in a transaction; DROP TYPE fails while columns
                            ' still use the type, which leads to the fallback below.
                            If Not ComparaScripts(vScriptCrearTipo, vScriptVacia) Then
                                Try
                                    pCnCliente.BeginTrans()
                                    pCnCliente.ExecuteSqlWithError("DROP TYPE [" & Replace(vNombreTipo, "]", "]]") & "]")
                                    pCnCliente.ExecuteSqlWithError(vScriptVacia)
                                    pCnCliente.CommitTrans()
                                Catch e As Exception
                                    pCnCliente.RollbackTrans()
                                    ' The fallback reads the base type from the CREATE TYPE line
                                    ' as the word after FROM, using vTipoBase = "FROM" as a
                                    ' marker. Collapsing ", " keeps a size in one word, e.g. "FROM
                                    ' [decimal](18, 2) NULL" gives "[decimal](18,2)".
                                    For Each vScript In vScriptVacia
                                        If InStr(vScript, "CREATE TYPE") > 0 Then
                                            Do While (vScript.IndexOf(", ") > 0)
                                                vScript = vScript.Replace(", ", ",")
                                            Loop
                                            Dim vPalabras() As String = vScript.Split(" "c)
                                            For vCont As Integer = 0 To vPalabras.Length - 1
                                                vPalabra = vPalabras(vCont)
                                                If vTipoBase = "FROM" Then
                                                    vTipoBase = vPalabra
                                                    Exit For
                                                End If
                                                If vPalabra = "FROM" Then
                                                    vTipoBase = vPalabra
                                                End If
                                            Next
                                            ' Nullability is taken from the reference type, not
                                            ' parsed from the script.
                                            If pSMOVacia.UserDefinedDataTypes(vNombreTipo).Nullable Then
                                                vTipoNulo = "NULL"
                                            Else
                                                vTipoNulo = "NOT NULL"
                                            End If
                                        End If
                                    Next
                                    Try
                                        vDefault = pSMOVacia.UserDefinedDataTypes(vNombreTipo).Default
                                        ' Sprintf, Traducir and ZCambiaTipoDatoTabla are dropped
                                        ' and recreated from the reference database, so the client
                                        ' runs the reference versions before the call below.
                                        ' Perfiles gets a ValorNet column if it lacks one, through
                                        ' zInsertaCampoTabla when IdDoc exists.
                                        pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[ZCambiaTipoDatoTabla]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[ZCambiaTipoDatoTabla]")
                                        pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Traducir]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[Traducir]")
                                        pCnCliente.ExecuteSqlWithError("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Sprintf]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[Sprintf]")
                                        pCnCliente.ExecuteSqlWithError("IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='ValorNet') BEGIN IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('Perfiles') AND name='IdDoc') BEGIN EXEC('ALTER TABLE Perfiles ADD ValorNet VARCHAR(255) NULL') END ELSE BEGIN EXEC('EXEC zInsertaCampoTabla ''Perfiles'',''ValorNet'',''VARCHAR(255)'',1,''IdDoc''') END END")
                                        pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures("Sprintf").Script)
                                        pCnCliente.ExecuteSqlWithError(pSMOVacia.UserDefinedFunctions("Traducir").Script)
                                        pCnCliente.ExecuteSqlWithError(pSMOVacia.StoredProcedures("ZCambiaTipoDatoTabla").Script)
                                        ' Arguments are the type name, the parsed base type, NULL
                                        ' or NOT NULL, 1 and the reference default, with single
                                        ' quotes doubled inside the literals.
                                        pCnCliente.ExecuteSqlWithError("EXEC zCambiaTipoDatoTabla '" & Replace(vNombreTipo, "'", "''") & "' , '" & Replace(vTipoBase, "'", "''") & "' , '" & Replace(vTipoNulo, "'", "''") & "', 1, '" & Replace(vDefault, "'", "''") & "'")
                                        ' Re-runs only the sp_bindefault lines of the reference
                                        ' script, so the defaults are bound again after the type
                                        ' change.
                                        For Each vScript In vScriptVacia
                                            If InStr(vScript, "sp_bindefault") > 0 Then
                                                pCnCliente.ExecuteSqlWithError(vScript)
                                            End If
                                        Next

                                    Catch ex As Exception
                                        aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tipo de Dato: " & vNombreTipo, ex.Message, Unir(vScriptVacia, "")))
                                        vOkAplicada = False
                                    End Try
                                End Try
                            End If
                        End If
                    Else
                        ' Creates a type missing on the client from the reference script unless
                        ' NoCrear is true. A blank NoCrear counts as false.
                        Dim vNoCrear As Boolean = False
                        If Not IsBlank(vR("NoCrear")) AndAlso CBool(vR("NoCrear")) Then vNoCrear = True
                        If Not vNoCrear Then
                            Try
                                pCnCliente.ExecuteSqlWithError(vScriptVacia)
                            Catch e As Exception
                                aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tipo de Dato: " & vNombreTipo, e.Message, Unir(vScriptVacia, "")))
                                vOkAplicada = False
                            End Try
                        End If
                    End If
                    If vOkAplicada Then
                        vR("ActualizadorOK") = True
                    End If
                    vReg = vReg + 1

                    ' In eModoCrear mode, the extended properties of the reference type are
                    ' scripted and stored under the key "type.property". This runs whether or not
                    ' the type itself needed changes.
                    If gModo = eModoEjecucion.eModoCrear Then
                        Dim vTipoDeDato As UserDefinedDataType
                        vTipoDeDato = pSMOVacia.UserDefinedDataTypes(vNombreTipo)
                        For Each vEP As ExtendedProperty In vTipoDeDato.ExtendedProperties
                            Dim vNombre As String = vTipoDeDato.Name & "." & vEP.Name
                            Dim vScripts As StringCollection = vEP.Script(ScripterBD.Options)
                            pScriptsPropiedadesExtendidas.Add(vNombre, vScripts)
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' In console mode the scripter options are restored here, because the rethrow skips
            ' the restore after the Try. Otherwise execution falls through to it.
            If pModoConsola Then
                ScripterBD.Options.Bindings = vScripterBindingsActual
                ScripterBD.Options.Default = vScripterDefaultActual
                Throw New Exception("Actualizador.ActualizaTipoDato:" & ex.Message)
            Else
                MsgBox(ex.Message, vbExclamation, "Actualizador.ActualizaTipoDato")
            End If
        End Try
        ScripterBD.Options.Bindings = vScripterBindingsActual
        ScripterBD.Options.Default = vScripterDefaultActual
    End Sub

End Class
