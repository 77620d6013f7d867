' Recreates triggers, user-defined functions and views in a client database from scripts taken
' from a reference database, with one method per object kind. Each method walks the rows of a
' difference view and looks up the object's script by name. The row's NoActualizar, NoCrear and
' Borrar_Si_Existe flags decide whether the object is dropped and rerun. The drop, the SET options
' and the script then run in one transaction on pCnCliente. A failure on one object is added to
' the shared message collection and the loop moves on, while the row's ActualizadorOK column
' records the outcome. In create mode each method also scripts the object's extended properties
' from the reference database through SMO into pScriptsPropiedadesExtendidas, which these methods
' share.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class Actualizador


    ''' <summary>
    ''' Handles trigger rows. A trigger found in the reference scripts is dropped and recreated
    ''' unless NoActualizar is set and it already exists in the client, or it is absent and NoCrear
    ''' is set. Triggers not in the reference list are only marked done. Unlike the other two
    ''' methods, ActualizadorOK is left untouched when recreation fails, and extended properties are
    ''' collected whether or not it succeeded.
    ''' </summary>
    Private Sub ActualizaTrigger(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim mNRegistros As Long = 0
        Dim mNRegistrosTotales As Long = 0
        Try

            ' An empty or missing view skips all work, which also keeps the progress percentage
            ' below from dividing by zero.
            If aRows IsNot Nothing AndAlso aRows.Count > 0 Then
                mNRegistrosTotales = aRows.Count
                ActualizaEstado("Obteniendo diferencias Triggers", 0)
                ' TR is the sys.objects type code for triggers; the returned table is searched by
                ' its Objeto column and supplies the Script column.
                Dim mTableT As DataTable = DameObjetosVacia("TR")
                For Each mRow As DataRowView In aRows
                    Dim mName As String = mRow("Name").ToString
                    ' Progress is the share of rows already finished: with 12 rows, the fourth row
                    ' (three done) reports CInt(100 * 3 / 12) = 25.
                    ActualizaEstado("Actualizando Trigger " & mName, CInt(100 * mNRegistros / mNRegistrosTotales))
                    ' A name missing from the reference list falls to the final Else and is only
                    ' marked as done.
                    If mTableT.Select("Objeto = " & Util.SQLString(mName)).Length > 0 Then
                        'debemos ver si lo actualizamos o no
                        Dim mActualizar As Boolean
                        ' With NoActualizar off the trigger is always recreated. With it on, a
                        ' trigger that exists in the client is kept, a missing one is skipped when
                        ' NoCrear is on, and otherwise it is created. Example: NoActualizar on,
                        ' NoCrear off and the trigger absent from the client gives mActualizar =
                        ' True.
                        If CBool(mRow("NoActualizar")) Then
                            Dim mTableQuery As DataTable = pCnCliente.DataTable("SELECT OBJECT_ID(" & Util.SQLString(mName) & ") Id")
                            ' OBJECT_ID yields NULL for an unknown name, so IsBlank guards the
                            ' numeric comparison; a positive id is what counts as existing.
                            If mTableQuery IsNot Nothing AndAlso mTableQuery.Rows.Count = 1 AndAlso Not Util.IsBlank(mTableQuery.Rows(0)("Id")) AndAlso mTableQuery.Rows(0)("Id") > 0 Then
                                'existe, no tocamos
                                mActualizar = False
                            ElseIf CBool(mRow("NoCrear")) Then
                                'no existe , pero tiene que borrarse
                                mActualizar = False
                            Else
                                mActualizar = True
                            End If
                        Else
                            mActualizar = True
                        End If
                        If mActualizar Then
                            'recreamos
                            Dim mSetAnsiNulls As String = ""
                            Dim mSetQuotedIdentifier As String = ""
                            ' SQL Server stores ANSI_NULLS and QUOTED_IDENTIFIER with each module
                            ' when it is created, so both are set from the difference row before
                            ' the script runs; a row without the column gets OFF.
                            If mRow.DataView.Table.Columns.Contains("AnsiNulls") Then
                                If mRow("AnsiNulls") Then
                                    mSetAnsiNulls = "SET ANSI_NULLS ON;"
                                Else
                                    mSetAnsiNulls = "SET ANSI_NULLS OFF;"
                                End If
                            Else
                                mSetAnsiNulls = "SET ANSI_NULLS OFF;"
                            End If
                            If mRow.DataView.Table.Columns.Contains("QuotedIdentifier") Then
                                If mRow("QuotedIdentifier") Then
                                    mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER ON;"
                                Else
                                    mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                                End If
                            Else
                                mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                            End If
                            ' The same filter matched above, so at least one row is returned; the
                            ' first match supplies the script.
                            Dim mSql As String = mTableT.Select("Objeto = " & Util.SQLString(mName))(0)("Script")
                            Try
                                ' Drop and create share one transaction, so a failing script rolls
                                ' the drop back and the client keeps its previous trigger.
                                pCnCliente.BeginTrans()
                                ' Closing brackets in the name are doubled so it stays one quoted
                                ' identifier: a]b becomes [dbo].[a]]b]. Both the existence test
                                ' and the drop use schema dbo.
                                pCnCliente.ExecuteSqlWithError("if exists (select Name from sys.objects where object_id=object_id(N" & Util.SQLString("[dbo].[" & mName.Replace("]", "]]") & "]") & ")) BEGIN DROP TRIGGER [dbo].[" & mName.Replace("]", "]]") & "] END ")
                                pCnCliente.ExecuteSqlWithError(mSetAnsiNulls)
                                pCnCliente.ExecuteSqlWithError(mSetQuotedIdentifier)
                                pCnCliente.ExecuteSqlWithError(mSql)
                                ' After the script, the session options are set back to the
                                ' reference database's settings, read through SMO, so later
                                ' statements on this connection do not run under the per-object
                                ' values.
                                pCnCliente.ExecuteSqlWithError("SET QUOTED_IDENTIFIER " & If(pSMO.Databases(pBBDDVacia).QuotedIdentifiersEnabled, "ON", "OFF"))
                                pCnCliente.ExecuteSqlWithError("SET ANSI_NULLS " & If(pSMO.Databases(pBBDDVacia).AnsiNullsEnabled, "ON", "OFF"))
                                pCnCliente.CommitTrans()
                                mRow("ActualizadorOK") = True
                            Catch ex As Exception
                                ' The error is logged with the script text and the loop continues
                                ' with the next trigger; ActualizadorOK keeps whatever value it
                                ' had for this row.
                                If pCnCliente.InTrans Then pCnCliente.RollbackTrans()
                                aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Trigger: " & mName, ex.Message, mSql))
                            End Try
                        Else
                            mRow("ActualizadorOK") = True
                        End If
                    Else
                        'el objeto ya existe
                        'se deja como esta, al actualizar el script cambiara
                        mRow("ActualizadorOK") = True
                    End If
                    'si estamos en modo actualizador actualizamos los extendedproperties
                    If gModo = eModoEjecucion.eModoCrear AndAlso (Not mRow.Row.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(mRow("Borrar_Si_Existe"))) Then
                        ' SMO reaches triggers through their parent table, so the table name is
                        ' read from the reference database. This runs even when the trigger was
                        ' kept, not recreated. A trigger missing from the reference database
                        ' has no parent table there and nothing to collect.
                        Dim mTablaPadre As String = pCnVacia.Valor(String.Format("SELECT OBJECT_NAME(parent_id) FROM sys.triggers WHERE name={0}", Util.SQLString(mName)))
                        If mTablaPadre IsNot Nothing Then
                            Dim mSmoTrigger As Trigger = pSMOVacia.Tables(mTablaPadre).Triggers(mName)
                            For Each mEP As ExtendedProperty In mSmoTrigger.ExtendedProperties
                                ' Each property is stored under objectName.propertyName, with the
                                ' script lines SMO produces using the shared ScripterBD options.
                                Dim mKey As String = mSmoTrigger.Name & "." & mEP.Name
                                Dim mValue As System.Collections.Specialized.StringCollection = mEP.Script(ScripterBD.Options)
                                pScriptsPropiedadesExtendidas.Add(mKey, mValue)
                            Next
                        End If
                    End If
                    ' Counted after all work for the row, so the next progress report includes it.
                    mNRegistros += 1
                Next
            End If
        Catch ex As Exception
            ' Any exception outside the per-object Try ends the whole pass. In console mode it is
            ' rethrown with the method name as a prefix; otherwise it is shown in a message box
            ' and the method returns.
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaTrigger:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Actualizador.ActualizaTrigger")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Handles scalar and table-valued functions with the trigger logic, but existence in the
    ''' client is checked by name and type. With Borrar_Si_Existe, or when the client holds the name
    ''' under another type, the client's current definition may be saved to
    ''' zActualizador_Scripts_Clientes before anything is replaced. ActualizadorOK and extended
    ''' properties are set only when mActualizado ends True.
    ''' </summary>
    Private Sub ActualizaFunction(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim mNRegistros As Long = 0
        Dim mNRegistrosTotales As Long = 0
        Try
            If aRows IsNot Nothing AndAlso aRows.Count > 0 Then
                mNRegistrosTotales = aRows.Count
                ActualizaEstado("Obteniendo diferencias Funciones", 0)
                ' TF, IF and FN are the sys.objects codes for table-valued, inline table-valued
                ' and scalar functions; each reference row also carries its type.
                Dim mTableT As DataTable = DameObjetosVacia("TF,IF,FN")
                For Each mRow As DataRowView In aRows
                    Dim mName As String = mRow("Name").ToString
                    Dim mActualizado As Boolean = False
                    ActualizaEstado("Actualizando Función " & mName, CInt(100 * mNRegistros / mNRegistrosTotales))
                    If mTableT.Select("Objeto = " & Util.SQLString(mName)).Length > 0 Then
                        'debemos ver si lo actualizamos o no
                        Dim mActualizar As Boolean
                        Dim mDRTabla As DataRow = mTableT.Select("Objeto = " & Util.SQLString(mName))(0)
                        ' Because the match uses type as well as name, a client object with the
                        ' same name but another type counts as absent here.
                        Dim mTableQuery As DataTable = pCnCliente.DataTable("SELECT object_id Id FROM sys.objects WHERE name = " & Util.SQLString(mName) & " AND type = " & Util.SQLString(mDRTabla("type")))
                        mActualizar = True
                        ' With NoActualizar set, nothing is recreated unless the function is
                        ' missing from the client under the expected type.
                        If CBool(mRow("NoActualizar")) Then
                            mActualizar = False
                            ' With Borrar_Si_Existe the function is never recreated, but a client
                            ' definition that differs from the copy in Actualizador_Objetos is
                            ' saved first.
                            If mRow.Row.Table.Columns.Contains("Borrar_Si_Existe") AndAlso CBool(mRow("Borrar_Si_Existe")) Then

                                ' Every kind of line break becomes one space before the
                                ' case-insensitive comparison, so "a" CRLF "b" and "a" LF "b" both
                                ' become "a b" and line endings alone do not count as a change.
                                Dim mDef1 As Object = pCnCliente.Valor("SELECT definition FROM sys.sql_modules WHERE object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")
                                If mDef1 IsNot Nothing Then
                                    mDef1 = mDef1.ToString.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                End If
                                ' Actualizador_Objetos is joined to sys.objects by name and type.
                                ' When that table is absent, the batch returns no row and no copy
                                ' is saved. Both sides of the join are cast to pCollateBD so that
                                ' differing collations do not break the comparison.
                                Dim mDef2 As Object = pCnCliente.Valor("IF OBJECT_ID('Actualizador_Objetos') IS NOT NULL SELECT script FROM actualizador_objetos AO INNER JOIN sys.objects SO ON AO.name COLLATE " & pCollateBD & " = so.name COLLATE " & pCollateBD & " AND AO.xtype COLLATE " & pCollateBD & " = SO.type COLLATE " & pCollateBD & " WHERE so.object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")
                                If mDef2 IsNot Nothing Then
                                    mDef2 = mDef2.ToString.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                End If
                                ' A copy is made only when both definitions are present and
                                ' differ.
                                If mDef1 IsNot Nothing AndAlso mDef2 IsNot Nothing Then
                                    If String.Compare(mDef1, mDef2, True) <> 0 Then
                                        ' No son iguales
                                        ' Sacar script
                                        mDef1 = pCnCliente.Valor("SELECT definition FROM sys.sql_modules WHERE object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")

                                        ' mDef1 was re-read just above, so the saved text keeps
                                        ' its original line breaks. The row is inserted only if
                                        ' none has the same Notas text, so reruns add no
                                        ' duplicates. IdScript and Orden are the current maxima
                                        ' plus one, and on an empty table both start at 1.
                                        ' Ejecutar is 0 here, against 1 in the type-change branch
                                        ' below.
                                        Dim mSql As String = " IF NOT EXISTS(SELECT IdScript FROM zActualizador_Scripts_Clientes WHERE Notas=" & Util.SQLString("Creado por el Actualizador [" & mRow("xtype").ToString & "." & mName & "]") & ") INSERT INTO zActualizador_Scripts_Clientes (IdScript, CodigoScript, Ejecutar, Notas, Orden, Actualizador)  SELECT ISNULL(MAX(IdScript),0)+1 as mIdScript,N" & Util.SQLString(mDef1) & ",0," & Util.SQLString("Creado por el Actualizador [" & mRow("xType").ToString & "." & mName & "]") & ", ISNULL(MAX(Orden),0)+1 as mOrden,1 FROM zActualizador_Scripts_Clientes "
                                        pCnCliente.ExecuteSqlWithError(mSql)

                                    End If
                                End If


                            Else
                                ' If a function of the same type already exists in the client, it
                                ' is kept. Otherwise it will be recreated, after checking whether
                                ' an object of that name with a different type needs saving.
                                If mTableQuery IsNot Nothing AndAlso mTableQuery.Rows.Count = 1 AndAlso Not Util.IsBlank(mTableQuery.Rows(0)("Id")) AndAlso mTableQuery.Rows(0)("Id") > 0 Then
                                    'existe, no tocamos
                                    mActualizar = False
                                Else
                                    mActualizar = True

                                    Dim mDef1 As Object = pCnCliente.Valor("SELECT definition FROM sys.sql_modules WHERE object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")
                                    Dim mDef2 As Object = pCnCliente.Valor("IF OBJECT_ID('Actualizador_Objetos') IS NOT NULL SELECT script FROM actualizador_objetos AO INNER JOIN sys.objects SO ON AO.name COLLATE " & pCollateBD & " = so.name COLLATE " & pCollateBD & " AND AO.xtype COLLATE " & pCollateBD & " = SO.type COLLATE " & pCollateBD & " WHERE so.object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")

                                    ' This is the client's current type for the name. It differs
                                    ' from the row's xtype when, for example, a scalar function
                                    ' (FN) is being replaced by a table-valued one (TF).
                                    Dim mTipoObjetoActual As Object = pCnCliente.Valor("SELECT type FROM sys.objects WHERE object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")


                                    If mDef1 IsNot Nothing Then
                                        mDef1 = mDef1.ToString.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                    End If
                                    If mDef2 IsNot Nothing Then
                                        mDef2 = mDef2.ToString.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                    End If
                                    ' A copy is saved only when the client holds the name under
                                    ' another type and its definition differs from the stored
                                    ' script; with no Actualizador_Objetos entry, nothing is
                                    ' saved.
                                    If (mDef1 IsNot Nothing) AndAlso (mDef2 IsNot Nothing) AndAlso (mTipoObjetoActual IsNot Nothing) AndAlso (String.Compare(mTipoObjetoActual, mRow("xtype")) <> 0) AndAlso (String.Compare(mDef1, mDef2, True) <> 0) Then
                                        ' Son distintas
                                        mDef1 = pCnCliente.Valor("SELECT definition FROM sys.sql_modules WHERE object_id=OBJECT_ID(N" & Util.SQLString(mName) & ")")

                                        ' Same insert as in the Borrar_Si_Existe branch, but Notas
                                        ' names the client's current type and Ejecutar is 1.
                                        Dim mSql As String = " IF NOT EXISTS(SELECT IdScript FROM zActualizador_Scripts_Clientes WHERE Notas=" & Util.SQLString("Creado por el Actualizador [" & mTipoObjetoActual.ToString() & "." & mName & "]") & ") INSERT INTO zActualizador_Scripts_Clientes (IdScript, CodigoScript, Ejecutar, Notas, Orden, Actualizador)  SELECT ISNULL(MAX(IdScript),0)+1 as mIdScript,N" & Util.SQLString(mDef1) & ",1," & Util.SQLString("Creado por el Actualizador [" & mTipoObjetoActual.ToString() & "." & mName & "]") & ", ISNULL(MAX(Orden),0)+1 as mOrden,1 FROM zActualizador_Scripts_Clientes "
                                        pCnCliente.ExecuteSqlWithError(mSql)

                                    End If
                                End If
                            End If
                        ElseIf mRow.Row.Table.Columns.Contains("Borrar_Si_Existe") AndAlso CBool(mRow("Borrar_Si_Existe")) Then

                            ' Borrar_Si_Existe without NoActualizar means no recreation, and
                            ' mActualizado becomes True through the Else further down.
                            mActualizar = False
                        Else
                            ' With NoActualizar off, NoCrear on its own prevents recreation
                            ' whether or not the function exists in the client.
                            If CBool(mRow("NoCrear")) Then
                                'no existe , pero tiene que borrarse
                                mActualizar = False
                            Else
                                mActualizar = True
                            End If
                        End If
                        If mActualizar Then
                            'recreamos
                            Dim mSetAnsiNulls As String = ""
                            Dim mSetQuotedIdentifier As String = ""
                            If mRow.DataView.Table.Columns.Contains("AnsiNulls") Then
                                If mRow("AnsiNulls") Then
                                    mSetAnsiNulls = "SET ANSI_NULLS ON;"
                                Else
                                    mSetAnsiNulls = "SET ANSI_NULLS OFF;"
                                End If
                            Else
                                mSetAnsiNulls = "SET ANSI_NULLS OFF;"
                            End If
                            If mRow.DataView.Table.Columns.Contains("QuotedIdentifier") Then
                                If mRow("QuotedIdentifier") Then
                                    mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER ON;"
                                Else
                                    mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                                End If
                            Else
                                mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                            End If
                            ' ToString turns a DBNull script into an empty string, which the
                            ' length check below handles.
                            Dim mSql As String = mTableT.Select("Objeto = " & Util.SQLString(mName))(0)("Script").ToString
                            Try
                                pCnCliente.BeginTrans()
                                ' DROP FUNCTION applies to scalar and table-valued functions
                                ' alike, so a change from FN to TF drops the old definition in the
                                ' same step.
                                pCnCliente.ExecuteSqlWithError("if exists (select Name from sys.objects where object_id=object_id(N" & Util.SQLString("[dbo].[" & mName.Replace("]", "]]") & "]") & ")) BEGIN DROP FUNCTION [dbo].[" & mName.Replace("]", "]]") & "] END ")
                                pCnCliente.ExecuteSqlWithError(mSetAnsiNulls)
                                pCnCliente.ExecuteSqlWithError(mSetQuotedIdentifier)
                                ' With an empty script the existing function is dropped and
                                ' nothing is created, yet the row still counts as updated.
                                If mSql.Length > 0 Then
                                    pCnCliente.ExecuteSqlWithError(mSql)
                                End If
                                pCnCliente.ExecuteSqlWithError("SET QUOTED_IDENTIFIER " & If(pSMO.Databases(pBBDDVacia).QuotedIdentifiersEnabled, "ON", "OFF"))
                                pCnCliente.ExecuteSqlWithError("SET ANSI_NULLS " & If(pSMO.Databases(pBBDDVacia).AnsiNullsEnabled, "ON", "OFF"))
                                pCnCliente.CommitTrans()
                                mActualizado = True
                            Catch ex As Exception
                                ' mActualizado stays False, so ActualizadorOK is not written and
                                ' no extended properties are collected for this function.
                                If pCnCliente.InTrans Then pCnCliente.RollbackTrans()
                                aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Funcion: " & mName, ex.Message, mSql))
                            End Try
                        Else
                            mActualizado = True
                        End If
                    Else
                        'el objeto ya existe
                        'se deja como esta, al actualizar el script cambiara
                        mActualizado = True
                    End If
                    If mActualizado Then
                        mRow("ActualizadorOK") = True
                    End If
                    mNRegistros += 1
                    ' Extended properties are collected only for functions that were updated or
                    ' kept, and that the reference database holds.
                    If mActualizado AndAlso gModo = eModoEjecucion.eModoCrear AndAlso (Not mRow.Row.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(mRow("Borrar_Si_Existe"))) Then
                        Dim mSmoFunction As UserDefinedFunction = pSMOVacia.UserDefinedFunctions(mName)
                        If mSmoFunction IsNot Nothing Then
                            For Each mEP As ExtendedProperty In mSmoFunction.ExtendedProperties
                                ' Keys use the same objectName.propertyName form as for triggers.
                                Dim mKey As String = mSmoFunction.Name & "." & mEP.Name
                                Dim mValue As System.Collections.Specialized.StringCollection = mEP.Script(ScripterBD.Options)
                                pScriptsPropiedadesExtendidas.Add(mKey, mValue)
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaFunction:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Actualizador.ActualizaFunction")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Handles views with the same drop-and-recreate sequence. NoActualizar is the only flag
    ''' checked: an existing view is kept and a missing one is always created, since NoCrear is not
    ''' consulted. ActualizadorOK is written in every case, so a view that fails is marked False.
    ''' </summary>
    Private Sub ActualizaVista(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim mSql As String = ""
        Dim mNRegistros As Long = 0
        Dim mNRegistrosTotales As Long = 0
        Try
            If aRows IsNot Nothing AndAlso aRows.Count > 0 Then
                mNRegistrosTotales = aRows.Count
                ActualizaEstado("Obteniendo diferencias Vistas", 0)
                ' V is the sys.objects code for views.
                Dim mTableT As DataTable = DameObjetosVacia("V")
                For Each mRow As DataRowView In aRows
                    Dim mName As String = mRow("Name").ToString
                    Dim mActualizado As Boolean = False
                    ActualizaEstado("Actualizando Vista " & mName, CInt(100 * mNRegistros / mNRegistrosTotales))
                    If mTableT.Select("Objeto = " & Util.SQLString(mName)).Length > 0 Then
                        'debemos ver si lo actualizamos o no
                        Dim mActualizar As Boolean
                        If CBool(mRow("NoActualizar")) Then
                            Dim mTableQuery As DataTable = pCnCliente.DataTable("SELECT OBJECT_ID(" & Util.SQLString(mName) & ") Id")
                            ' As for triggers, a positive OBJECT_ID is what means the view already
                            ' exists in the client.
                            If mTableQuery IsNot Nothing AndAlso mTableQuery.Rows.Count = 1 AndAlso Not Util.IsBlank(mTableQuery.Rows(0)("Id")) AndAlso mTableQuery.Rows(0)("Id") > 0 Then
                                'existe, no tocamos
                                mActualizar = False
                            Else
                                mActualizar = True
                            End If
                        Else
                            mActualizar = True
                        End If
                        If mActualizar Then
                            'recreamos
                            Dim mSetAnsiNulls As String = ""
                            Dim mSetQuotedIdentifier As String = ""
                            If mRow.DataView.Table.Columns.Contains("AnsiNulls") Then
                                If mRow("AnsiNulls") Then
                                    mSetAnsiNulls = "SET ANSI_NULLS ON;"
                                Else
                                    mSetAnsiNulls = "SET ANSI_NULLS OFF;"
                                End If
                            Else
                                mSetAnsiNulls = "SET ANSI_NULLS OFF;"
                            End If
                            If mRow.DataView.Table.Columns.Contains("QuotedIdentifier") Then
                                If mRow("QuotedIdentifier") Then
                                    mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER ON;"
                                Else
                                    mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                                End If
                            Else
                                mSetQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                            End If
                            ' The script is kept in mSql so the error message carries its
                            ' text.
                            mSql = mTableT.Select("Objeto = " & Util.SQLString(mName))(0)("Script")
                            Try
                                pCnCliente.BeginTrans()
                                ' The existence test here filters by type 'V' and unqualified
                                ' name, so only a view of that name is dropped.
                                pCnCliente.ExecuteSqlWithError("if exists (select Name from sys.objects where type = 'V' and name = N" & Util.SQLString(mName) & ") BEGIN DROP VIEW [dbo].[" & mName.Replace("]", "]]") & "] END ")
                                pCnCliente.ExecuteSqlWithError(mSetAnsiNulls)
                                pCnCliente.ExecuteSqlWithError(mSetQuotedIdentifier)
                                pCnCliente.ExecuteSqlWithError(mSql)
                                pCnCliente.ExecuteSqlWithError("SET QUOTED_IDENTIFIER " & If(pSMO.Databases(pBBDDVacia).QuotedIdentifiersEnabled, "ON", "OFF"))
                                pCnCliente.ExecuteSqlWithError("SET ANSI_NULLS " & If(pSMO.Databases(pBBDDVacia).AnsiNullsEnabled, "ON", "OFF"))
                                pCnCliente.CommitTrans()
                                mActualizado = True
                            Catch ex As Exception
                                ' The failure is logged and mActualizado stays False, which the
                                ' assignment after the If then writes to ActualizadorOK.
                                If pCnCliente.InTrans Then pCnCliente.RollbackTrans()
                                aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Vista:  " & mName, ex.Message, mSql))
                            End Try
                        Else
                            mActualizado = True
                        End If
                    Else
                        'el objeto ya existe
                        'se deja como esta, al actualizar el script cambiara
                        'sabemos que existe y es valido
                        mActualizado = True
                    End If
                    mRow("ActualizadorOK") = mActualizado
                    'si estamos en modo actualizador actualizamos los extendedproperties
                    If mActualizado AndAlso gModo = eModoEjecucion.eModoCrear AndAlso (Not mRow.Row.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(mRow("Borrar_Si_Existe"))) Then
                        Dim mSmoView As View = pSMOVacia.Views(mName)
                        ' A view missing from the reference database has nothing to collect.
                        If mSmoView IsNot Nothing Then
                            ' Same key form and SMO script options as for triggers and functions.
                            For Each mEP As ExtendedProperty In mSmoView.ExtendedProperties
                                Dim mKey As String = mSmoView.Name & "." & mEP.Name
                                Dim mValue As System.Collections.Specialized.StringCollection = mEP.Script(ScripterBD.Options)
                                pScriptsPropiedadesExtendidas.Add(mKey, mValue)
                            Next
                        End If
                    End If
                    mNRegistros += 1
                Next
            End If
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaVista:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Actualizador.ActualizaVista")
            End If
        End Try
    End Sub

End Class
