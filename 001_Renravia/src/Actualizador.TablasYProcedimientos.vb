' Brings a client SQL Server database's tables and stored procedures in line with a reference
' database, driven by DataView rows that name each object and carry per-object flags. For tables
' whose structure differs, ActualizaTabla copies the existing client rows into a temporary
' database, runs the reference script inside a client transaction, copies the rows back and
' compares row counts. In update mode it then fills, replaces, updates, appends or deletes data
' from the reference database or from a translated copy. ActualizaStoredProcedure drops and
' recreates procedures under the ANSI_NULLS and QUOTED_IDENTIFIER values recorded for each row.
' Both report progress through ActualizaEstado, add errors as Mensaje entries to the caller's
' collection, set ActualizadorOK on finished rows and, in create mode, gather extended-property
' scripts from the reference database through the shared connections and SMO objects.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class Actualizador

    ''' <summary>
    ''' Processes the rows in view order. An exception that escapes the per-table Try blocks reaches
    ''' the outer Catch, which rolls back any open client transaction and ends the loop, so later
    ''' tables in the view are not processed.
    ''' </summary>
    Public Sub ActualizaTabla(ByVal aRows As DataView, ByRef aMensajes As Collection)
        ' True when the insert-select must wrap itself in IDENTITY_INSERT because an identity
        ' column's values are copied across rather than generated.
        Dim vTieneId As Boolean

        ' Passed to DimePk and used as the client-side column tested for Null in the append and
        ' delete joins; reset to empty for each rebuilt table.
        Dim vCamposDelete As String = ""
        ' Comma-separated target column list; the data-sync steps later reuse and overwrite it.
        Dim vCamposUpdate As String = ""
        ' Source expressions that match vCamposUpdate position by position.
        Dim vCamposJoin As String = ""

        Dim vSql As String
        Dim vTablaTmp As DataTable
        Dim vSqlCrear As String = ""

        Dim vTablaVacio As DataTable
        Dim vTotalBBDDOrigen As Long
        Dim vTotalBBDDDestino As Long
        Dim vOk As Boolean
        Dim vContador As Long = 0
        Dim vTotal As Long = 0

        Dim vIdioma As Integer
        Dim vRst As DataTable

        Try
            ' Language id for TraduceTabla; stays 0 unless the configuration query returns exactly
            ' one IDIOMA_BBDD row.
            vIdioma = 0
            vRst = pCnCliente.DataTable("select Valor from Lornevan_Configuracion where Parametro = 'IDIOMA_BBDD'")
            If Not vRst Is Nothing AndAlso vRst.Rows.Count = 1 Then
                vIdioma = vRst.Rows(0).Item("Valor")
            End If

            If Not aRows Is Nothing AndAlso aRows.Count > 0 Then
                vTotal = aRows.Count
                ActualizaEstado("Obteniendo diferencias Tablas", 0)

                ' Each row's Tabla column names a table whose structure differs between the
                ' reference and client databases. Only those tables are rebuilt below.
                vTablaVacio = pCnVacia.DataTable("zActualizadorTablas " & SQLString(pBBDDCliente))

                For Each vRow As DataRowView In aRows
                    Dim vNombre As String = vRow("Name").ToString()
                    ' Percent done before this table: with 12 rows and 3 finished, 100*3/12 gives
                    ' 25.
                    ActualizaEstado("Actualizando Tabla " & vNombre, CInt(100 * vContador / vTotal))
                    ' Reset for each table, so a table that needs no work still ends up marked
                    ' ActualizadorOK.
                    vOk = True

                    ' A non-blank object_id means the user table already exists on the client, so
                    ' it may be rebuilt. Otherwise the Else branch creates it.
                    If (VGetString(pCnCliente.Valor("Select object_id From sys.objects where type = 'U' and name=N" & SQLString(vNombre))) <> "") Then
                        ' NoActualizar is ignored in create mode.
                        If gModo = eModoEjecucion.eModoCrear Or Not vRow("NoActualizar") Then
                            If vTablaVacio.Select("Tabla = " & SQLString(vNombre)).Length > 0 Then

                                ' Takes the first reference script for this user table. If there
                                ' is no script, indexing the empty result throws, and the outer
                                ' Catch handles it.
                                vSqlCrear = ScriptsVacia.Select("xtype = 'U' and name = '" & vNombre & "'")(0).Item("Script")

                                ' Row count before the rebuild, compared with the count afterwards
                                ' to detect lost rows.
                                vTotalBBDDOrigen = pCnCliente.Valor("Select Count(1) Cnt From [" & vNombre & "]")

                                vCamposDelete = ""
                                vCamposUpdate = ""
                                vCamposJoin = ""

                                ' An empty table has nothing to preserve, so the column lists stay
                                ' empty and no data is copied in either direction.
                                If vTotalBBDDOrigen > 0 Then
                                    ' Removing the filegroup clauses creates the copy on the
                                    ' temporary database's default filegroup.
                                    vSql = vSqlCrear.Replace(" ON [PRIMARY]", "").Replace(" TEXTIMAGE_ON [PRIMARY]", "")
                                    pCnTmp.ExecuteSqlWithError(vSql)

                                    'Criterios para saber si se pueden mover campos identity
                                    vTieneId = False

                                    ' Runs in the temporary database, where the new definition now
                                    ' exists, and matches each new column by name to the client's
                                    ' current column under pCollateBD. Valor is the source
                                    ' expression. A column absent on the client takes its default
                                    ' definition or NULL. A NOT NULL column with a default, fed
                                    ' from a nullable client column, becomes isnull(old, default).
                                    ' Otherwise the client column is copied as is. Name is
                                    ' QUOTENAME output, so Nombre becomes [Nombre].
                                    vSql = String.Format("SELECT QUOTENAME(oc.name) name, oc.is_identity , dc.name as CampoOrigen, case when dc.name is null then case when od.definition is null then 'NULL' else od.definition end else case when oc.is_nullable=0 and od.definition is not null then case when dc.is_nullable=1 then 'isnull(' + QUOTENAME(dc.name) COLLATE database_default + ',' + od.definition  + ')' else quotename(dc.name) COLLATE database_default end else QUOTENAME(dc.name) COLLATE database_default end end Valor FROM sys.columns oc INNER JOIN sys.objects oo ON oc.Object_id = oo.Object_id LEFT JOIN sys.default_constraints od on oc.default_object_id = od.object_id INNER JOIN [{0}].sys.objects do on oo.name COLLATE {1} = do.name COLLATE {1} and oo.type COLLATE {1} = do.type COLLATE {1} LEFT JOIN [{0}].sys.columns dc on do.object_id = dc.object_id and oc.name COLLATE {1} = dc.name COLLATE {1} WHERE oo.type ='U' AND oo.NAME = {2}", pBBDDCliente, pCollateBD, SQLString(Replace(Replace(vNombre, "[", ""), "]", "")))
                                    vTablaTmp = pCnTmp.DataTable(vSql)
                                    If Not vTablaTmp Is Nothing AndAlso vTablaTmp.Rows.Count > 0 Then
                                        For Each vCampo As DataRow In vTablaTmp.Rows
                                            ' SQL Server allows only one identity column per
                                            ' table, so this branch sets vTieneId. A matched
                                            ' identity column keeps its values under
                                            ' IDENTITY_INSERT. A new identity column is left out
                                            ' of both lists, so the server numbers rows afresh.
                                            If vCampo!is_identity Then
                                                If Not IsBlank(vCampo!CampoOrigen) Then
                                                    vTieneId = True

                                                    vCamposUpdate = vCamposUpdate & vCampo.Item("Name").ToString() & ","
                                                    vCamposJoin = vCamposJoin & vCampo.Item("Valor").ToString() & ","
                                                Else
                                                    vTieneId = False
                                                End If
                                            Else
                                                vCamposUpdate = vCamposUpdate & vCampo.Item("Name").ToString() & ","
                                                vCamposJoin = vCamposJoin & vCampo.Item("Valor").ToString() & ","
                                            End If
                                        Next
                                    End If
                                    ' Drops the trailing comma from both lists: "[A],[B]," becomes
                                    ' "[A],[B]".
                                    If Len(vCamposUpdate) > 0 Then
                                        vCamposUpdate = Left(vCamposUpdate, Len(vCamposUpdate) - 1)
                                        vCamposJoin = Left(vCamposJoin, Len(vCamposJoin) - 1)

                                        ' IDENTITY_INSERT can be on for only one table per
                                        ' session, so it is switched on just around the insert and
                                        ' off again afterwards.
                                        Dim vColIns As New StringCollection()
                                        Try
                                            If vTieneId Then
                                                vColIns.Add("SET IDENTITY_INSERT " & vNombre & " ON ")
                                                vColIns.Add("Insert Into " & vNombre & " (" & vCamposUpdate & ") Select " & vCamposJoin & " From [" & pBBDDCliente & "].." & vNombre & " ")
                                                vColIns.Add("SET IDENTITY_INSERT " & vNombre & " OFF ")
                                            Else
                                                vColIns.Add("Insert Into " & vNombre & " (" & vCamposUpdate & ") Select " & vCamposJoin & " From [" & pBBDDCliente & "].." & vNombre & " ")
                                            End If
                                            pCnTmp.ExecuteSqlWithError(vColIns)
                                        Catch ex As Exception
                                            ' The failing statements are joined into the message
                                            ' detail.
                                            aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tabla: " & vNombre, ex.Message, Unir(vColIns, "")))

                                            vOk = False
                                            If vTieneId Then
                                                ' Turns the setting off after a failure so that the
                                                ' next table can enable it.
                                                pCnTmp.ExecuteSqlWithError("SET IDENTITY_INSERT " & vNombre & " OFF ")
                                            End If
                                        End Try
                                    End If
                                End If

                                ' The client-side rebuild is attempted only after the copy into
                                ' the temporary database has succeeded.
                                If vOk Then
                                    Try
                                        pCnCliente.BeginTrans()

                                        ' Splitting on both CRLF and LF handles either line ending
                                        ' in the script.
                                        Dim vLineas As String() = vSqlCrear.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)

                                        ' Groups lines into statements: a line starting with
                                        ' CREATE opens a new statement, and any other line joins
                                        ' the last one. The lines "CREATE TABLE T (", " A int)"
                                        ' and "CREATE INDEX I ON T(A)" give two statements. The
                                        ' initial empty entry gathers any lines before the first
                                        ' CREATE, and blank groups are filtered out.
                                        Dim vSentencias = vLineas.Aggregate(New List(Of String) From {""}, Function(acc, line)
                                                                                                                If line.TrimStart.StartsWith("CREATE") Then
                                                                                                                    acc.Add(line)
                                                                                                                Else
                                                                                                                    acc(acc.Count - 1) += If(acc(acc.Count - 1).Length > 0, vbCrLf, "") & line
                                                                                                                End If
                                                                                                                Return acc
                                                                                                            End Function).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()

                                        ' Each statement runs as its own batch inside the client
                                        ' transaction.
                                        For Each vSentencia As String In vSentencias
                                            pCnCliente.ExecuteSqlWithError(vSentencia)
                                        Next

                                        ' Puts the saved rows back from the temporary copy, using
                                        ' the same column lists built above.
                                        If Len(vCamposUpdate) > 0 Then
                                            If vTieneId Then
                                                pCnCliente.ExecuteSqlWithError("SET IDENTITY_INSERT " & vNombre & " ON ")
                                                pCnCliente.ExecuteSqlWithError("Insert Into " & vNombre & " (" & vCamposUpdate & ") Select " & vCamposJoin & " From [" & pBBDDTmp & "].." & vNombre & " ")
                                                pCnCliente.ExecuteSqlWithError("SET IDENTITY_INSERT " & vNombre & " OFF ")
                                            Else
                                                pCnCliente.ExecuteSqlWithError("Insert Into " & vNombre & " (" & vCamposUpdate & ") Select " & vCamposJoin & " From [" & pBBDDTmp & "].." & vNombre & " ")
                                            End If
                                        End If

                                        pCnCliente.CommitTrans()

                                        ' The temporary copy is dropped only after a successful
                                        ' commit. If an earlier step fails, the copy remains in
                                        ' the temporary database.
                                        pCnTmp.ExecuteSqlWithError("IF (Select count(*) FROM Sys.Tables WHERE Name=N'" & vNombre & "')>0 BEGIN " & vbNewLine &
                                        "DROP TABLE " & vNombre & " " & vbNewLine &
                                    "END")
                                    Catch ex As Exception
                                        ' Undoes the script statements and any restored rows
                                        ' together.
                                        If pCnCliente.InTrans Then pCnCliente.RollbackTrans()

                                        aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tabla: " & vNombre, ex.Message, vSqlCrear))
                                        vOk = False
                                    End Try

                                    ' Runs whether or not the rebuild succeeded. After a rollback
                                    ' the original rows remain, so the counts match and only the
                                    ' earlier error is reported.
                                    vTotalBBDDDestino = pCnCliente.Valor("Select Count(*) Cnt From [" & vNombre & "]")

                                    ' With 120 rows before and 118 after, the message cites both
                                    ' numbers.
                                    If vTotalBBDDOrigen <> vTotalBBDDDestino Then
                                        aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tabla: " & vNombre, "Hubo un error al actualizar el contenido. Deberian haberse actualizado " & vTotalBBDDOrigen & " registros y lo hicieron " & vTotalBBDDDestino, ""))
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A table missing on the client is created unless NoCrear is set.
                        If Not vRow.Item("NoCrear") Then
                            Dim vBorrarSiExiste As Boolean = True

                            ' A true Borrar_Si_Existe value skips creation. Without that column,
                            ' creation always proceeds.
                            If vRow.Row.Table.Columns.Contains("Borrar_Si_Existe") AndAlso vRow.Item("Borrar_Si_Existe") Then
                                vBorrarSiExiste = False
                            End If

                            If vBorrarSiExiste Then

                                Try
                                    ' Here the whole script runs as one batch, without a
                                    ' transaction, unlike the split statements of the rebuild
                                    ' path.
                                    vSqlCrear = ScriptsVacia.Select("xtype = 'U' and name = '" & vNombre & "'")(0).Item("Script")

                                    pCnCliente.ExecuteSqlWithError(vSqlCrear)

                                Catch ex As Exception
                                    aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tabla: " & vNombre, ex.Message, vSqlCrear))
                                    vOk = False
                                End Try
                            End If
                        End If
                    End If

                    ' Data sync runs only in update mode, for rows with at least one data flag,
                    ' after the structure step succeeded. It never runs for rows marked NoCrear or
                    ' NoActualizar.
                    If gModo = eModoEjecucion.eModoActualizar AndAlso (vRow("Rellenar_Si_vacia") Or vRow("Reemplazar_Datos") Or vRow("Actualizar_Coincidentes") Or vRow("Anexar_Datos") Or vRow("Eliminar_no_coincidentes")) And vOk And Not vRow("NoCrear") And Not vRow("NoActualizar") Then
                        ' Clears any leftover temporary copy before TraduceTabla writes a new one
                        ' under the same name.
                        pCnTmp.ExecuteSqlWithError("IF OBJECT_ID('[" & vNombre & "]') IS NOT NULL " &
                                               " Drop table " & vNombre)
                        Dim vDondeVa As String = ""
                        ' When EsIC() is true, the data comes straight from the reference
                        ' database. Otherwise TraduceTabla builds a copy for vIdioma in the
                        ' temporary database, and that copy is the source.
                        If EsIC() Then
                            vDondeVa = pBBDDVacia
                        Else
                            TraduceTabla(vNombre, vIdioma)
                            vDondeVa = pBBDDTmp
                        End If

                        ' One client transaction covers every data step of this table. A failure
                        ' skips the commit and reaches the outer Catch, which rolls it back.
                        pCnCliente.BeginTrans()

                        'Rellenamos la tabla cuando esta vacía
                        If vRow("Rellenar_Si_vacia") AndAlso pCnCliente.Valor("SELECT COUNT(1) C FROM " & vNombre) = 0 Then
                            ' Triggers are disabled for the bulk insert and re-enabled after it.
                            pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Disable Trigger All")

                            ' Sums is_identity over the table's columns; a result above zero means
                            ' an identity column exists.
                            vTieneId = pCnCliente.DataTable(" SELECT  sum(cast(c.is_identity as tinyint))  " & vbNewLine & _
                                                            " FROM sys.objects o " & vbNewLine & _
                                                            " INNER JOIN sys.columns c on o.object_id = c.object_id " & vbNewLine & _
                                                            " WHERE O.name = N'" & vNombre & "' and o.type = 'U'").Rows(0)(0) > 0

                            ' Builds a bracketed column list. For columns Id and Nombre, @Campos
                            ' becomes "],[Id],[Nombre", STUFF removes the first two characters to
                            ' give "[Id],[Nombre", and the appended "]" completes "[Id],[Nombre]".
                            vCamposUpdate = pCnCliente.DataTable(" DECLARE @Campos NVARCHAR(MAX) " & vbNewLine & _
                                                                 " SET @Campos=''" & vbNewLine & _
                                                                 " SELECT @Campos = @Campos +'],[' + c.name  " & vbNewLine & _
                                                                 " FROM sys.objects o " & vbNewLine & _
                                                                 " INNER JOIN sys.columns c on o.object_id = c.object_id " & vbNewLine & _
                                                                 " WHERE O.name = N'" & vNombre & "' and o.type = 'U'" & vbNewLine & _
                                                                 " SELECT STUFF(@Campos,1,2,'')").Rows(0)(0) & "]"


                            If vTieneId Then
                                pCnCliente.ExecuteSqlWithError("SET IDENTITY_INSERT " & vNombre & " ON")
                            End If

                            ' Source and client share column names, so the same list serves both
                            ' sides of the insert.
                            pCnCliente.ExecuteSqlWithError(" Insert Into [" & vNombre & "] (" & vCamposUpdate & ")  Select " & vCamposUpdate & " From [" & vDondeVa & "]..[" & vNombre & "] ")

                            If vTieneId Then
                                pCnCliente.ExecuteSqlWithError("SET IDENTITY_INSERT " & vNombre & " OFF")
                            End If

                            pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Enable Trigger All")
                        End If

                        'Reemplazar datos
                        If vRow("Reemplazar_Datos") Then
                            pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Disable Trigger All")

                            ' Deletes every client row and reloads all rows from the source. The
                            ' second form inserts without a column list, which maps columns by
                            ' position, so both tables must have the same column order.
                            If TieneIdentidad(vNombre, vCamposUpdate) Then
                                pCnCliente.ExecuteSqlWithError("Delete From [" & vNombre & "]")
                                pCnCliente.ExecuteSqlWithError("Insert Into [" & vNombre & "] (" & vCamposUpdate & ") Select " & vCamposUpdate & " From [" & vDondeVa & "]..[" & vNombre & "] Tbo ")
                            Else
                                pCnCliente.ExecuteSqlWithError("Delete From [" & vNombre & "]")
                                pCnCliente.ExecuteSqlWithError("Insert Into [" & vNombre & "] Select * From [" & vDondeVa & "]..[" & vNombre & "] ")
                            End If

                            pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Enable Trigger All")
                        Else
                            'Actualizar coincidentes
                            If vRow("Actualizar_Coincidentes") Then
                                ' DimePk receives the aliases Tbo for the source and Tbd for the
                                ' client table; its result becomes the join condition.
                                vSql = DimePk(vNombre, "Tbo", "Tbd", "")

                                ' Only the columns named in Campos_A_Actualizar are set. An empty
                                ' result skips the update and the trigger toggling.
                                vCamposUpdate = ActuCampos(vRow("Campos_A_Actualizar").ToString(), "Tbo", "Tbd")
                                If Len(vCamposUpdate) > 0 Then
                                    pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Disable Trigger All")

                                    pCnCliente.ExecuteSqlWithError("Update Tbd Set " & vCamposUpdate & " From [" & vDondeVa & "]..[" & vNombre & "] Tbo Inner Join [" & vNombre & "] Tbd On " & vSql)

                                    pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Enable Trigger All")
                                End If
                            End If

                            'Anexar datos
                            If vRow("Anexar_Datos") Then
                                ' An empty join condition skips the append entirely.
                                vSql = DimePk(vNombre, "Tbo", "Tbd", vCamposDelete)

                                If Len(vSql) > 0 Then
                                    pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Disable Trigger All")

                                    If TieneIdentidad(vNombre, vCamposUpdate) Then
                                        ' The left join keeps every source row. Rows with no
                                        ' client match have Null in the tested client column, and
                                        ' those rows are inserted.
                                        vSql = "Insert Into [" & vNombre & "] (" & vCamposUpdate & ") Select " & vCamposUpdate & " From [" & vDondeVa & "]..[" & vNombre & "] Tbo Left Join [" & vNombre & "] Tbd On " & vSql & " Where Tbd.[" & vCamposDelete & "] Is Null "
                                        pCnCliente.ExecuteSqlWithError(vSql)
                                    Else
                                        pCnCliente.ExecuteSqlWithError("Insert Into [" & vNombre & "] Select Tbo.* From [" & vDondeVa & "]..[" & vNombre & "] Tbo Left Join [" & vNombre & "] Tbd On " & vSql & " Where Tbd.[" & vCamposDelete & "] Is Null ")
                                    End If

                                    pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Enable Trigger All")
                                End If
                            End If

                            'Eliminar no coincidentes
                            If vRow("Eliminar_no_coincidentes") Then
                                ' Triggers are toggled even when no join condition is produced and
                                ' nothing is deleted.
                                pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Disable Trigger All")

                                vSql = DimePk(vNombre, "Tbo", "Tbd", vCamposDelete)

                                If Len(vSql) > 0 Then
                                    ' The right join keeps every client row. Rows with no match in
                                    ' the source have a NULL source key and are deleted.
                                    pCnCliente.ExecuteSqlWithError("Delete Tbd From [" & vDondeVa & "]..[" & vNombre & "] Tbo Right Join [" & vNombre & "] Tbd On " & vSql & " Where Tbo.[" & vCamposDelete & "] Is Null")
                                End If

                                pCnCliente.ExecuteSqlWithError("Alter Table [" & vNombre & "] Enable Trigger All")
                            End If
                        End If

                        ' Commits all the data steps for this table at once.
                        pCnCliente.CommitTrans()
                    End If

                    ' A row whose structure step failed stays unmarked.
                    If vOk Then vRow("ActualizadorOK") = True

                    vContador = vContador + 1

                    ' In create mode, the reference table's extended properties are scripted for
                    ' later use unless Borrar_Si_Existe is true.
                    If gModo = eModoEjecucion.eModoCrear AndAlso (Not vRow.Row.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(vRow.Item("Borrar_Si_Existe"))) Then
                        Dim vTable = pSMOVacia.Tables(vNombre)
                        If vTable Is Nothing Then
                            ' Retries with the name trimmed, for view values that carry
                            ' surrounding spaces.
                            vTable = pSMOVacia.Tables(vNombre.Trim())
                        End If

                        Dim vEp As ExtendedProperty

                        ' A table missing from the reference database has nothing to collect.
                        If vTable IsNot Nothing Then
                            For Each vEp In vTable.ExtendedProperties
                                ' Keys take the form table name, dot, property name.
                                Dim vNameProp = vTable.Name + "." + vEp.Name
                                Dim vScriptProp As StringCollection = vEp.Script(ScripterBD.Options)
                                pScriptsPropiedadesExtendidas.Add(vNameProp, vScriptProp)
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            If pCnCliente.InTrans Then
                pCnCliente.RollbackTrans()
            End If

            ' The detail carries the LastError of the reference connection.
            aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Tablas: Error no interceptado", ex.Message, pCnVacia.LastError))

            ' In console mode the error is rethrown with the method name prefixed. Otherwise it is
            ' shown in a message box and the method returns.
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaTabla:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.ActualizaTabla")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs pActualizador_TraducirTabla on the reference connection, passing the table name, the
    ''' language id, and the temporary database and table name as target arguments. The procedure
    ''' must return -1. Any other value raises a severity-12 error, which SQL Server returns as an
    ''' error rather than an informational message.
    ''' </summary>
    Private Sub TraduceTabla(ByVal aTabla As String, ByVal aIdIdioma As Integer)

        Dim vConsulta As String

        vConsulta = " DECLARE @vRet INT" & _
                    " SET @vRet =0" & _
                    " EXEC @vRet=pActualizador_TraducirTabla " & SQLString(aTabla) & ", " & aIdIdioma & ", 0, NULL, " & SQLString(pBBDDTmp) & "," & SQLString(aTabla) & ", NULL" & _
                    " IF @vRet <> -1" & _
                    "   RAISERROR('No se ha podido traducir la tabla [" & aTabla & "].',12,1)"

        pCnVacia.ExecuteSqlWithError(vConsulta)
    End Sub

    ''' <summary>
    ''' Recreates each listed procedure found in the DameObjetosVacia("P") result. Unlike
    ''' ActualizaTabla, a failure is caught per procedure, so the loop goes on to the next one. Rows
    ''' absent from that result, and protected procedures that already exist, are marked
    ''' ActualizadorOK without any change.
    ''' </summary>
    Private Sub ActualizaStoredProcedure(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim vTablaVacio As DataTable
        Dim vSqlCrear As String = ""
        Dim vOk As Boolean
        Dim vTotal As Long = 0
        Dim vContador As Long = 0

        Try

            If Not aRows Is Nothing AndAlso aRows.Count > 0 Then
                vTotal = aRows.Count
                ActualizaEstado("Obteniendo diferencias Stored Procedures", 0)
                vTablaVacio = DameObjetosVacia("P")

                For Each vRow As DataRowView In aRows
                    Dim vNombre As String = vRow("Name").ToString()
                    ActualizaEstado("Actualizando Stored Procedure " + vNombre, CInt(100 * vContador / vTotal))

                    If vTablaVacio.Select("Objeto = " & SQLString(vNombre)).Length > 0 Then
                        vOk = True
                        ' NoActualizar protects a procedure only when the client already has it.
                        ' With a true flag and an OBJECT_ID that is null or not positive, the
                        ' procedure is still created.
                        If Not IsBlank(vRow("NoActualizar")) Then
                            vOk = Not CBool(vRow("NoActualizar"))
                        End If

                        If Not vOk Then
                            Dim vTSP As DataTable = pCnCliente.DataTable("SELECT OBJECT_ID(" & SQLString(vNombre) & ") Id")
                            If Not vTSP Is Nothing AndAlso vTSP.Rows.Count = 1 AndAlso Not IsBlank(vTSP.Rows(0)("Id")) AndAlso vTSP.Rows(0)("Id") > 0 Then
                                vOk = False
                            Else
                                vOk = True
                            End If
                        Else
                            vOk = True
                        End If

                        If vOk Then
                            Dim vWithansiNulls As String = ""
                            Dim vWithQuotedIdentifier As String = ""

                            ' SQL Server stores ANSI_NULLS and QUOTED_IDENTIFIER with a procedure
                            ' when it is created, so the session takes the row's values first. A
                            ' missing column means OFF.
                            If vRow.DataView.Table.Columns.Contains("AnsiNulls") Then
                                If CBool(vRow("AnsiNulls")) Then
                                    vWithansiNulls = "SET ANSI_NULLS ON;"
                                Else
                                    vWithansiNulls = "SET ANSI_NULLS OFF;"
                                End If
                            Else
                                vWithansiNulls = "SET ANSI_NULLS OFF;"
                            End If

                            If vRow.DataView.Table.Columns.Contains("QuotedIdentifier") Then
                                If CBool(vRow("QuotedIdentifier")) Then
                                    vWithQuotedIdentifier = "SET QUOTED_IDENTIFIER ON;"
                                Else
                                    vWithQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                                End If
                            Else
                                vWithQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                            End If

                            vSqlCrear = vTablaVacio.Select("Objeto = " & SQLString(vNombre))(0).Item("Script").ToString
                            Try
                                pCnCliente.BeginTrans()
                                ' Drops any existing dbo procedure of this name inside the
                                ' transaction, so a failed create rolls back to the previous
                                ' version.
                                pCnCliente.ExecuteSqlWithError("if exists (select Name from sys.objects where type = 'P' and object_id=object_id(N'[dbo].[" & vNombre & "]')) BEGIN " &
                                    "DROP PROCEDURE [dbo].[" & vNombre & "] END ")
                                pCnCliente.ExecuteSqlWithError(vWithansiNulls)
                                pCnCliente.ExecuteSqlWithError(vWithQuotedIdentifier)
                                ' An empty script leaves the procedure dropped once the
                                ' transaction commits.
                                If vSqlCrear.Length > 0 Then
                                    pCnCliente.ExecuteSqlWithError(vSqlCrear)
                                End If
                                ' Restores the session settings to the reference database's values
                                ' as SMO reports them, so the per-procedure values do not carry
                                ' over to later statements on this connection.
                                pCnCliente.ExecuteSqlWithError("SET QUOTED_IDENTIFIER " & If(pSMO.Databases(pBBDDVacia).QuotedIdentifiersEnabled, "ON", "OFF"))
                                pCnCliente.ExecuteSqlWithError("SET ANSI_NULLS " & If(pSMO.Databases(pBBDDVacia).AnsiNullsEnabled, "ON", "OFF"))
                                pCnCliente.CommitTrans()

                                vRow("ActualizadorOK") = True
                            Catch ex As Exception
                                If pCnCliente.InTrans Then
                                    pCnCliente.RollbackTrans()
                                End If
                                ' A failed procedure is reported and left without ActualizadorOK.
                                aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Stored Procedure: " + vNombre, ex.Message, vSqlCrear))
                            End Try
                        Else
                            vRow("ActualizadorOK") = True
                        End If
                    Else
                        vRow("ActualizadorOK") = True
                    End If

                    ' Without a Borrar_Si_Existe column no row is marked, as above.
                    If gModo = eModoEjecucion.eModoCrear AndAlso (Not vRow.Row.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(vRow.Item("Borrar_Si_Existe"))) Then
                        ' Unlike the table lookup, there is no retry with a trimmed name here.
                        Dim vProc = pSMOVacia.StoredProcedures(vNombre)
                        Dim vEp As ExtendedProperty
                        ' A procedure missing from the reference database has nothing to
                        ' collect.
                        If vProc IsNot Nothing Then
                            For Each vEp In vProc.ExtendedProperties
                                Dim vNameProp = vProc.Name + "." + vEp.Name
                                Dim vScriptProp As StringCollection = vEp.Script(ScripterBD.Options)
                                pScriptsPropiedadesExtendidas.Add(vNameProp, vScriptProp)
                            Next
                        End If
                    End If
                    vContador = vContador + 1
                Next
            End If
        Catch ex As Exception
            ' Errors outside the per-procedure Try are neither rolled back nor added to aMensajes.
            ' They are rethrown in console mode and shown in a message box otherwise.
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaStoredProcedure:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.ActualizaStoredProcedure")
            End If
        End Try
    End Sub
End Class
