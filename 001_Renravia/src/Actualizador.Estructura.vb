' Brings a client database's structure up to date with a template database and reports every
' failure as a message instead of stopping. ActualizaEstructura drives the run. It recreates the
' hotfix table if it is missing and drops every foreign key in the client. It then loads the
' template's object list and calls one update routine per object type in repeated passes. Foreign
' keys are rebuilt in a later loop, and customizable procedure headers are merged at the end. The
' helpers read module definitions and object names from scripts, find primary keys and join script
' lines. They share the class's connections (pCnServer, pCnCliente, pCnVacia), the mode fields and
' the ScriptsVacia table.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Microsoft.SqlServer.Dac
Imports System.Runtime.CompilerServices

Partial Public Class Actualizador

    ''' <summary>
    ''' Reads a module's definition from sys.sql_modules in the named database through the server
    ''' connection. Any "]" in the database name is doubled so the name stays inside its brackets.
    ''' On error, console mode rethrows with the method name as a prefix; otherwise a message box is
    ''' shown and "" is returned.
    ''' </summary>
    Private Function DameScriptSysObject(ByVal Id As Long, ByVal aBBDD As String) As String
        Try


            DameScriptSysObject = pCnServer.ExecuteScalar("Select Definition From [" & Replace(aBBDD, "]", "]]") & "].sys.sql_modules Where object_id=" & Id)


        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DameScriptSysObject:" & ex.Message)
            Else
                MsgBox("DameScriptSysObject:" & ex.Message)
                DameScriptSysObject = ""
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the name that follows the first "CREATE VIEW|PROCEDURE|PROC|TRIGGER|FUNCTION|TABLE"
    ''' in the script, in upper case, without schema or brackets. aPos and aLen receive the 1-based
    ''' start and the length of the name as written, schema and brackets included. They are measured
    ''' in the upper-cased copy after comment removal.
    ''' </summary>
    Private Function DameNombreObjeto(ByVal aScript As String, ByRef aPos As Long, ByRef aLen As Long) As String
        Dim vScript As String
        Dim vPos As Long
        Dim vChar As String
        Dim vNombre As String


        ' En el aScript todos los objetos vienen en la forma create <nombre objeto> y nosotros tenemos
        ' que conseguir sacar <nombre objeto>
        vScript = UCase(aScript)

        ' Eliminamos los posibles comentarios
        Dim li As Integer
        Dim lj As Integer

        ' A "--" comment is cut from its start up to the nearest following CR or LF, and the line
        ' break is kept. If either a CR or an LF is missing after the comment, lj ends at -1 and
        ' stripping stops, so that comment and any later ones stay in the text.
        Do While vScript.IndexOf("--") <> -1

            li = vScript.IndexOf("--")
            lj = vScript.IndexOf(vbCr, li)
            If vScript.IndexOf(vbLf, li) < lj Then
                lj = vScript.IndexOf(vbLf, li)
            End If
            ' Guards against a negative length in Remove when no line break follows.
            If lj = -1 OrElse lj <= li Then
                Exit Do
            End If

            vScript = vScript.Remove(li, lj - li)

        Loop

        ' The or-alter form is read as a plain CREATE. "OR ALTER" becomes spaces of the same
        ' length, so no position moves.
        vScript = System.Text.RegularExpressions.Regex.Replace(vScript, "CREATE\s+OR\s+ALTER\s", Function(m) "CREATE" & Space(m.Length - Len("CREATE")))

        Try

            ' Scanning starts at character 1. vNombre holds the word read after each CREATE until
            ' it names a supported object kind.
            vPos = 1
            vNombre = ""


            ' Each pass finds the next CREATE and reads the word after it. CREATE followed by any
            ' other word, such as INDEX, is skipped and the search goes on from where the word
            ' ended.
            Do While vNombre <> "VIEW" And
                     vNombre <> "PROCEDURE" And
                     vNombre <> "TRIGGER" And
                     vNombre <> "FUNCTION" And
                     vNombre <> "TABLE" And
                     vNombre <> "PROC"
                vPos = InStr(CInt(vPos), vScript, "CREATE")
                ' No more CREATE leaves vPos at 0. The next loop then calls Mid with start 0,
                ' which throws, so the error path at the end runs.
                If vPos = 0 Then
                    Exit Do
                End If

                ' Moves past "CREATE" and one separator character. Further blanks are skipped in
                ' the loop below because vNombre is still empty.
                vPos = vPos + Len("CREATE") + 1

                vNombre = ""
                For vPos = vPos To Len(vScript)

                    vChar = Mid(vScript, vPos, 1)

                    ' Blanks and line breaks before the word are skipped; the first one after it
                    ' ends the word. "[" also ends it, so "PROCEDURE[dbo]" yields "PROCEDURE".
                    If vChar = " " Or
                         vChar = vbLf Or
                         vChar = vbCr Or
                         vChar = vbTab Or
                         vChar = "[" Then
                        If Len(vNombre) > 0 Then
                            Exit For
                        End If
                    Else
                        vNombre = vNombre & vChar
                    End If

                Next
            Loop

            ' Reads the object name starting at the character that ended the type word. "(" also
            ' ends the name, so "FN(@a int)" gives "FN". "[" is not a separator here, so
            ' "[dbo].[X]" is read whole.
            vNombre = ""
            For vPos = vPos To Len(vScript)

                vChar = Mid(vScript, vPos, 1)

                If vChar = " " Or
                     vChar = vbLf Or
                     vChar = vbCr Or
                     vChar = "(" Or
                     vChar = vbTab Then
                    If Len(vNombre) > 0 Then
                        Exit For
                    End If
                    ' aPos follows each separator seen before the name. When the loop ends it
                    ' points at the last one, and one is added below. Example: in "CREATE VIEW  V1
                    ' AS" the blanks at 12 and 13 leave aPos 13, so the name starts at 14 with
                    ' aLen 2.
                    aPos = vPos
                Else
                    vNombre = vNombre & vChar
                End If

            Next vPos

            aPos = aPos + 1
            ' The length is taken before the schema and brackets are removed, so aPos and aLen
            ' cover the full name text as written in the script.
            aLen = Len(vNombre)

            ' Only the part after the first dot is kept: "DBO.[X]" becomes "[X]" and then "X", and
            ' "A.B.C" becomes "B.C".
            If InStr(vNombre, ".") <> 0 Then vNombre = Mid(vNombre, InStr(vNombre, ".") + 1)

            vNombre = Replace(vNombre, "[", "")
            vNombre = Replace(vNombre, "]", "")
            vNombre = Replace(vNombre, vbTab, "")
            vNombre = Trim(vNombre)
            DameNombreObjeto = vNombre

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DameNombreObjeto:" & ex.Message)
            Else
                MsgBox("DameNombreObjeto:" & ex.Message)
                DameNombreObjeto = ""
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the first index of the SMO table whose key type is DriPrimaryKey, or Nothing when
    ''' the table is Nothing or has no primary key.
    ''' </summary>
    Private Function DamePrimaryKey(ByVal aTable As Microsoft.SqlServer.Management.Smo.Table) As Microsoft.SqlServer.Management.Smo.Index

        ' Devuelve el objeto constraint que define la primary key de la tabla que se pasa como parámetro
        ' Si pasamos un objeto null o si la tabla no tiene primary devolveremos un null    
        Dim aIndex As Microsoft.SqlServer.Management.Smo.Index
        Dim vIndexFound As Microsoft.SqlServer.Management.Smo.Index

        vIndexFound = Nothing
        If Not aTable Is Nothing Then
            For Each aIndex In aTable.Indexes
                If aIndex.IndexKeyType = Microsoft.SqlServer.Management.Smo.IndexKeyType.DriPrimaryKey Then
                    vIndexFound = aIndex
                    Exit For
                End If
            Next
        End If

        DamePrimaryKey = vIndexFound

    End Function

    ''' <summary>
    ''' Joins the lines, each followed by CRLF and then the separator, including after the last one.
    ''' Example: {"A","B"} with "GO" gives "A" CRLF "GOB" CRLF "GO". A Nothing collection gives "".
    ''' </summary>
    Private Function Unir(ByVal aStringCol As System.Collections.Specialized.StringCollection, Optional ByVal aSeparador As String = "") As String
        Dim vScript As String = ""
        Dim vLinea As String

        Unir = ""
        If aStringCol Is Nothing Then Exit Function


        For Each vLinea In aStringCol
            vScript = vScript & vLinea & vbCrLf & aSeparador
        Next

        Unir = vScript

    End Function

    ''' <summary>
    ''' Runs the structure update in a fixed order: hotfix table, dropping foreign keys, the object
    ''' passes, the accounting-plan procedure, rebuilding foreign keys, the delete report, extended
    ''' properties and custom parameters. Messages from the passes go to a local collection, and
    ''' only those left after the last pass are passed to AñadeMensaje.
    ''' </summary>
    Private Sub ActualizaEstructura()

        Dim tb As DataTable = Nothing
        Dim vView As DataView = Nothing
        Dim tbFK As DataTable

        Dim mensajes As New Collection
        Dim NumMensajes As Long

        Dim Vueltas As Integer

        Try


            ' Siempre dejamos en la vacía la tabla auxiliar Actualizador_Hotfixes puesto que se utilizará para Guardar
            ' información sobre nuevos objetos que no existieran y producto de los hotfixes que se llevan a cabo

            If Renravia.Utilidades.Util.VGetString(pCnCliente.Valor("SELECT OBJECT_ID('Actualizador_HotFixes')")).Length() = 0 Then

                ' The SMO table collection of the template may have been loaded before the table
                ' existed, so it is refreshed once before giving up.
                If pSMOVacia.Tables("Actualizador_HotFixes") Is Nothing Then
                    pSMOVacia.Tables.Refresh()
                End If

                If Not pSMOVacia.Tables("Actualizador_HotFixes") Is Nothing Then

                    ' Keys and constraints are scripted with the table. Collation is left out so
                    ' the client's default applies. User-defined types are written as their base
                    ' types, so the script does not need those types in the client.
                    Dim sco As New Microsoft.SqlServer.Management.Smo.ScriptingOptions()
                    sco.DriAllKeys = True
                    sco.DriAllConstraints = True
                    sco.NoCollation = True
                    sco.ConvertUserDefinedDataTypesToBaseType = True

                    pCnCliente.ExecuteSqlWithError(pSMOVacia.Tables("Actualizador_Hotfixes").Script(sco))

                End If


            End If


            ' Primero eliminamos todas las constraint del tipo FK
            ' Esto lo hacemos porque si la constraint fuera de un campo tipo uddt y el tipo de campo lo hemos dejado como 
            ' tipo base entonces no se podrá grabar el valor del default puesto que se grabarán los valores del objeto tipo
            ' uddt y en el campo no entrarían
            ActualizaEstado("Eliminando Foreign Keys", 0)
            ' Lists every foreign key in the client with its parent table and schema. They are all
            ' dropped here and rebuilt later from the template rows of type 'F'.
            tbFK = pCnCliente.DataTable("select so.name,So1.name as tabla,ss.name schema_name from sys.objects so inner join sys.schemas ss on so.schema_id = ss.schema_id inner join sys.objects so1 on so1.object_id=so.parent_object_id where SO.TYPE='F'  ")

            If Not tbFK Is Nothing AndAlso tbFK.Rows.Count > 0 Then
                Dim drfk As DataRow
                Dim strSqlDrop As String

                ActualizaEstado("Deshabilitando claves ajenas", 0)

                For Each drfk In tbFK.Rows

                    ' Each "]" in the schema, table and constraint names is doubled so the
                    ' bracketed identifiers stay intact.
                    strSqlDrop = "alter table [" & Replace(drfk("schema_name").ToString, "]", "]]") & "].[" & Replace(drfk("Tabla").ToString, "]", "]]") & "] drop constraint [" & Replace(drfk("Name").ToString, "]", "]]") & "]"
                    pCnCliente.ExecuteSqlWithError(strSqlDrop)

                Next

            End If

            ActualizaEstado("Obteniendo diseño de la base de datos", 0)

            ' Below compatibility level 100, types are matched by id and is_table_type is forced
            ' to 0, so no table types are handled. Otherwise they are matched by name with
            ' database_default collation on both sides. Rows with NoIncluirEnAct null or 0 are
            ' kept, in Orden order.
            If pNivelCompatibilidad < 100 Then
                tb = pCnVacia.DataTable("Select ao.*,0 as is_table_type From Actualizador_Objetos ao left join sys.types st on ao.xtype='ud' and ao.id = st.user_type_id " _
                                        & " WHERE IsNull(ao.NoIncluirEnAct,0)=0 " _
                                        & "Order By Orden", "Estructura")
            Else
                tb = pCnVacia.DataTable("Select ao.*,ISNULL(st.is_table_type,0) is_table_type From Actualizador_Objetos ao left join sys.types st on ao.xtype='ud' and ao.name collate database_default = st.name collate database_default" _
                                        & " WHERE IsNull(ao.NoIncluirEnAct,0)=0 " _
                                        & "Order By Orden", "Estructura")
            End If
            ' ActualizadorOK starts as null. Every view below filters on
            ' IsNull(ActualizadorOK,0)=0, so rows marked true are left out of later passes.
            tb.Columns.Add(New DataColumn("ActualizadorOK", Type.GetType("System.Boolean")))

            ' Actualización de Tipos de datos


            If CLng(pCnVacia.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='zActualizador_ScriptsObjetos'")) = 0 Then
                ' Falls back to zScriptsObjetos when the template has no
                ' zActualizador_ScriptsObjetos. The result goes to the class field ScriptsVacia,
                ' not a local.
                ScriptsVacia = pCnVacia.DataTable("EXEC zScriptsObjetos")
            Else
                ScriptsVacia = pCnVacia.DataTable("EXEC zActualizador_ScriptsObjetos")
            End If

            mensajes.Clear()
            NumMensajes = 0
            Vueltas = 0

            Do

                ' Debemos actualizar todas las tablas y posteriormente los vistas y 
                If mensajes.Count <> 0 Then NumMensajes = mensajes.Count

                ' Each pass starts with an empty collection, so its count is the number of
                ' failures in that pass alone. NumMensajes keeps the previous pass's count.
                mensajes.Clear()

                ' Object types are processed in this order: defaults, user types, table types,
                ' tables, procedures, triggers, functions, views and XML schema collections. An
                ' object that depends on one of a later type can only succeed in a following pass.
                vView = New DataView(tb, "XType ='D' AND IsNull(ActualizadorOk,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaDefault(vView, mensajes)


                vView = New DataView(tb, "XType ='UD' AND Is_Table_Type=0 AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaTipoDato(vView, mensajes)

                vView = New DataView(tb, "XType ='UD' AND Is_Table_Type=1 AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaTipoDatoTabla(vView, mensajes)

                vView = New DataView(tb, "XType ='U' AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaTabla(vView, mensajes)

                vView = New DataView(tb, "XType='P' AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaStoredProcedure(vView, mensajes)


                vView = New DataView(tb, "XType='TR' AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaTrigger(vView, mensajes)

                vView = New DataView(tb, "(XType='TF' OR XType='IF' OR XType = 'FN') AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaFunction(vView, mensajes)

                vView = New DataView(tb, "XType='V' AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaVista(vView, mensajes)

                vView = New DataView(tb, "XType='XM' AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaXMLSchemaCollection(vView, mensajes)

                ' Accepting changes turns this pass's ActualizadorOK marks into original values.
                ' The next pass's OriginalRows views filter on those values.
                tb.AcceptChanges()

                ' A pass with as many failures as the one before counts as stalled. Example: 3
                ' then 3 runs zRecompilaTodo and raises Vueltas to 1. The loop ends only when a
                ' pass has no failures or after the sixth stall, when Vueltas exceeds 5.
                If mensajes.Count > 0 And mensajes.Count = NumMensajes Then

                    ' Puede ser que haya tablas, sp, vistas o tipos que dependan de otras y por la
                    ' ordenación no sean actualizados en su correcto orden
                    ' Ejemplo: Existe una tabla que depende de un tipo de dato y se ordena antes del tipo de dato 
                    '          con lo que no será capaz de actualizarla. Una vez actualizado el tipo de dato habría
                    '          que volver a actualizarla.

                    ' Si la última vuelta tenía el mismo número de mensajes es que no hemos podido arreglar nada


                    pCnCliente.ExecuteSql("EXEC zRecompilaTodo 1")

                    ' -1 keeps the Until test false, so after recompiling the pass is tried again
                    ' instead of ending the loop.
                    NumMensajes = -1
                    Vueltas = Vueltas + 1

                    If Vueltas > 5 Then
                        Exit Do
                    End If
                End If

            Loop Until mensajes.Count = 0 Or mensajes.Count = NumMensajes

            ' Las FK en una segunda vuelta puesto que las primeras podrían existir entre tablas que no
            ' existieran
            ' Las claves foráneas se harán todas en todos los casos, puesto que si el script físico fuera mas antiguo que la 
            ' base de datos entonces la tabla cabecera podría no existir y no ser capaz de creársela
            ' En el caso de las fk no la básica puesto que ya existiría

            For Each aMensaje As Mensaje In mensajes
                ' Only the failures of the last pass are copied to the main message list; earlier
                ' passes' messages were cleared.
                AñadeMensaje(New Mensaje(aMensaje.Tipo, aMensaje.Paso, aMensaje.Objeto, aMensaje.MENSAJE, aMensaje.Script))
            Next

            If pModo = eModoEjecucion.eModoActualizar Then
                Dim vscriptRenravia As String = ""
                Try
                    ' Runs only if the client has this procedure. Both database names are passed
                    ' as literals with apostrophes doubled. A failure is logged and the run goes
                    ' on.
                    If CLng(pCnCliente.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='pActualizador_ActualizaDatosRenraviaPlanesContables'")) <> 0 Then
                        vscriptRenravia = String.Format("EXEC pActualizador_ActualizaDatosRenraviaPlanesContables '{0}','{1}'", Replace(pBBDDVacia, "'", "''"), Replace(pBBDDCliente, "'", "''"))
                        pCnCliente.ExecuteSqlWithError(vscriptRenravia)
                    End If
                Catch ex As Exception
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, "Configuración plantes contables", ex.ToString(), vscriptRenravia))
                End Try
            End If

            NumMensajes = 0
            mensajes.Clear()
            ' Foreign keys are retried until a pass has no failures or has as many as the pass
            ' before. Example: 2 then 2 stops after the second pass. Unlike the loop above, there
            ' is no recompile step.
            Do

                If mensajes.Count <> 0 Then NumMensajes = mensajes.Count

                mensajes.Clear()

                vView = New DataView(tb, "XType='F' AND IsNull(ActualizadorOK,0)=0", "Orden", DataViewRowState.OriginalRows)
                ActualizaFK(vView, mensajes)
                ' Makes the ActualizadorOK marks on the foreign keys visible to the filter of the
                ' next pass.
                tb.AcceptChanges()

            Loop Until mensajes.Count = 0 Or mensajes.Count = NumMensajes

            For Each aMensaje As Mensaje In mensajes
                AñadeMensaje(New Mensaje(aMensaje.Tipo, aMensaje.Paso, aMensaje.Objeto, aMensaje.MENSAJE, aMensaje.Script))
            Next

            mensajes.Clear()

            ' Runs only if the template has this procedure, which is given the client name as a
            ' quoted literal. Each row it returns becomes an error message built from its Name,
            ' Error and Script columns.
            If CLng(pCnVacia.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='zActualizador_BorrarObjetos'")) <> 0 Then
                Dim tbBorrarObjetos As DataTable = pCnVacia.DataTable("EXEC zActualizador_BorrarObjetos " & Renravia.Utilidades.Util.SQLString(pBBDDCliente))

                If Not tbBorrarObjetos Is Nothing Then

                    Dim drBorrar As DataRow
                    Dim vMensaje As Mensaje

                    For Each drBorrar In tbBorrarObjetos.Rows

                        vMensaje = New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, drBorrar.Item("Name"), drBorrar.Item("Error"), drBorrar.Item("Script"))
                        AñadeMensaje(vMensaje)

                    Next

                End If

            End If

            If gModo = eModoEjecucion.eModoCrear Then
                ActualizaPropiedadesExtendidas(mensajes)
            End If

            ' Incluído para poder recuperar el script de los parámetros personalizables
            ActualizaParametrosPersonalizados()


        Catch ex As Exception
            ' Outside console mode the error is shown and the method returns, so the steps after
            ' the failing one are skipped.
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaEstructura:" & ex.Message)
            Else
                MsgBox("ActualizaEstructura:" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Maps the client server's major version to a ScriptDom parser version. Example: "15.0.2000.5"
    ''' gives "15" and Sql150, and any major above 14 gives Sql150. Below 10, text that cannot be
    ''' parsed, or any error gives Sql100.
    ''' </summary>
    Private Function GetSqlVersion() As SqlVersion
        Try
            Dim vVersion As String = pCnCliente.Valor("SELECT SERVERPROPERTY('productversion')")

            If vVersion.IndexOf(".") <> -1 Then vVersion = vVersion.Split(".")(0)

            Dim sqlNumericVersion As Integer

            If Integer.TryParse(vVersion, sqlNumericVersion) Then
                Select Case sqlNumericVersion
                    Case 10
                        Return SqlVersion.Sql100
                    Case 11
                        Return SqlVersion.Sql110
                    Case 12
                        Return SqlVersion.Sql120
                    Case 13
                        Return SqlVersion.Sql130
                    Case 14
                        Return SqlVersion.Sql140
                    Case Is > 14
                        Return SqlVersion.Sql150
                    Case Else
                        Return SqlVersion.Sql100
                End Select
            Else
                Return SqlVersion.Sql100
            End If
        Catch ex As Exception
            Return SqlVersion.Sql100
        End Try


    End Function

    ''' <summary>
    ''' Applies the template's new header of each customizable procedure or function to the client's
    ''' body, using ParseadorScriptPersonalizado. In update mode the pairs come from a template
    ''' procedure; in custom-process mode they come from a dacpac file. Each object's error is
    ''' logged and the next object is processed.
    ''' </summary>
    Public Sub ActualizaParametrosPersonalizados(Optional aDacPacPath As String = Nothing)
        Try

            Dim vSqlVersion As SqlVersion = GetSqlVersion()

            If gModo = eModoEjecucion.eModoActualizar Then
                If CLng(pCnVacia.Valor("SELECT ISNULL(MIN(object_id),0) FROM sys.objects WHERE name='zActualizador_ParametrosProcesosPersonalizados'")) <> 0 Then
                    ' Each returned row gives the object Name, Type and both definitions,
                    ' ScriptCliente and ScriptVacia. Both database names are passed as quoted
                    ' literals.
                    Dim tbProcesos As DataTable = pCnVacia.DataTable("EXEC zActualizador_ParametrosProcesosPersonalizados " & Renravia.Utilidades.Util.SQLString(pBBDDCliente) & "," & Renravia.Utilidades.Util.SQLString(pBBDDVacia))
                    If Not tbProcesos Is Nothing Then
                        For Each drScript As DataRow In tbProcesos.Rows
                            Dim ScriptCliente As String = drScript("ScriptCliente")
                            Dim scriptVacia As String = drScript("ScriptVacia")
                            Dim alterScript As String = Nothing
                            Dim mensajeError As String = Nothing
                            ' Type is trimmed because the object type codes may be padded, for
                            ' example "P ". Only procedures and the three function kinds get a
                            ' merge script.
                            Select Case drScript("Type").ToString.Trim()
                                Case "P"
                                    alterScript = ParseadorScriptPersonalizado.ProcesaStoredProcedure(vSqlVersion, drScript("Name").ToString, scriptVacia, ScriptCliente, mensajeError)
                                Case "TF", "IF", "FN"
                                    alterScript = ParseadorScriptPersonalizado.ProcesaFuncion(vSqlVersion, drScript("Name").ToString, scriptVacia, ScriptCliente, mensajeError)
                                Case Else
                                    Dim vMensaje As New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, drScript("Name"), $"Tipo de objeto {drScript("Type")} no válido para actualización de parametro", "")
                                    AñadeMensaje(vMensaje)
                            End Select

                            ' A parser error is logged, and a merge script it returned is still
                            ' run below.
                            If Not mensajeError Is Nothing Then
                                Dim vMensaje As New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, drScript("Name").ToString, mensajeError, "")
                                AñadeMensaje(vMensaje)
                            End If

                            ' A failed ALTER is logged with its script, and the loop moves on to
                            ' the next row.
                            If Not alterScript Is Nothing Then
                                Try
                                    pCnCliente.ExecuteSqlWithError(alterScript)
                                Catch ex As Exception
                                    Dim vMensaje As New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, drScript("Name"), "Actualización de parámetros de proceso personalizado", alterScript)
                                    AñadeMensaje(vMensaje)
                                End Try
                            End If

                        Next

                    End If

                End If
            ElseIf gModo = eModoEjecucion.eModoProcesosPersonalizados Then
                ' A missing or nonexistent path throws here. The outer catch then rethrows it in
                ' console mode or shows it.
                If aDacPacPath Is Nothing OrElse File.Exists(aDacPacPath) = False Then
                    Throw New ArgumentException("Fichero DacPac no encontrado")
                End If
                ActualizaEstado("Cargando DacPac", 0)
                ' Loads the dacpac model into memory and takes its procedures and its scalar and
                ' table-valued functions.
                Dim ScriptObjects = New Model.TSqlModel(aDacPacPath, DacSchemaModelStorageType.Memory).GetObjects(Model.DacQueryScopes.All, Model.ModelSchema.Procedure, Model.ModelSchema.ScalarFunction, Model.ModelSchema.TableValuedFunction)
                Dim persList = ScriptObjects.Where(Function(obj)
                                                       Dim esPersonalizado As Boolean = False
                                                       ' Keeps objects that have an extended property whose
                                                       ' last name part is RENRAVIA_TIPO, in any case, with
                                                       ' the value PERS. The filter is evaluated lazily
                                                       ' when the For Each below walks persList.
                                                       Dim elemt = obj.GetChildren(Model.DacQueryScopes.All).Where(Function(o) o.ObjectType.Name.Equals("ExtendedProperty") AndAlso o.Name.Parts.Last().ToUpper().Equals("RENRAVIA_TIPO")).FirstOrDefault()
                                                       If Not elemt Is Nothing Then
                                                           Dim aux = elemt.GetProperty(Model.ExtendedProperty.Value)

                                                           If Not aux Is Nothing Then
                                                               ' The value comes as a literal; for example N'pers'
                                                               ' is upper-cased, then loses the leading N and
                                                               ' apostrophe and the trailing apostrophe, and
                                                               ' becomes PERS.
                                                               Dim valorProp As String = aux.ToString.ToUpper().TrimStart("N"c, "'"c).TrimEnd("'"c)
                                                               If valorProp IsNot Nothing AndAlso valorProp.Equals("PERS") Then
                                                                   esPersonalizado = True
                                                               End If
                                                           End If
                                                       End If
                                                       Return esPersonalizado
                                                   End Function)
                ActualizaEstado("Modificando cabeceras de procesos personalizables", 0)
                For Each sObj In persList
                    ' The client definition is found by the last name part only, with no schema.
                    ' The object is processed only when this lookup returns a definition.
                    Dim scriptCliente As String = pCnCliente.Valor(String.Format("SELECT definition FROM sys.sql_modules where object_id=OBJECT_ID('{0}')", Replace(sObj.Name.Parts.Last(), "'", "''")))
                    If scriptCliente IsNot Nothing Then
                        ' The model's script is the new definition whose header is merged into the
                        ' client's existing body.
                        Dim scriptNuevo As String = sObj.GetScript()
                        Dim alterScript As String = Nothing
                        Dim mensajeError As String = Nothing
                        Select Case sObj.ObjectType.Name
                            Case "Procedure"
                                alterScript = ParseadorScriptPersonalizado.ProcesaStoredProcedure(vSqlVersion, sObj.Name.Parts.Last, scriptNuevo, scriptCliente, mensajeError)
                            Case "ScalarFunction", "TableValuedFunction"
                                alterScript = ParseadorScriptPersonalizado.ProcesaFuncion(vSqlVersion, sObj.Name.Parts.Last, scriptNuevo, scriptCliente, mensajeError)
                            Case Else
                                Dim vMensaje As New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, sObj.Name.Parts.Last(), $"Tipo de objeto {sObj.ObjectType.Name} no válido para actualización de parametro", "")
                                AñadeMensaje(vMensaje)
                        End Select

                        If Not mensajeError Is Nothing Then
                            Dim vMensaje As New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, sObj.Name.Parts.Last(), mensajeError, "")
                            AñadeMensaje(vMensaje)
                        End If

                        If Not alterScript Is Nothing Then
                            Try
                                pCnCliente.ExecuteSqlWithError(alterScript)
                            Catch ex As Exception
                                Dim vMensaje As New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionEstructura, sObj.Name.Parts.Last, "Actualización de parámetros de proceso personalizado", alterScript)
                                AñadeMensaje(vMensaje)
                            End Try
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            ' As in the other methods, console mode rethrows with the method name as a prefix, and
            ' otherwise the error is shown and the method ends.
            If pModoConsola Then
                Throw New Exception("Actualizador.ActualizaParametrosPersonalizados:" & ex.Message)
            Else
                MsgBox("ActualizaParametrosPersonalizados:" & ex.Message)
            End If
        End Try
    End Sub


End Class
