' Part of the Actualizador class: it brings a customer SQL Server database into line with a
' reference database that the code reads through pCnVacia, pSMO and pSMOVacia. DDL comes from that
' reference, either as stored scripts or as scripts SMO generates from its tables, and runs on the
' customer connection pCnCliente or pSMOCliente. Failures in any step become Mensaje entries, so
' the run goes on instead of stopping. The helpers build SQL fragments (column lists, primary-key
' join conditions, SET lists) for other parts of the class. Termina removes the temporary folder,
' connection and database that the run leaves behind.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports Renravia.Utilidades.Util


Partial Public Class Actualizador

#Region " XML Schemas"

    ''' <summary>
    ''' Replaces each XML schema collection listed in aRows with the copy scripted from the
    ''' reference database. It sets ActualizadorOK on rows that succeed or need no work, and adds
    ''' failures to aMensajes. Each collection runs in its own transaction, so one failure leaves
    ''' the others intact.
    ''' </summary>
    Private Sub ActualizaXMLSchemaCollection(ByVal aRows As DataView, ByRef aMensajes As Collection)
        Dim lCon As Long = 0
        Dim ltop As Long = 0
        Dim lScript As String
        Try
            ' A missing or empty view returns at once, before ltop is set, so the progress
            ' percentage below never divides by zero.
            If aRows Is Nothing OrElse aRows.Count = 0 Then Exit Sub
            ltop = aRows.Count
            ActualizaEstado("Obteniendo diferencias XML SChema Collections ", 0)
            ' lr holds the reference scripts for "XM" objects, matched by the Objeto column and
            ' read from the Script column.
            Dim lr As DataTable = DameObjetosVacia("XM")
            For Each xmlr As DataRowView In aRows
                Dim lNombre As String = xmlr("Name").ToString
                ' Progress is reported before the row is processed. For example, the 4th of 12
                ' rows gives CInt(100*3/12) = 25, so 100 is never reported here.
                ActualizaEstado("Actualizando XML SChemaCollection " & lNombre, CInt((100 * lCon) / ltop))
                If lr.Select("Objeto = " & SQLString(lNombre)).Length > 0 Then
                    Dim lAEjecutar As Boolean = True
                    ' A blank NoActualizar keeps lAEjecutar True. Only a True value sends the row
                    ' to the existence check below.
                    If Not IsBlank(xmlr("NoActualizar")) Then lAEjecutar = Not CBool(xmlr("NoActualizar"))
                    If Not lAEjecutar Then
                        Dim ltabla As DataTable = pCnCliente.DataTable("Select xmlesq.xml_collection_id Id" & vbTab & "FROM .sys.xml_schema_collections xmlesq " & vbTab & _
                             "INNER JOIN .sys.schemas esq On esq.schema_id = xmlesq.schema_id " & vbTab & "WHERE esq.name<>'sys' AND xmlesq.name=" & SQLString(lNombre))
                        ' A row marked NoActualizar is skipped only when the customer already has
                        ' exactly one collection of that name, outside sys, with a positive id.
                        ' Otherwise it is still created, because the customer lacks it.
                        If Not ltabla Is Nothing AndAlso ltabla.Rows.Count = 1 AndAlso Not IsBlank(ltabla.Rows(0).Item("Id")) AndAlso ltabla.Rows(0).Item("Id") > 0 Then
                            lAEjecutar = False
                        Else
                            lAEjecutar = True
                        End If
                    Else
                        lAEjecutar = True
                    End If
                    If lAEjecutar Then
                        Dim lQuotedIdentifier As String = ""
                        Dim lANSI_NULLS As String = ""
                        ' The session SET options come from the row when the column exists. A
                        ' missing column means OFF for both ANSI_NULLS and QUOTED_IDENTIFIER.
                        If xmlr.DataView.Table.Columns.Contains("AnsiNulls") Then
                            If xmlr("AnsiNulls") Then
                                lANSI_NULLS = "SET ANSI_NULLS ON;"
                            Else
                                lANSI_NULLS = "SET ANSI_NULLS OFF;"
                            End If
                        Else
                            lANSI_NULLS = "SET ANSI_NULLS OFF;"
                        End If
                        If xmlr.DataView.Table.Columns.Contains("QuotedIdentifier") Then
                            If xmlr("QuotedIdentifier") Then
                                lQuotedIdentifier = "SET QUOTED_IDENTIFIER ON;"
                            Else
                                lQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                            End If
                        Else
                            lQuotedIdentifier = "SET QUOTED_IDENTIFIER OFF;"
                        End If
                        ' Only the first reference script with a matching name is used. The Select
                        ' above has already shown that one exists.
                        lScript = lr.Select("Objeto = " & SQLString(lNombre))(0)("Script")
                        Try
                            pCnCliente.BeginTrans()
                            ' The collection is looked for in any schema except sys and dropped
                            ' from the schema it is in. The drop is guarded because the customer
                            ' may not have the collection yet.
                            pCnCliente.ExecuteSqlWithError("DECLARE @Drop nvarchar(max) SELECT @Drop = N'DROP XML SCHEMA COLLECTION ' + QUOTENAME(esq.name) + N'.' + QUOTENAME(xmlesq.name) FROM .sys.xml_schema_collections xmlesq" & vbTab & " INNER JOIN .sys.schemas esq ON esq.schema_id = xmlesq.schema_id  WHERE esq.name<>'sys' AND xmlesq.name=" & SQLString(lNombre) & " IF @Drop IS NOT NULL EXEC(@Drop) ")
                            ' The SET statements run on the same connection as the script, inside
                            ' the same transaction, so they apply to the CREATE in lScript.
                            pCnCliente.ExecuteSqlWithError(lANSI_NULLS)
                            pCnCliente.ExecuteSqlWithError(lQuotedIdentifier)
                            pCnCliente.ExecuteSqlWithError(lScript)
                            ' After the script runs, the session options go back to the reference
                            ' database's own settings, so later statements on pCnCliente do not
                            ' inherit the row's values.
                            pCnCliente.ExecuteSqlWithError("SET QUOTED_IDENTIFIER " & If(pSMO.Databases(pBBDDVacia).QuotedIdentifiersEnabled, "ON", "OFF"))
                            pCnCliente.ExecuteSqlWithError("SET ANSI_NULLS " & If(pSMO.Databases(pBBDDVacia).AnsiNullsEnabled, "ON", "OFF"))
                            pCnCliente.CommitTrans()
                            xmlr("ActualizadorOK") = True
                        Catch ex As Exception
                            ' The rollback undoes the drop as well, so a collection whose new
                            ' script fails keeps its previous definition on the customer.
                            If pCnCliente.InTrans Then pCnCliente.RollbackTrans()
                            aMensajes.Add(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "XML Schema Collection: " & lNombre, ex.Message, lScript))
                        End Try
                    Else
                        ' A protected collection that already exists counts as handled even though
                        ' nothing ran.
                        xmlr("ActualizadorOK") = True
                    End If
                Else
                    ' A name with no reference script is also marked OK without running anything.
                    xmlr("ActualizadorOK") = True
                End If
                If gModo = eModoEjecucion.eModoCrear Then
                    'Recuperamos sus extended properties para ponerlas
                    If Not xmlr.DataView.Table.Columns.Contains("Borrar_Si_Existe") OrElse Not CBool(xmlr("Borrar_Si_Existe")) Then
                        Dim xmlCollection As XmlSchemaCollection = pSMOVacia.XmlSchemaCollections(lNombre)
                        For Each lExt As ExtendedProperty In xmlCollection.ExtendedProperties
                            Dim ext As String = xmlCollection.Name & "." & lExt.Name
                            Dim sc As Specialized.StringCollection = lExt.Script(ScripterBD.Options)
                            pScriptsPropiedadesExtendidas.Add(ext, sc)
                        Next
                    End If
                End If

                ' The counter advances for every row, whichever branch ran, so progress stays in
                ' step with the row position.
                lCon = lCon + 1
            Next
        Catch ex As Exception
            ' In console mode the error is re-thrown with the method name so the caller can stop.
            ' Otherwise it is shown, and the rows not yet processed are left untouched.
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaXMLSchemaCollection:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.ActualizaXMLSchemaCollection")
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds the full rebuild script for one table of database aBBDD. The order is: drop
    ''' statements, the table's CREATE with keys and indexes, unbinds of type-level defaults, then
    ''' pairs of column unbind and default/check statement. Each pass changes the shared
    ''' ScripterBD.Options, so the settings left after this call are those of the last pass, with
    ''' PrimaryObject restored to True.
    ''' </summary>
    Private Function DameScriptVacia(ByVal aBBDD As String, ByVal aTabla As String) As Specialized.StringCollection
        Try
            Dim lColeccion As New Specialized.StringCollection

            Dim unbinds As New Specialized.StringCollection
            Dim drops As New Specialized.StringCollection

            ' First pass: drop statements guarded by existence checks, without constraint DDL.
            ScripterBD.Options.ScriptDrops = True
            ScripterBD.Options.IncludeIfNotExists = True
            ScripterBD.Options.DriAll = False
            ScripterBD.Options.DriChecks = False

            ' The table is scripted from pSMO, but the default lookup below runs on pCnVacia, so
            ' aBBDD is expected to be the database pCnVacia points at.
            drops = pSMO.Databases(aBBDD).Tables(aTabla).Script(ScripterBD.Options)
            Dim ltabla As DataTable
            'No podemos utilizar el sysobjects porque despues no podriamos lanzar el script del default
            ltabla = pCnVacia.DataTable("select sc.name columna, so.name from sys.columns sc inner join sys.objects so on sc.default_object_id = so.object_id and sc.object_id = so.parent_object_id where sc.object_id=object_id(N'" & Replace(aTabla, "'", "''") & "') order by sc.column_id")
            If Not ltabla Is Nothing AndAlso ltabla.Rows.Count > 0 Then
                For Each lr As Object In ltabla.Rows
                    ' Each default constraint drop is inserted ahead of the last generated drop
                    ' statement, so constraints are removed before that final statement runs.
                    drops.Insert(drops.Count - 1, "IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & lr("Name") & "]') AND type = 'D') ALTER TABLE [dbo].[" & aTabla & "] DROP CONSTRAINT [" & lr("Name") & "]" & vbCrLf)
                    ' A matching sp_unbindefault per column is kept aside and later paired by
                    ' index with the constraints pass.
                    unbinds.Add("IF EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'" & aTabla & "') AND name = N'" & lr("Columna") & "' AND default_object_id <> 0) EXECUTE sp_unbindefault N'[" & aTabla & "].[" & lr("Columna") & "]'")
                Next
            End If

            ScripterBD.Options.NoCollation = True
            ScripterBD.Options.Bindings = True
            ScripterBD.Options.ClusteredIndexes = True
            ScripterBD.Options.Default = False
            ScripterBD.Options.DriChecks = True
            ScripterBD.Options.DriClustered = True
            ScripterBD.Options.DriNonClustered = True
            ScripterBD.Options.DriPrimaryKey = True
            ScripterBD.Options.DriUniqueKeys = True
            ScripterBD.Options.DriIndexes = True
            ScripterBD.Options.DriWithNoCheck = True
            ScripterBD.Options.NonClusteredIndexes = True
            ScripterBD.Options.DriDefaults = True
            ScripterBD.Options.DriForeignKeys = True
            ScripterBD.Options.Triggers = False
            ScripterBD.Options.DriAllConstraints = True
            ScripterBD.Options.ScriptDrops = True
            ScripterBD.Options.IncludeIfNotExists = True
            ScripterBD.Options.DriDefaults = True
            ScripterBD.Options.DriAll = False
            ScripterBD.Options.DriChecks = True


            ' These settings, applied over the block above, are the ones used for the CREATE pass:
            ' primary object, defaults, bindings, keys and indexes, with no drops, foreign keys,
            ' triggers or IF NOT EXISTS guards.
            ScripterBD.Options.DriAll = False
            ScripterBD.Options.DriForeignKeys = False
            ScripterBD.Options.DriAllConstraints = False
            ScripterBD.Options.IncludeIfNotExists = False
            ScripterBD.Options.ScriptDrops = False
            ScripterBD.Options.DriDefaults = False
            ScripterBD.Options.Default = True
            ScripterBD.Options.Bindings = True
            ScripterBD.Options.ClusteredIndexes = True
            ScripterBD.Options.Default = True
            ScripterBD.Options.DriClustered = True
            ScripterBD.Options.DriNonClustered = True
            ScripterBD.Options.DriPrimaryKey = True
            ScripterBD.Options.DriUniqueKeys = True
            ScripterBD.Options.DriIndexes = True
            ScripterBD.Options.DriWithNoCheck = True
            ScripterBD.Options.NonClusteredIndexes = True

            ScripterBD.Options.DriForeignKeys = False
            ScripterBD.Options.Triggers = False
            ScripterBD.Options.DriAllConstraints = False
            ScripterBD.Options.DriWithNoCheck = False

            ' Tabla holds the CREATE TABLE and its key and index statements, without foreign keys.
            Dim Tabla As Specialized.StringCollection = pSMO.Databases(aBBDD).Tables(aTabla).Script(ScripterBD.Options)

            ' This third pass turns off keys, indexes and bindings, and sets PrimaryObject to
            ' False. That leaves only the default and check statements, without the CREATE TABLE.
            ' PrimaryObject is set back to True once this pass is scripted.
            ScripterBD.Options.Default = False
            ScripterBD.Options.DriAllConstraints = False
            ScripterBD.Options.DriPrimaryKey = False
            ScripterBD.Options.PrimaryObject = False
            ScripterBD.Options.ClusteredIndexes = False
            ScripterBD.Options.DriChecks = True
            ScripterBD.Options.DriClustered = False
            ScripterBD.Options.DriNonClustered = False
            ScripterBD.Options.DriPrimaryKey = False
            ScripterBD.Options.DriUniqueKeys = False
            ScripterBD.Options.DriIndexes = False
            ScripterBD.Options.DriWithNoCheck = False
            ScripterBD.Options.DriClustered = False
            ScripterBD.Options.NonClusteredIndexes = False
            ScripterBD.Options.DriAllKeys = False
            ScripterBD.Options.DriDefaults = True
            ScripterBD.Options.DriIndexes = False
            ScripterBD.Options.Bindings = False

            Dim constraints As Specialized.StringCollection = pSMO.Databases(aBBDD).Tables(aTabla).Script(ScripterBD.Options)
            ScripterBD.Options.PrimaryObject = True
            'Buscamos las columnas implícitas
            Dim strSql As String
            ' Finds columns with no default of their own (cdefault = 0) whose matching systypes
            ' row has a different, non-zero tdefault.
            strSql = "Select Sc.Name As Campo From SysColumns Sc Inner Join SysTypes St On Sc.xtype = St.xtype AND Sc.xusertype = St.xusertype AND Sc.cdefault <> St.tdefault Where Sc.Id=object_id('" & Replace(aTabla, "'", "''") & "') And Sc.cdefault = 0"
            Dim ltb As DataTable = pCnVacia.DataTable(strSql)
            Dim ldefaults As New Specialized.StringCollection

            If Not ltb Is Nothing AndAlso ltb.Rows.Count > 0 Then
                For Each lr As DataRow In ltb.Rows
                    ' Those columns get an explicit unbind after the CREATE so they do not pick up
                    ' the default bound to their type.
                    ldefaults.Add("EXEC sys.sp_unbindefault N'[dbo].[" & aTabla & "].[" & lr("Campo") & "]'")
                Next
            End If

            ' The output order matters: drops must come before the CREATE, and the CREATE before
            ' any statement that alters its columns.
            Dim s As String
            For Each s In drops
                lColeccion.Add(s)
            Next

            For Each s In Tabla
                lColeccion.Add(s)
            Next

            For Each s In ldefaults
                lColeccion.Add(s)
            Next
            ' The unbind statements and the default scripts are paired by index. The constraints
            ' collection must hold at least as many entries as unbinds, or the indexing throws.
            ' Any extra constraints entries are dropped.
            For ii As Integer = 0 To unbinds.Count - 1
                lColeccion.Add(unbinds(ii))
                lColeccion.Add(constraints(ii))
            Next

            Return lColeccion
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DameScriptVacia:" & ex.Message)
            Else
                ' In interactive mode the caller receives Nothing and must check for it before
                ' iterating.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.DameScriptVacia")
                Return Nothing
            End If
        End Try

    End Function
    Private Sub DebugPrint(ByVal astringcol As Specialized.StringCollection)
        For Each st As String In astringcol
        Next
    End Sub

    ''' <summary>
    ''' Collects the customer table's columns whose syscolumns.status is not 128 into aCampos, as
    ''' "Tbo.[A], Tbo.[B]". It returns True when at least one column is found. With no match,
    ''' aCampos is "" and the result is False.
    ''' </summary>
    Private Function TieneIdentidad(ByVal aTabla As String, ByRef aCampos As String) As Boolean
        Try
            aCampos = ""
            TieneIdentidad = False

            ' The match is by object name only, across all owners and object types.
            Dim lrTabla As DataTable = pCnCliente.DataTable("Select sc.name From sysobjects so inner join syscolumns sc on so.id=sc.id Where so.name=" & SQLString(aTabla) & " And sc.status<>128")

            If Not lrTabla Is Nothing AndAlso lrTabla.Rows.Count > 0 Then
                For Each lSC As DataRow In lrTabla.Rows
                    aCampos = aCampos & "Tbo.[" & lSC("Name").ToString & "], "
                Next lSC
                TieneIdentidad = True
                ' Strips the trailing ", " left after the last column.
                aCampos = Left(aCampos, Len(aCampos) - 2)
            End If
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.TieneIdentidad:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.TieneIdentidad")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the join condition between aliases AliasO and AliasD over the dbo table's primary
    ''' key columns, and writes the first key column returned to aCampoPK. When no primary key is
    ''' found, both are empty strings.
    ''' </summary>
    Private Function DimePk(ByVal aTabla As String, ByVal AliasO As String, ByVal AliasD As String, ByRef aCampoPK As String) As String
        Dim strSql As String
        Dim rs As DataTable
        Dim strPK As String = ""

        Try
            ' {0} is the table name and {1} the database collation pCollateBD. intercalacion is
            ' non-null only for character columns whose collation differs from pCollateBD, and
            ' then it holds pCollateBD.
            strSql = "select dbcol.name Col, case when dbcol.collation is not null then case when dbcol.collation <> {1}  then {1} else null end else null end intercalacion from sys.objects dbt inner join sys.schemas sch on dbt.schema_id = sch.schema_id and sch.name='dbo' inner join sysobjects dbpk On dbt.object_id = dbpk.parent_obj inner join sysindexes dbin On dbpk.Name = dbin.Name And dbpk.parent_obj = dbin.Id inner join sysindexkeys dbink On dbin.Id = dbink.Id And dbin.indid = dbink.indid inner join syscolumns dbcol On dbink.Id = dbcol.Id And dbink.colid = dbcol.colid where dbt.name={0} And dbpk.xtype='PK'"
            strSql = String.Format(strSql, SQLString(aTabla), SQLString(pCollateBD))
            rs = pCnCliente.DataTable(strSql)

            'Si por lo que sea no devuelve la PK ni intenta ni montar la cadena
            aCampoPK = ""
            If Not rs Is Nothing AndAlso rs.Rows.Count > 0 Then
                For Each lr As DataRow In rs.Rows
                    ' Both sides get the same COLLATE so the comparison does not fail on mixed
                    ' collations. For keys Id and Linea with matching collations, the loop builds
                    ' "O.[Id] = O.[Id] And" style pairs: "O.[Id] = D.[Id] And O.[Linea] =
                    ' D.[Linea] And ".
                    strPK = strPK & AliasO & ".[" & lr("Col") & "]" & If(IsDBNull(lr("Intercalacion")), "", " COLLATE " & lr("Intercalacion")) & " = " & AliasD & ".[" & lr("Col") & "]" & If(IsDBNull(lr("Intercalacion")), "", " COLLATE " & lr("Intercalacion")) & " And "
                    If Len(aCampoPK) = 0 Then aCampoPK = lr("Col")
                Next lr
            End If

            If Len(strPK) > 0 Then
                ' Removing 4 characters takes off "And " but keeps the space before it. The
                ' example ends as "... = D.[Linea] ", with a trailing space.
                strPK = Left(strPK, Len(strPK) - 4)
            End If

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DimePK:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.DimePK")
            End If
        End Try
        ' In interactive mode a failure still returns whatever was built before the exception,
        ' usually "".
        DimePk = strPK
    End Function
    ''' <summary>
    ''' Turns a comma-separated column list into a SET list. For "[A], [B]" with aTbo "Tbo" and aTbd
    ''' "Tbd": the first comma is at 4, giving "Tbd.[A]=Tbo.[A], ". The remainder "[B]" is then
    ''' appended without a separator, giving "Tbd.[A]=Tbo.[A], Tbd.[B]=Tbo.[B]".
    ''' </summary>
    Private Function ActuCampos(ByVal aCampos As String, ByVal aTbo As String, ByVal aTbd As String) As String
        Dim lResto As String = aCampos
        Dim lNom As String = ""
        Dim lPosic As Long = InStr(lResto, ",")
        Do While lPosic
            lNom = lNom & aTbd & "." & Left(lResto, lPosic - 1) & "=" & aTbo & "." & Left(lResto, lPosic - 1) & ", "
            ' Only the remainder is left-trimmed, so leading spaces on the first name and trailing
            ' spaces before each comma are kept. An empty input returns "".
            lResto = LTrim(Right(lResto, Len(lResto) - lPosic))
            lPosic = InStr(lResto, ",")
        Loop
        If Len(lResto) > 0 Then
            lNom = lNom & aTbd & "." & lResto & "=" & aTbo & "." & lResto
        End If
        ActuCampos = lNom
    End Function

