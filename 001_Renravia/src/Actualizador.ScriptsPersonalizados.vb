' Fills the client database's table zActualizador_Scripts_Clientes with scripts for objects found
' in the client database but not in the database named by pBBDDVacia. CrearScriptsPersonalizados
' works in fixed stages. First it removes the rows it wrote on an earlier run and warns about
' disabled triggers. It then scripts unmatched views, procedures, functions and triggers, the
' primary keys of unmatched tables, and unmatched foreign keys. Finally it copies a helper
' procedure into the client to script its custom indexes, and drops each one once its script is
' stored. Every stage runs through the Actualizador members pCnCliente, pCnVacia, pSMOCliente,
' ScripterBD, AñadeMensaje and ActualizaEstado.
Imports Renravia.Datos
Imports Renravia.Utilidades

Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common


Partial Public Class Actualizador

#Region "Scripts Personalizados"

    ''' <summary>
    ''' Returns True when the stages finish without an exception. An object whose script comes back
    ''' empty is put in lErrores and reported as a message, so it does not make the result False.
    ''' </summary>
    Private Function CrearScriptsPersonalizados() As Boolean


        Try

            ' The flag column defaults to 0, so rows that this method did not write keep 0. Rows
            ' inserted below set it to 1, which lets the next statement delete only this method's
            ' earlier output before it is regenerated.
            pCnCliente.ExecuteSqlWithError(" IF NOT EXISTS(select [name] from sys.syscolumns where [name] = 'Actualizador' and object_name([id])='zActualizador_Scripts_Clientes' )BEGIN   ALTER TABLE zActualizador_Scripts_Clientes ADD Actualizador bit not null default 0 END")

            pCnCliente.ExecuteSqlWithError("DELETE FROM zActualizador_Scripts_Clientes WHERE Actualizador=1")

            ' Both sides are forced to the same case-insensitive collation so that names compare
            ' across databases whose collations differ. In the WHERE clause AND binds before OR. A
            ' row therefore qualifies when the names match and the client copy is disabled, or
            ' when the pBBDDVacia copy is disabled.
            Dim dt As DataTable = pCnCliente.DataTable(" Select SO.Name, Object_Name(So.Parent_Id) ParentName" & _
                                               " From sys.triggers SO" & _
                                               " Left Join" & _
                                               "       [" & pBBDDVacia & "].sys.triggers Scr ON SO.name collate SQL_Latin1_General_CP1_CI_AS=Scr.name collate SQL_Latin1_General_CP1_CI_AS" & _
                                               "  Where Scr.Name Is not Null and so.is_disabled=1 or scr.is_disabled=1 ORDER BY So.Name ")
            Dim Dr As DataRow


            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim Script As String

                For Each dr In dt.Rows
                    ' The ENABLE TRIGGER statement only goes into the warning as a suggested
                    ' script. It is not stored in the scripts table.
                    Script = "ALTER TABLE " & dr("ParentName").ToString & " ENABLE TRIGGER " & dr("Name")
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eAviso, ePasosActualizador.GeneracionScriptsCliente, dr("Name").ToString, "Se ha encontrado un trigger estandar en la base de datos que esta desactivado (" & dr("Name").ToString & ").", Script))

                Next
            End If

            ' MIN over no rows gives NULL, and ISNULL turns that into 0. So 0 means
            ' Actualizador_Objetos in the pBBDDVacia database has no Borrar_Si_Existe column, and
            ' the query without that filter is used.
            If CLng(pCnVacia.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.columns WHERE name='Borrar_Si_Existe' AND object_id=object_id('Actualizador_Objetos')")) = 0 Then
                ' The left join on sys.objects with Scr.Name Is Null keeps only client objects
                ' that have no same-named object in pBBDDVacia. Only the listed types are kept:
                ' views, procedures, scalar, table-valued and inline functions, triggers and user
                ' tables.
                dt = pCnCliente.DataTable(" Select so.Object_Id, SO.Name, So.type, Object_Name(So.Parent_Object_Id) ParentName, S.name schema_name" & _
                                               " From sys.objects SO INNER JOIN sys.schemas S ON SO.schema_id=S.schema_id" & _
                                               " Left Join" & _
                                               "       [" & pBBDDVacia & "].sys.objects Scr ON SO.name collate SQL_Latin1_General_CP1_CI_AS=Scr.name collate SQL_Latin1_General_CP1_CI_AS " & _
                                               "	left join [" & pBBDDVacia & "]..actualizador_objetos ao on so.name collate SQL_Latin1_General_CP1_CI_AS = ao.name collate SQL_Latin1_General_CP1_CI_AS and so.type collate SQL_Latin1_General_CP1_CI_AS = ao.xtype collate SQL_Latin1_General_CP1_CI_AS " & _
                                               " Where Scr.Name Is Null and So.type in ('V','P','FN','TF','TR','IF','U') " & _
                                               " ORDER BY so.type,So.Name ")
            Else
                ' This query also drops objects whose Actualizador_Objetos row has
                ' borrar_si_existe set. Objects with no such row count as 0 through ISNULL, so
                ' they stay in the result.
                dt = pCnCliente.DataTable(" Select so.Object_Id, SO.Name, So.type, Object_Name(So.Parent_Object_Id) ParentName, S.name schema_name" & _
                                               " From sys.objects SO INNER JOIN sys.schemas S ON SO.schema_id=S.schema_id" & _
                                               " Left Join" & _
                                               "       [" & pBBDDVacia & "].sys.objects Scr ON SO.name collate SQL_Latin1_General_CP1_CI_AS=Scr.name collate SQL_Latin1_General_CP1_CI_AS " & _
                                               "	left join [" & pBBDDVacia & "]..actualizador_objetos ao on so.name collate SQL_Latin1_General_CP1_CI_AS = ao.name collate SQL_Latin1_General_CP1_CI_AS and so.type collate SQL_Latin1_General_CP1_CI_AS = ao.xtype collate SQL_Latin1_General_CP1_CI_AS " & _
                                               " Where Scr.Name Is Null and So.type in ('V','P','FN','TF','TR','IF','U')  and isnull(ao.borrar_si_existe,0)=0 " & _
                                               " ORDER BY so.type,So.Name ")
            End If

            Dim dtClaves As DataTable
            ' Foreign keys are matched by both name and type, whereas the object query above
            ' matches by name only. The inner join to the parent object supplies the table each
            ' key belongs to.
            dtClaves = pCnCliente.DataTable("select so.name,So1.name as tabla, so.Type,s.name schema_name from sys.objects so INNER JOIN sys.schemas S ON SO.schema_id=S.schema_id inner join sys.objects so1 on so1.object_id=so.parent_object_id left join [" & pBBDDVacia & "].sys.objects vaciaso on so.name collate SQL_Latin1_General_CP1_CI_AS = vaciaso.name collate SQL_Latin1_General_CP1_CI_AS and so.type collate SQL_Latin1_General_CP1_CI_AS = vaciaso.type collate SQL_Latin1_General_CP1_CI_AS where SO.TYPE='F' and vaciaso.name is null")

            ' Holds the combined total of both loops, so a single progress bar runs through
            ' objects and then keys. If both tables are empty neither loop runs, and the division
            ' by NumObjetos is never reached.
            Dim NumObjetos As Long

            If Not dt Is Nothing Then
                NumObjetos = NumObjetos + dt.Rows.Count
            End If
            If Not dtClaves Is Nothing Then
                NumObjetos = NumObjetos + dtClaves.Rows.Count
            End If

            Dim cuenta As Long = 0
            Dim lErrores As New List(Of String)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim Script As String
                Dim EsquemaInicio As Long
                Dim EsquemaLongitud As Long

                For Each dr In dt.Rows
                    ' Progress counts the items already done. For example, with cuenta=3 and
                    ' NumObjetos=12 the bar shows 100*3/12 = 25.
                    ActualizaEstado("Generando script de objeto personalizado " & dr("Name").ToString, 100 * cuenta / NumObjetos)
                    ' User tables go to the SMO branch, where only their primary key is scripted.
                    ' Every other type gets its full definition from DameScriptSysObject.
                    If Not Trim(dr("Type").ToString) = "U" Then
                        Script = DameScriptSysObject(CLng(dr("Object_Id")), pBBDDCliente)
                        If Script Is Nothing OrElse Script.Length = 0 Then
                            lErrores.Add(String.Format("Error obteniendo script de objeto {0}.{1}", dr("type"), dr("name")))
                        Else
                            ' When the name parsed from the script differs from the sys.objects
                            ' name, the span starting at EsquemaInicio with length EsquemaLongitud
                            ' is replaced by [dbo].[Name]. For example, with EsquemaInicio=15 and
                            ' EsquemaLongitud=12, Left keeps characters 1-14 and Mid resumes at 27.
                            ' The replacement is always qualified with dbo, whatever schema_name
                            ' holds.
                            If UCase(DameNombreObjeto(Script, EsquemaInicio, EsquemaLongitud)) <> UCase(dr("Name").ToString) Then
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eAviso, ePasosActualizador.GeneracionScriptsCliente, dr("Name").ToString, "Se ha encontrado un objeto en la base de datos cuyo script contiene otro nombre que el nombre in SysObjects. (" & dr("Name").ToString & ")." & vbCrLf & "Comprueba 'Scripts Clientes' para ver si se ha creado correctamente el script.", Script))
                                Script = Left(Script, EsquemaInicio - 1) & "[dbo].[" & dr("Name").ToString & "]" & Mid(Script, EsquemaInicio + EsquemaLongitud)
                            End If

                            ' Each type gets a drop-if-exists header followed by GO, so the stored
                            ' script can be rerun. The existence check uses the name only, while
                            ' the DROP is schema-qualified with schema_name. FN, TF and IF all use
                            ' DROP FUNCTION.
                            Select Case Trim(dr("Type").ToString)
                                Case "V"
                                    Script = "IF EXISTS(SELECT [Object_Id] FROM sys.objects WHERE name = N'" & dr("Name").ToString & "') BEGIN " & vbCrLf & _
                                       "  DROP VIEW       [" & dr("schema_name").ToString & "].[" & dr("Name").ToString & "]" & vbCrLf & _
                                       "END" & vbCrLf & _
                                       "GO" & vbCrLf & Script
                                Case "P"
                                    Script = "IF EXISTS(SELECT [Object_Id] from sys.objects where name = N'" & dr("Name").ToString & "') BEGIN " & vbCrLf & _
                                       "   DROP PROCEDURE  [" & dr("schema_name").ToString & "].[" & dr("Name").ToString & "]" & vbCrLf & _
                                       "END" & vbCrLf & _
                                       "GO" & vbCrLf & Script
                                Case "FN"
                                    Script = "IF EXISTS(SELECT [Object_Id] from sys.objects where name = N'" & dr("Name").ToString & "') BEGIN " & vbCrLf & _
                                       "  DROP FUNCTION  [" & dr("schema_name").ToString & "].[" & dr("Name").ToString & "]" & vbCrLf & _
                                       "END" & vbCrLf & _
                                       "GO" & vbCrLf & Script
                                Case "TF"
                                    Script = "IF EXISTS(SELECT [Object_Id] from sys.objects where name = N'" & dr("Name").ToString & "') BEGIN " & vbCrLf & _
                                       "  DROP FUNCTION  [" & dr("schema_name").ToString & "].[" & dr("Name").ToString & "]" & vbCrLf & _
                                       "END" & vbCrLf & _
                                       "GO" & vbCrLf & Script
                                Case "IF"
                                    Script = "IF EXISTS(SELECT [Object_Id] from sys.objects where name = N'" & dr("Name").ToString & "') BEGIN " & vbCrLf & _
                                       "  DROP FUNCTION  [" & dr("schema_name").ToString & "].[" & dr("Name").ToString & "]" & vbCrLf & _
                                       "END" & vbCrLf & _
                                       "GO" & vbCrLf & Script
                                Case "TR"
                                    Script = "IF EXISTS(SELECT [Object_Id] from sys.objects where name = N'" & dr("Name").ToString & "') BEGIN " & vbCrLf & _
                                       "  DROP TRIGGER   [" & dr("schema_name").ToString & "].[" & dr("Name").ToString & "]" & vbCrLf & _
                                       "END" & vbCrLf & _
                                       "GO" & vbCrLf & Script
                                    ' A newly created trigger starts enabled. So a trigger that is
                                    ' disabled in the client gets a DISABLE TRIGGER statement
                                    ' after another GO, which keeps its state when the script is
                                    ' replayed.
                                    If pCnCliente.Valor("select is_disabled from sys.triggers Where object_id=" & dr("Object_Id")) Then
                                        Script = Script & vbCrLf & "GO" & vbCrLf & "ALTER TABLE " & dr("ParentName") & " DISABLE TRIGGER " & dr("Name")
                                        AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eAviso, ePasosActualizador.GeneracionScriptsCliente, dr("Name").ToString, "Se ha encontrado un trigger personalizado en la base de datos que esta desactivado (" & dr("Name").ToString & ").", Script))
                                    End If

                            End Select

                            ' IdScript and Orden are both MAX+1, computed inside the same
                            ' INSERT...SELECT. Scripts therefore run in the order they were
                            ' inserted, and the first row in an empty table gets 1 for both.
                            ' Ejecutar=1 marks the script to be run, and Actualizador=1 lets the
                            ' next run delete it.
                            pCnCliente.ExecuteSqlWithError(" INSERT INTO zActualizador_Scripts_Clientes (IdScript, CodigoScript, Ejecutar, Notas, Orden, Actualizador) " & _
                                                      " SELECT ISNULL(MAX(IdScript),0)+1 as mIdScript,N" & SQLString(Script) & ",1,'Creado por el Actualizador [" & dr("Type").ToString & "." & dr("Name").ToString & "]', ISNULL(MAX(Orden),0)+1 as mOrden,1 FROM zActualizador_Scripts_Clientes ")
                        End If
                    Else
                        ' A table for which no primary key is returned gets no row and no error,
                        ' but it still advances cuenta.
                        Dim pk As Smo.Index = DamePrimaryKey(pSMOCliente.Tables(dr("Name").ToString))
                        If Not pk Is Nothing Then
                            Script = Unir(ScripterBD.Script({pk.Urn}), "")
                            If Script Is Nothing OrElse Script.Length = 0 Then
                                lErrores.Add(String.Format("Error obteniendo script de objeto {0}.{1}", dr("type"), dr("name")))
                            Else
                                ' GO is a batch separator read by client tools and cannot sit
                                ' inside a BEGIN...END block, so each GO line becomes a plain line
                                ' break. The IF NOT EXISTS guard skips creation when an object
                                ' with the key's name already exists.
                                Script = "IF NOT EXISTS(SELECT [Object_Id] from sys.objects where name = N'" & pk.Name.ToString & "') BEGIN " & vbCrLf & "  " &
                                Replace(Script, "GO" & vbCrLf, vbCrLf) & vbCrLf &
                                "END"

                                ' Each pass replaces non-overlapping pairs, so a run of n line
                                ' breaks becomes ceil(n/2). For example, 5 becomes 3, then 2, then
                                ' 1. Five passes reduce any run of up to 32 to a single break.
                                Script = Replace(Script, vbCrLf & vbCrLf, vbCrLf)
                                Script = Replace(Script, vbCrLf & vbCrLf, vbCrLf)
                                Script = Replace(Script, vbCrLf & vbCrLf, vbCrLf)
                                Script = Replace(Script, vbCrLf & vbCrLf, vbCrLf)
                                Script = Replace(Script, vbCrLf & vbCrLf, vbCrLf)

                                pCnCliente.ExecuteSqlWithError(" INSERT INTO zActualizador_Scripts_Clientes (IdScript, CodigoScript, Ejecutar, Notas, Orden, Actualizador) " &
                                                          " SELECT ISNULL(MAX(IdScript),0)+1 as mIdScript,N" & SQLString(Script) & ",1,'Creado por el Actualizador [PK." & pk.Name.ToString & "]', ISNULL(MAX(Orden),0)+1 as mOrden,1 FROM zActualizador_Scripts_Clientes ")
                            End If
                        End If
                    End If

                    cuenta += 1
                Next
            End If

            ' Foreign keys keep advancing the same cuenta, so progress carries on from where the
            ' object loop stopped.
            If Not dtClaves Is Nothing AndAlso dtClaves.Rows.Count > 0 Then
                Dim Script As String
                For Each dr In dtClaves.Rows
                    ActualizaEstado("Generando script de objeto personalizado " & dr("Name"), 100 * cuenta / NumObjetos)
                    ' Only keys without a matching Actualizador_Objetos entry are scripted. An
                    ' entry matches when it has xtype F, NoActualizar=0, NoCrear=0 and the same
                    ' name. Quotes in the name are doubled so the literal stays valid.
                    If VGetString(pCnVacia.Valor("select ID from Actualizador_Objetos where  xtype ='F' AND NoActualizar=0 AND NoCrear=0 AND Name = N'" & Replace(dr("Name").ToString, "'", "''") & "'")) = "" Then
                        ' The table is looked up with the schema returned by the query, so keys on
                        ' tables outside the default schema still resolve.
                        Dim fk As Smo.ForeignKey = pSMOCliente.Tables(dr("Tabla").ToString, dr("schema_name").ToString).ForeignKeys(dr("Name").ToString)
                        ' SchemaQualify and SchemaQualifyForeignKeysReferences prefix both the
                        ' owning table and the referenced table with their schema. DriForeignKeys
                        ' makes the key constraint itself part of the output.
                        Dim options As New ScriptingOptions
                        With options
                            .AppendToFile = True
                            .DriForeignKeys = True
                            .SchemaQualify = True
                            .SchemaQualifyForeignKeysReferences = True
                            .ScriptSchema = True
                        End With

                        Script = Unir(fk.Script(options), "")
                        If Script Is Nothing OrElse Script.Length = 0 Then
                            lErrores.Add(String.Format("Error obteniendo script de objeto {0}.{1}", dr("type"), dr("name")))
                        Else
                            ' Unlike the primary-key branch, GO lines here are removed outright
                            ' along with their line break.
                            Script = Replace(Script, "GO" & vbCrLf, "")

                            ' The header drops any object of the same name from the table, then GO
                            ' separates it from the ADD CONSTRAINT script, so replaying it
                            ' recreates the key.
                            Script = "IF EXISTS (select [Name] from sys.objects where [Name] = '" & Replace(dr("Name").ToString, "'", "''") & "') BEGIN " & vbCrLf & _
                               "  ALTER TABLE [" & dr("schema_name") & "].[" & dr("Tabla").ToString & "] DROP CONSTRAINT [" & dr("Name").ToString & "]" & vbCrLf & _
                               "END" & vbCrLf & _
                               "GO" & vbCrLf & Script

                            pCnCliente.ExecuteSqlWithError(" INSERT INTO zActualizador_Scripts_Clientes (IdScript, CodigoScript, Ejecutar, Notas, Orden, Actualizador) " & _
                                                           " SELECT ISNULL(MAX(IdScript),0)+1 as mIdScript,N" & SQLString(Script) & ",1,'Creado por el Actualizador [" & dr("Type").ToString & "." & dr("Name").ToString & "]', ISNULL(MAX(Orden),0)+1 as mOrden,1 FROM zActualizador_Scripts_Clientes ")

                        End If
                    End If
                    cuenta += 1
                Next

            End If

            ' Errors from both loops are reported only after both finish, as one error message
            ' each.
            For Each s As String In lErrores
                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.GeneracionScriptsCliente, "Scripts personalizados", s, ""))
            Next

            ' Scripts personalizados de índices
            ActualizaEstado("Generando script de INDICES personalizado", 0)


            ' The helper procedure is dropped and then recreated from its definition in
            ' pBBDDVacia. The client therefore always runs that database's current copy.
            Dim mScript As String = "IF OBJECT_ID('ZScriptsObjetosIndicesPers') IS NOT NULL" & vbCrLf & _
                                    "  DROP PROCEDURE ZScriptsObjetosIndicesPers" & vbCrLf
            pCnCliente.ExecuteSql(mScript)
            ' The object id is read through pCnVacia, and DameScriptSysObject is given pBBDDVacia,
            ' so the definition comes from that database rather than from the client.
            mScript = DameScriptSysObject(CType(pCnVacia.Valor("SELECT Id FROM sys.sysobjects WHERE name = 'ZScriptsObjetosIndicesPers'"), Long), pBBDDVacia)
            pCnCliente.ExecuteSql(mScript)
            ' The procedure receives the pBBDDVacia database name. The loop below reads the
            ' columns Name, Script, xType and Tabla from its result.
            Dim dtScript As DataTable = pCnCliente.DataTable("EXEC ZScriptsObjetosIndicesPers '" & pBBDDVacia & "'")

            ' A result of Nothing is treated as the procedure being unusable. The error asks the
            ' user to check the version of the pBBDDVacia database.
            If dtScript Is Nothing Then
                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.GeneracionScriptsCliente, "ZScriptsObjetosIndicesPers", _
                                         "No se puede obtener los indices personalizados. Comprueba que la vacia '" & pBBDDVacia & "' es de la version 3.6.412 o superior.", _
                                         "EXEC ZScriptsObjetosIndicesPers '" & pBBDDVacia & "'"))
            Else
                ' The counter restarts at 1 so the last index shows 100. For example, with 4 rows
                ' progress goes 25, 50, 75, 100.
                cuenta = 1
                For Each dr In dtScript.Rows
                    ActualizaEstado("Generando script de INDICE personalizado " + dr("Name"), CInt(100 * cuenta / dtScript.Rows.Count))
                    ' The script is stored before the index is dropped, so the saved row can
                    ' recreate it. DROP INDEX names the table from Tabla without a schema.
                    pCnCliente.ExecuteSqlWithError(" INSERT INTO zActualizador_Scripts_Clientes (IdScript, CodigoScript, Ejecutar, Notas, Orden, Actualizador) " & _
                                                  " SELECT ISNULL(MAX(IdScript),0)+1 as mIdScript,N" & SQLString(dr("Script").ToString) & ",1,'Creado por el Actualizador [" & dr("xType").ToString & "." & dr("Name").ToString & "]', ISNULL(MAX(Orden),0)+1 as mOrden,1 FROM zActualizador_Scripts_Clientes ")
                    cuenta += 1

                    ' Borramos los indices personalizados
                    pCnCliente.ExecuteSql("DROP INDEX [" & dr("Name") & "] ON [" & dr("Tabla") & "]")

                Next
            End If

            ' Assigning to the function name sets the return value, which is reached only when no
            ' stage threw.
            CrearScriptsPersonalizados = True

        Catch ex As Exception
            ' In console mode the exception is rethrown with the method name prefixed, so the
            ' caller sees the failure. Otherwise a message box is shown and the method returns
            ' False.
            If pModoConsola Then Throw New Exception("Actualizador.CrearScriptsPersonalizados:" & ex.Message)
            MsgBox("DameLlamadasParametrosTiposDespues:" & ex.Message)
            CrearScriptsPersonalizados = False
        End Try



    End Function

#End Region


End Class
