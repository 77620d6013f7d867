' Brings the foreign keys and defaults of a client database in line with a reference database.
' Each row of the supplied DataView gets an ActualizadorOK mark, and each object that fails adds a
' Mensaje to aMensajes. Foreign key scripts come from the ScriptsVacia table and default scripts
' from SMO scripting of pSMOVacia; both run on pCnCliente, inside a transaction where several
' statements must succeed together. In create mode both routines also collect extended property
' scripts in pScriptsPropiedadesExtendidas, which ActualizaPropiedadesExtendidas runs later, so it
' must be called after them.
Imports System.Collections.Specialized
Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common


Partial Public Class Actualizador

    ''' <summary>
    ''' Runs the stored creation script of each listed foreign key on the client. Per-row failures
    ''' are logged and the loop goes on; failures outside a row are rethrown in console mode or
    ''' shown in a message box otherwise.
    ''' </summary>
    Private Sub ActualizaFK(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim sSQL As String = ""

        Dim lActual As Long = 0
        Dim lTotal As Long = 0
        Try
            If aRows Is Nothing Then Exit Sub
            If aRows.Count <= 0 Then Exit Sub

            lTotal = aRows.Count

            Dim r As DataRowView

            For Each r In aRows
                Dim sName As String = r("Name").ToString
                Dim bOk As Boolean = False
                Try
                    ' Rows marked NoActualizar run nothing, yet still end with bOk True and are
                    ' recorded as ActualizadorOK.
                    If Not r("NoActualizar") Then
                        ' Percentage done before this row; for example, 3 of 4 rows processed
                        ' gives CInt(100 * 3 / 4) = 75.
                        ActualizaEstado("Actualizando Foreign Key " & sName, CInt(100 * lActual / lTotal))

                        If Not r.Row.Table.Columns.Contains("Borrar_Si_Existe") Then
                            bOk = True
                        Else
                            bOk = Not CBool(r("Borrar_Si_Existe"))
                        End If

                        If bOk Then
                            ' Takes the first ScriptsVacia row of type 'F' with this name; when
                            ' none matches, the (0) index throws and the inner catch logs the
                            ' error for this key only.
                            sSQL = CType(ScriptsVacia.Select("xtype = 'F' and name = " & SQLString(sName))(0)("Script"), String)
                            pCnCliente.BeginTrans()
                            pCnCliente.ExecuteSqlWithError(sSQL)
                            pCnCliente.CommitTrans()
                        End If
                    End If
                    bOk = True
                Catch ex As Exception
                    ' The failure can come before BeginTrans, for example from a missing script,
                    ' so a rollback is attempted only while a transaction is open.
                    If pCnCliente.InTrans Then pCnCliente.RollbackTrans()
                    aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Foreign Key: " & sName, ex.Message, sSQL))
                End Try

                lActual += 1
                ' Written for every row, and False only when the inner catch ran.
                r("ActualizadorOK") = bOk

                ' Only in create mode, and unless the row is marked Borrar_Si_Existe (a view
                ' without that column marks none), store this foreign key's extended property
                ' scripts under "FKName.PropertyName". A repeated key makes Dictionary.Add throw,
                ' and the outer catch then stops every remaining row.
                If bOk AndAlso gModo = eModoEjecucion.eModoCrear AndAlso (Not r.Row.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(r("Borrar_Si_Existe"))) Then
                    Dim sTableName As String
                    Dim tableFK As ForeignKey
                    ' SMO reaches a foreign key through its table, so the parent table name is
                    ' read from the reference database first.
                    sTableName = CType(pCnVacia.Valor("SELECT OBJECT_NAME(parent_object_id) FROM sys.foreign_keys WHERE name = " & SQLString(sName)), String)
                    tableFK = pSMOVacia.Tables(sTableName).ForeignKeys(sName)
                    For Each ep As ExtendedProperty In tableFK.ExtendedProperties
                        Dim sClave As String = tableFK.Name & "." & ep.Name
                        Dim sScript As StringCollection = ep.Script(ScripterBD.Options)
                        pScriptsPropiedadesExtendidas.Add(sClave, sScript)
                    Next
                End If

            Next
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaFK:" & ex.Message)
            Else
                MsgBox("ActualizaFK:" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes each listed default on the client match the reference one. A default that differs is
    ''' unbound, dropped, recreated and rebound in one transaction; a default the client lacks is
    ''' created unless the row is marked NoCrear.
    ''' </summary>
    Private Sub ActualizaDefault(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim sScriptBD As StringCollection
        Dim sScriptVacia As StringCollection

        Dim bCollationOptionOrg As Boolean = ScripterBD.Options.NoCollation

        Dim lActual As Long = 0
        Dim lTotal As Long = 0
        Dim bOk As Boolean

        Try
            If aRows Is Nothing Then Exit Sub
            If aRows.Count <= 0 Then Exit Sub

            ' Both databases are scripted without collation clauses, so ComparaScripts compares
            ' the two sides on the same terms; the caller's setting is put back when the method
            ' ends.
            ScripterBD.Options.NoCollation = True

            Dim t As Type = New [Default]().GetType()

            ' Refreshing makes the collections reflect the current state of each database, and
            ' prefetching loads all defaults up front with the same options later used for
            ' scripting.
            pSMOCliente.Defaults.Refresh()
            pSMOVacia.Defaults.Refresh()

            pSMOCliente.PrefetchObjects(t, ScripterBD.Options)
            pSMOVacia.PrefetchObjects(t, ScripterBD.Options)

            lTotal = aRows.Count

            For Each r As DataRowView In aRows
                Dim sName As String = r("Name").ToString
                Dim dOBJ As [Default] = pSMOVacia.Defaults(sName)

                ActualizaEstado("Actualizando Default " & sName, CInt(100 * lActual / lTotal))

                bOk = True
                ' The reference script serves every branch below: the temporary copy, the
                ' replacement and the creation.
                sScriptVacia = dOBJ.Script(ScripterBD.Options)

                Try
                    ' Errors on pCnTmp are swallowed and never change bOk or add a message.
                    pCnTmp.ExecuteSqlWithError("IF EXISTS(SELECT * FROM sys.objects WHERE TYPE = 'D' and name=N" & SQLString(sName) & ") DROP DEFAULT [" & sName.Replace("]", "]]") & "]")
                Catch ex As Exception
                End Try

                Try
                    pCnTmp.ExecuteSqlWithError(sScriptVacia)
                Catch ex As Exception
                End Try

                ' Chooses between replacing a default that already exists on the client and
                ' creating a missing one.
                If VGetString(pCnCliente.Valor("Select name From sys.objects Where type='D' and name=N" & SQLString(sName))) <> "" Then
                    If Not CBool(r("NoActualizar")) Then
                        sScriptBD = pSMOCliente.Defaults(sName).Script(ScripterBD.Options)

                        ' Identical scripts run nothing, and the row still counts as OK.
                        If Not ComparaScripts(sScriptBD, sScriptVacia) Then
                            Try
                                pCnCliente.BeginTrans()

                                ' SQL Server refuses to drop a default that is still bound, so the
                                ' alias types and then the columns using it are collected and
                                ' unbound first.
                                Dim tCampos As DataTable = pCnCliente.DataTable("select name as Campo  from sys.types where default_object_id =object_id(" & SQLString(sName) & ")")

                                For Each rCampos As DataRow In tCampos.Rows
                                    pCnCliente.ExecuteSqlWithError("EXEC sp_unbindefault N" & SQLString(rCampos("Campo")))
                                Next

                                ' Columns are named "Table.Column", the form sp_unbindefault and
                                ' sp_bindefault take for columns; no schema prefix is added.
                                Dim tCampos2 As DataTable = pCnCliente.DataTable("select OBJECT_NAME(object_id) + '.' + name as Campo from sys.columns where default_object_id = object_id(" & SQLString(sName) & ")")

                                For Each rCampos As DataRow In tCampos2.Rows
                                    pCnCliente.ExecuteSqlWithError("EXEC sp_unbindefault N" & SQLString(rCampos("Campo")))
                                Next

                                pCnCliente.ExecuteSqlWithError("DROP DEFAULT [" & sName.Replace("]", "]]") & "]")

                                pCnCliente.ExecuteSqlWithError(sScriptVacia)

                                ' The same lists bind the recreated default back, columns first,
                                ' then types.
                                For Each rCampos As DataRow In tCampos2.Rows
                                    pCnCliente.ExecuteSqlWithError("EXEC sp_bindefault N" & SQLString(sName) & " , N" & SQLString(rCampos("Campo")))
                                Next

                                For Each rCampos As DataRow In tCampos.Rows
                                    pCnCliente.ExecuteSqlWithError("EXEC sp_bindefault N" & SQLString(sName) & " , N" & SQLString(rCampos("Campo")))
                                Next

                                pCnCliente.CommitTrans()
                            Catch ex As Exception
                                pCnCliente.RollbackTrans()
                                aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Default: " & sName, ex.Message, Unir(sScriptVacia, "")))
                                bOk = False
                            End Try

                        End If
                    End If
                Else
                    ' A default missing from the client is created outside any transaction, unless
                    ' the row is marked NoCrear.
                    If Not r("NoCrear") Then
                        Try
                            pCnCliente.ExecuteSqlWithError(sScriptVacia)
                        Catch ex As Exception
                            aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Default: " & sName, ex.Message, Unir(sScriptVacia, "")))
                            bOk = False
                        End Try
                    End If
                End If

                ' Only ever sets True, so a failed row keeps whatever value it had.
                If bOk Then r("ActualizadorOK") = True

                lActual += 1

                ' Extended properties are read from the reference default, whatever the outcome of
                ' this row or its NoActualizar and NoCrear marks.
                If gModo = eModoEjecucion.eModoCrear Then
                    For Each ep As ExtendedProperty In dOBJ.ExtendedProperties
                        Dim sClave As String = dOBJ.Name & "." & ep.Name
                        Dim sScript As StringCollection = ep.Script(ScripterBD.Options)
                        pScriptsPropiedadesExtendidas.Add(sClave, sScript)
                    Next
                End If

            Next
        Catch ex As Exception
            If pModoConsola Then
                ScripterBD.Options.NoCollation = bCollationOptionOrg
                Throw New Exception("Actualizador.ActualizaDefault:" & ex.Message)
            Else
                MsgBox("ActualizaDefault:" & ex.Message)
            End If
        End Try

        ' This restore runs after the catch. In console mode the catch restores it before the
        ' rethrow.
        ScripterBD.Options.NoCollation = bCollationOptionOrg
    End Sub

    ''' <summary>
    ''' Runs, on the client, each extended property script collected by ActualizaFK and
    ''' ActualizaDefault under its "Object.Property" key. A failing entry is logged and the rest
    ''' still run.
    ''' </summary>
    Private Sub ActualizaPropiedadesExtendidas(ByRef aMensajes As Collection)
        Dim i As Long = 0, lTotal As Long = 0

        Try
            lTotal = pScriptsPropiedadesExtendidas.Count

            For Each kv As KeyValuePair(Of String, StringCollection) In pScriptsPropiedadesExtendidas
                ' An empty dictionary never enters the loop, so the zero lTotal is never divided
                ' by.
                ActualizaEstado("Actualizando Propiedad extendida " & kv.Key, CInt(100 * i / lTotal))
                Try
                    pCnCliente.ExecuteSqlWithError(Unir(kv.Value, ""))
                Catch ex As Exception
                    aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Propiedad Extendida: " & kv.Key, ex.Message, Unir(kv.Value, "")))
                End Try
                i += 1
            Next
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaPropiedadesExtendidas:" & ex.Message)
            Else
                MsgBox("ActualizaPropiedadesExtendidas:" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when both scripts have the same number of lines and each pair of lines is
    ''' equal; a single Nothing side returns False.
    ''' </summary>
    Private Function ComparaScripts(ByVal aScriptA As StringCollection, ByVal aScriptB As StringCollection) As Boolean
        Try
            If (aScriptA Is Nothing And Not (aScriptB Is Nothing)) Then Return False
            If (Not (aScriptA Is Nothing) And (aScriptB Is Nothing)) Then Return False
            If aScriptA.Count <> aScriptB.Count Then Return False

            ' Lines are compared by position, so {"A","B"} against {"B","A"} returns False even
            ' though they hold the same text.
            For i As Long = 0 To aScriptA.Count - 1
                If aScriptA(i) <> aScriptB(i) Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ComparaScripts:" & ex.Message)
            Else
                MsgBox("ComparaScripts:" & ex.Message)
            End If
        End Try
    End Function


End Class