#Region " Scripts "
    ''' <summary>
    ''' Runs the customer's own stored scripts against the customer database, in the order the query
    ''' returns them. Failures become messages rather than stopping the loop.
    ''' </summary>
    Private Sub EjecutaScriptsCliente()
        Try
            Dim Script As String

            Dim lPrimerError As Boolean = True
            ' Enabled rows only, with the highest Actualizador value first and then by Orden
            ' inside each group.
            Dim ltabla As DataTable = pCnCliente.DataTable("Select * From zActualizador_Scripts_Clientes " & _
                                                        "Where Ejecutar<>0 " & _
                                                        "Order By Actualizador Desc,Orden")
            If Not ltabla Is Nothing AndAlso ltabla.Rows.Count > 0 Then
                For Each lr As DataRow In ltabla.Rows

                    Script = lr("CodigoScript").ToString
                    If Len(Script) > 0 Then
                        'Reemplazamos las macros
                        Script = Script.Replace("@BDCliente@", pBBDDCliente)
                        Script = Script.Replace("@BDActa@", pBBDDVacia)

                        Dim lReintentar As Boolean = True
                        While lReintentar
                            Try
                                ' These scripts run through the SMO server object, not through
                                ' pCnCliente, so they sit outside any transaction open there.
                                pSMOCliente.ExecuteNonQuery(Script)
                                lReintentar = False
                            Catch ex As Exception
                                If lPrimerError Then
                                    lPrimerError = False
                                    ' lPrimerError is shared by every script in the run. The first
                                    ' failure anywhere triggers one recompile and a retry of that
                                    ' same script. Every later failure is recorded without a
                                    ' retry. If the recompile itself throws, the outer catch ends
                                    ' the loop.
                                    pCnCliente.ExecuteSql("EXEC zRecompilaTodo 1")
                                Else
                                    ' Joins the messages of the whole InnerException chain, one
                                    ' per line, so the recorded message shows the root cause.
                                    Dim lMsg As String = ex.Message & vbNewLine
                                    Dim eIte As Exception = ex
                                    Do While eIte.InnerException IsNot Nothing
                                        lMsg = lMsg & eIte.InnerException.Message & vbCrLf
                                        eIte = eIte.InnerException
                                    Loop
                                    ' The row's Notas value identifies the failing script in the
                                    ' message.
                                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.RestauracionScriptsCliente, lr("Notas"), lMsg, Script))
                                    lReintentar = False
                                End If

                            End Try
                        End While

                    End If
                Next lr
            End If

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.EjecutaScriptsCliente:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.EjecutaScriptsCliente")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs every enabled script stored in the reference database's Actualizador_EjecutarSiempre
    ''' table against the customer database, ordered by Orden. A failing script is recorded under
    ''' its IdScript and the next one still runs.
    ''' </summary>
    Private Sub EjecutaScriptsActualizador()
        Try
            Dim ltabla As DataTable = pCnVacia.DataTable("Select * From Actualizador_EjecutarSiempre Where Ejecutar<>0 Order By Orden")
            Dim Script As String
            If Not ltabla Is Nothing AndAlso ltabla.Rows.Count > 0 Then
                For Each lr As DataRow In ltabla.Rows
                    Script = lr("CodigoScript").ToString
                    If Len(Script) > 0 Then
                        'Reemplazamos las macros
                        Script = System.Text.RegularExpressions.Regex.Replace(Script, "@BDCliente@", "[" & pBBDDCliente & "]", RegexOptions.IgnoreCase)
                        Script = System.Text.RegularExpressions.Regex.Replace(Script, "@BDActa@", "[" & pBBDDVacia & "]", RegexOptions.IgnoreCase)
                        Try
                            pCnCliente.ExecuteSqlWithError(Script)
                        Catch ex As Exception
                            'Guardaremos el mensaje pero continuamos la carga puesto que puede que porque no existan las tablas o Funciones los script den error
                            AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.EjecucionScriptsFinales, "IdScript: " & lr("IdScript"), ex.Message, Script))
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.EjecutaScriptsActualizador:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.EjecutaScriptsActualizador")
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Counts only entries of type eError in Mensajes. Warnings and other types are ignored.
    ''' </summary>
    Private Function CuentaErrores() As Long
        Dim ltop As Long = 0
        For Each lm As Mensaje In Mensajes
            If lm.Tipo = eTiposMensajesActualizador.eError Then ltop = ltop + 1
        Next lm
        CuentaErrores = ltop
    End Function

    ''' <summary>
    ''' The message is added before the event is raised, so a NuevoMensaje handler already finds it
    ''' in Mensajes and in CuentaErrores.
    ''' </summary>
    Private Sub AñadeMensaje(ByVal aMensaje As Mensaje)
        Mensajes.Add(aMensaje)
        RaiseEvent NuevoMensaje(aMensaje)
    End Sub

    ''' <summary>
    ''' Releases the run's temporary resources in order: folder, connection, then database. Repeated
    ''' calls do no harm, because the folder and connection are set to Nothing and the drop is
    ''' guarded by IF EXISTS.
    ''' </summary>
    Public Sub Termina()

        Try

            'Borramos el directorio temporal si existe
            If Not pTempFolder Is Nothing Then
                If IO.Directory.Exists(pTempFolder) Then
                    Try
                        ' A folder that cannot be deleted is ignored, and the reference is cleared
                        ' anyway so cleanup goes on.
                        IO.Directory.Delete(pTempFolder, True)
                    Catch ex As Exception
                    End Try
                End If
                pTempFolder = Nothing
            End If

            If Not pCnTmp Is Nothing Then
                pCnTmp.Close()
                pCnTmp = Nothing
            End If

            If Not pBBDDTmp Is Nothing AndAlso pBBDDTmp.Length > 0 Then
                Dim l As New Specialized.StringCollection
                ' The name is escaped per context: quotes are doubled inside string literals and ]
                ' is doubled inside brackets. SINGLE_USER WITH ROLLBACK IMMEDIATE ends other
                ' sessions so the DROP is not blocked.
                l.Add("IF EXISTS (SELECT Name FROM master..sysdatabases WHERE name='" & Replace(pBBDDTmp, "'", "''") & "') BEGIN" & _
                vbCrLf & "EXEC msdb.dbo.sp_delete_database_backuphistory @database_name = N'" & Replace(pBBDDTmp, "'", "''") & "'" & _
                vbCrLf & "USE [master]" & vbCrLf & "ALTER DATABASE [" & Replace(pBBDDTmp, "]", "]]") & "] SET  SINGLE_USER WITH ROLLBACK IMMEDIATE" & _
                vbCrLf & "USE [master]" & vbCrLf & "DROP DATABASE [" & Replace(pBBDDTmp, "]", "]]") & "]" & _
                vbCrLf & "END")
                ' The batch runs on the server-level connection, since pCnTmp has just been closed
                ' and a database cannot be dropped from a session using it.
                pCnServer.ExecuteNonQuery(l)
            End If
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.Termina:" & ex.Message)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.Termina")
            End If
        End Try

    End Sub

End Class
