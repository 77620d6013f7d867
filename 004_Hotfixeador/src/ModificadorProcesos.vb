Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Dac.Model
Imports Microsoft.Data.SqlClient

''' <summary>
''' Rewrites each customizable procedure and function on the server so that it keeps the customer's
''' body under the standard header and parameters from the package.
''' </summary>
Public Class ModificadorProcesos
    Private pDacPacServer As String
    Private pDacPacDb As String
    Private pDacPacUser As String
    Private pDacPacPwd As String
    Private pDacPacConexionWindows As Boolean
    Private pDacPacFile As String
    Private pVersion As SqlVersion
    Private pCn As SqlConnection

    Public Sub New(lDacPacServer As String, lDacPacDb As String, lDacPacUser As String,
                   lDacPacPwd As String, lDacPacConexionWindows As Boolean, lDacPacFile As String)
        pDacPacServer = lDacPacServer
        pDacPacDb = lDacPacDb
        pDacPacUser = lDacPacUser
        pDacPacPwd = lDacPacPwd
        pDacPacConexionWindows = lDacPacConexionWindows
        pDacPacFile = lDacPacFile
        Dim lCn As String
        ' With Windows authentication, the user and password are not used.
        If (pDacPacConexionWindows) Then
            lCn = "Data Source=" & pDacPacServer & ";Initial Catalog=" & pDacPacDb & ";Trusted_Connection=Yes;;Trust Server Certificate=True;Encrypt=False"
        Else
            lCn = "Data Source=" & pDacPacServer & ";Initial Catalog=" & pDacPacDb & ";Persist Security Info=True;User ID=" & pDacPacUser & ";Password=" & pDacPacPwd & ";Trust Server Certificate=True;Encrypt=False"
        End If
        pCn = New SqlConnection(lCn)

        ' Opening here means a bad server or bad credentials fail when the object is built, before
        ' any package is loaded.
        pCn.Open()
        pVersion = GetSqlVersion()
    End Sub

    Private Function Valor(sql As String) As Object
        Dim ret As Object
        Try
            Dim cmd As New SqlCommand(sql, pCn)
            If (pCn.State <> ConnectionState.Open) Then
                pCn.Open()
            End If
            ret = cmd.ExecuteScalar()
            ' The connection is open only for the length of each query. Every call reopens it if
            ' needed and closes it afterwards, including the first call made from the constructor.
            pCn.Close()
            cmd.Dispose()
            Return ret
        Catch ex As Exception
            Throw New Exception(String.Format("Error ejecutando consulta:{0}", sql), ex)
        End Try
    End Function

    Private Sub Execute(sql As String)
        Try
            Dim cmd As New SqlCommand(sql, pCn)
            If (pCn.State <> ConnectionState.Open) Then
                pCn.Open()
            End If
            cmd.ExecuteNonQuery()
            pCn.Close()
            cmd.Dispose()
        Catch ex As Exception
            Throw New Exception(String.Format("Error ejecutando consulta:{0}", sql), ex)
        End Try
    End Sub

    Public Sub ActualizaParametrosPersonalizados()
        Try
            If pDacPacFile Is Nothing OrElse (Not System.IO.File.Exists(pDacPacFile)) Then
                Throw New ArgumentException("Fichero DacPac no encontrado")
            End If
            'Obtiene objetos del proyecto
            Console.WriteLine("Cargando DacPac")
            Dim objetosProyecto As IEnumerable(Of TSqlObject)
            Dim model As New TSqlModel(pDacPacFile, DacSchemaModelStorageType.File)
            objetosProyecto = model.GetObjects(DacQueryScopes.All, New ModelTypeClass() {ModelSchema.Procedure _
                                          , ModelSchema.ScalarFunction _
                                          , ModelSchema.TableValuedFunction _
                                          })

            Dim objetosDac = objetosProyecto.Where(
                        Function(obj)
                            Dim valor As Boolean = False
                            ' An object counts as customizable only if it has the extended
                            ' property RENRAVIA_TIPO, with the name compared in any case, and its
                            ' value normalizes to PERS.
                            Dim lProp As TSqlObject = obj.GetChildren(DacQueryScopes.All).Where(Function(o) o.ObjectType.Name.Equals("ExtendedProperty") AndAlso o.Name.Parts.Last().ToUpper().Equals("RENRAVIA_TIPO")).FirstOrDefault
                            If lProp IsNot Nothing Then
                                Dim lPropValue = lProp.GetProperty(ExtendedProperty.Value)
                                If lProp IsNot Nothing Then
                                    ' The value comes back as a literal. For example, N'pers' is
                                    ' uppercased to N'PERS', loses the leading N and quote, then
                                    ' the trailing quote, and becomes PERS.
                                    Dim lPropBody As String = lPropValue.ToString.ToUpper.TrimStart("N"c, "'"c).TrimEnd("'"c)
                                Select Case lPropBody
                                    Case "PERS"
                                        valor = True
                                End Select

                                End If
                            End If
                            Return valor
                        End Function)

            Console.WriteLine("Modificando cabeceras de procesos personalizables")
            ' Failures are counted without stopping the loop. Every customizable object is
            ' attempted, and one exception is raised at the end if any of them failed.
            Dim lErrores As Boolean = False
            For Each DacObject As TSqlObject In objetosDac
                ' The lookup uses the schema-qualified name. Quotes are doubled to keep the name
                ' inside the literal. When the object does not exist on the server, no row comes
                ' back and the object is skipped.
                Dim lScriptCliente As String = Valor(String.Format("SELECT definition FROM sys.sql_modules where object_id=OBJECT_ID('{0}')", DacObject.Name.ToString().Replace("'", "''")))
                If lScriptCliente IsNot Nothing Then
                    Dim lScriptProyecto As String = DacObject.GetScript
                    Dim lScriptResultado As String = Nothing
                    Dim lError As String = Nothing
                    Select Case DacObject.ObjectType.Name
                        ' Object type names here must match the classes requested from the model.
                        ' Any other type is logged and counted as a failure.
                        Case "Procedure"
                            lScriptResultado = ParseadorScriptPersonalizado.ProcesaStoredProcedure(pVersion, DacObject.Name.Parts.Last(), lScriptProyecto, lScriptCliente, lError)
                        Case "ScalarFunction", "TableValuedFunction"
                            lScriptResultado = ParseadorScriptPersonalizado.ProcesaFuncion(pVersion, DacObject.Name.Parts.Last(), lScriptProyecto, lScriptCliente, lError)
                        Case Else
                            Console.WriteLine(String.Format("ERROR. Tipo de objeto {0} no válido para actualización de parametro", DacObject.ObjectType.Name))
                            lErrores = True
                    End Select
                    ' When processing fails, the result is Nothing and the error is set, so
                    ' nothing is executed for that object.
                    If lError IsNot Nothing Then
                        Console.WriteLine(String.Format("ERROR procesando objeto: {0}.{1}", DacObject.Name.Parts.Last(), lError))
                        lErrores = True
                    End If
                    If lScriptResultado IsNot Nothing Then
                        Try
                            Execute(lScriptResultado)
                        Catch ex As Exception
                            Console.WriteLine(String.Format("ERROR procesando objeto: {0}.{1}.{2}", DacObject.Name.Parts.Last(), lScriptResultado, ex))
                            lErrores = True
                        End Try
                    End If
                End If
            Next
            If lErrores Then
                Throw New Exception("Se produjeron errores al actualizar los parámetros de los procesos personalizados")
            End If
        Catch ex As Exception
            Throw New Exception("Actualizador.ActualizaParametrosPersonalizados:" & ex.Message)
        Finally
            ' The connection is disposed here, so each instance can run this update only once.
            If pCn.State <> ConnectionState.Closed Then
                pCn.Close()
            End If
            pCn.Dispose()
        End Try
    End Sub

    Private Function GetSqlVersion() As SqlVersion
        Dim lVer As String
        Dim lVerInt As Integer
        Try
            lVer = Valor("SELECT SERVERPROPERTY('productversion')")
            ' productversion looks like 13.0.5026.0. Only the major number, 13, is kept, and it
            ' maps to Sql130.
            If (lVer.IndexOf(".") <> -1) Then
                lVer = lVer.Split(".")(0)
            End If
            If Integer.TryParse(lVer, lVerInt) Then
                Select Case lVerInt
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
                    ' Any major version above 14 is treated as Sql150, the newest grammar that
                    ' GetParser maps.
                    Case Is > 14
                        Return SqlVersion.Sql150
                    Case Else
                        Return SqlVersion.Sql100
                End Select
            Else
                Return SqlVersion.Sql100
            End If
        Catch ex As Exception
            ' If the query or the parse fails, the oldest supported grammar is used instead of an
            ' error being raised.
            Return SqlVersion.Sql100
        End Try
    End Function
End Class

''' <summary>
''' Builds the ALTER script from the standard header taken from the package and the customer's own
''' body taken from the server.
''' </summary>
Public Class ParseadorScriptPersonalizado

    ''' <summary>
    ''' Obtiene parser de T-SQL en base a la versión de SQL
    ''' </summary>
    ''' <param name="aVersion">Versión de SqlServer</param>
    ''' <returns>Parser</returns>
    ''' <remarks></remarks>
    Public Shared Function GetParser(ByVal aVersion As SqlVersion) As TSqlParser
        ' Only the six versions that GetSqlVersion can return are mapped here.
        Select Case aVersion
            Case SqlVersion.Sql100
                Return New TSql100Parser(False)
            Case SqlVersion.Sql110
                Return New TSql110Parser(False)
            Case SqlVersion.Sql120
                Return New TSql120Parser(False)
            Case SqlVersion.Sql130
                Return New TSql130Parser(False)
            Case SqlVersion.Sql140
                Return New TSql140Parser(False)
            Case SqlVersion.Sql150
                Return New TSql150Parser(False)
        End Select
    End Function

    ''' <summary>
    ''' Index of the AS that starts the body: the last AS before the body's first token. An AS of
    ''' the header (a parameter's, EXECUTE AS) comes before it. 001's parser uses it too.
    ''' </summary>
    Public Shared Function AsDelCuerpo(ByVal aCreate As ProcedureStatementBodyBase) As Integer
        Dim lCuerpo As TSqlFragment = If(If(CType(aCreate.StatementList, TSqlFragment), aCreate.MethodSpecifier), TryCast(TryCast(aCreate, FunctionStatementBody)?.ReturnType, SelectFunctionReturnType)?.SelectStatement)
        Dim lToken As Integer = lCuerpo.FirstTokenIndex - 1
        While aCreate.ScriptTokenStream(lToken).TokenType <> TSqlTokenType.As
            lToken -= 1
        End While
        Return lToken
    End Function

    ''' <summary>
    ''' Procesa script de cliente, reemplazando la cabecera del procedimiento por la del procedimiento estándar
    ''' </summary>
    ''' <param name="aVersion">Versión de SqlServer</param>
    ''' <param name="aObjeto">Nombre del objeto</param>
    ''' <param name="aScriptVacia">Script de base de datos de proyecto</param>
    ''' <param name="aScriptCliente">Script de base de datos de cliente</param>
    ''' <param name="aError">Texto de error a devolver por la función</param>
    ''' <returns>Script modificado</returns>
    ''' <remarks></remarks>
    Public Shared Function ProcesaStoredProcedure(ByVal aVersion As SqlVersion, ByVal aObjeto As String, ByVal aScriptVacia As String _
                                     , ByVal aScriptCliente As String, ByRef aError As String) As String
        Try
            Dim srCliente, srEstandar As IO.StringReader
            Dim parser As TSqlParser
            Dim erroresCliente, erroresEstandar As IList(Of ParseError)
            Dim scriptCliente, scriptEstandar As TSqlScript
            Dim createProcedureEstandar, createProcedureCliente As CreateProcedureStatement

            'Obtenemos parser en base a la versión de SQL Server
            srCliente = New IO.StringReader(aScriptCliente)
            srEstandar = New IO.StringReader(aScriptVacia)
            parser = GetParser(aVersion)

            'Parseamos ambos textos
            erroresCliente = Nothing
            erroresEstandar = Nothing
            ' Both scripts are parsed with the grammar that matches the connected server, so
            ' syntax that server accepts will parse.
            scriptCliente = parser.Parse(srCliente, erroresCliente)
            scriptEstandar = parser.Parse(srEstandar, erroresEstandar)

            'Comprobamos errores
            If erroresCliente IsNot Nothing AndAlso erroresCliente.Count > 0 Then
                Throw New Exception(String.Format("Script de cliente no válido. Objeto: {0}, Línea: {1}, Columna: {2}, Mensaje: {3}" _
                               , aObjeto, erroresCliente.First.Line, erroresCliente.First.Column, erroresCliente.First.Message))
            End If
            If erroresEstandar IsNot Nothing AndAlso erroresEstandar.Count > 0 Then
                Throw New Exception(String.Format("Script estándar no válido. Objeto: {0}, Línea: {1}, Columna: {2}, Mensaje: {3}" _
                               , aObjeto, erroresEstandar.First.Line, erroresEstandar.First.Column, erroresEstandar.First.Message))
            End If
            ' The customer's definition must parse to exactly one batch. Only the statements in
            ' that batch are searched.
            If scriptCliente.Batches.Count <> 1 Then
                Throw New Exception("Script de cliente no válido. Debe contener un único batch")
            End If

            'Buscamos el statement que modifica el procedimiento en ambos scripts
            createProcedureEstandar = scriptEstandar.Batches.First.Statements.Where(Function(ss) TypeOf ss Is CreateProcedureStatement).FirstOrDefault
            If createProcedureEstandar Is Nothing Then
                Throw New Exception("Script estándar no válido. No se encontró statement CREATE PROCEDURE")
            End If
            createProcedureCliente = Nothing

            'Recorremos statements del script de cliente para encontrar el statement de creación del procedimiento. Obtenemos el texto del cliente hasta el AS
            Dim sb As New Text.StringBuilder

            For Each lBatch As TSqlBatch In scriptCliente.Batches
                For Each lStatement As TSqlStatement In lBatch.Statements
                    If TypeOf lStatement Is CreateProcedureStatement Then
                        createProcedureCliente = lStatement
                        'Statement de cabecera del procedimiento o función. Cogemos desde el inicio hasta el AS del cuerpo
                        For lToken As Integer = 0 To AsDelCuerpo(createProcedureEstandar) - 1
                            Select Case createProcedureEstandar.ScriptTokenStream.Item(lToken).TokenType
                                Case TSqlTokenType.Create
                                    sb.Append("ALTER")
                                Case Else
                                    sb.Append(createProcedureEstandar.ScriptTokenStream(lToken).Text)
                            End Select
                        Next
                        'Cogemos a partir del AS del cuerpo
                        Dim lInicioDefinicion As Boolean = False
                        ' The customer's body is copied from the first block comment or the AS of
                        ' the body in its own statement through its last token. Everything else,
                        ' comments before CREATE and the customer's own header and parameters, is
                        ' dropped and replaced by the standard header built above.
                        Dim lAsCuerpo As Integer = AsDelCuerpo(createProcedureCliente)
                        For lToken As Integer = createProcedureCliente.FirstTokenIndex To createProcedureCliente.LastTokenIndex
                            Dim lTipoToken As TSqlTokenType = createProcedureCliente.ScriptTokenStream(lToken).TokenType
                            If lInicioDefinicion Then
                                sb.Append(createProcedureCliente.ScriptTokenStream(lToken).Text)
                            ElseIf lToken = lAsCuerpo OrElse lTipoToken = TSqlTokenType.MultilineComment Then
                                ' The first of these starts the body and is kept. Every later token
                                ' is appended unchanged, whatever its type.
                                lInicioDefinicion = True
                                sb.Append(createProcedureCliente.ScriptTokenStream(lToken).Text)
                            End If
                        Next
                    End If
                Next
            Next
            If createProcedureCliente Is Nothing Then
                Throw New Exception("Script estándar no válido. No se encontró statement CREATE PROCEDURE")
            Else
                'Devolvemos procedimiento modificado
                Return sb.ToString()
            End If
        Catch ex As Exception
            ' Errors are returned through aError with a Nothing result instead of being thrown, so
            ' the caller can log the error and continue with the next object.
            aError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Procesa script de cliente, reemplazando la cabecera del procdimiento por la del procedimiento estándar
    ''' </summary>
    ''' <param name="aVersion">Versión de SqlServer</param>
    ''' <param name="aObjeto">Nombre del objeto</param>
    ''' <param name="aScriptVacia">Script de base de datos de proyecto</param>
    ''' <param name="aScriptCliente">Script de base de datos de cliente</param>
    ''' <param name="aError">Texto de error a devolver por la función</param>
    ''' <returns>Script modificado</returns>
    ''' <remarks></remarks>
    Public Shared Function ProcesaFuncion(ByVal aVersion As SqlVersion, ByVal aObjeto As String, ByVal aScriptVacia As String _
                                     , ByVal aScriptCliente As String, ByRef aError As String) As String
        Try
            Dim srCliente, srEstandar As IO.StringReader
            Dim parser As TSqlParser
            Dim erroresCliente, erroresEstandar As IList(Of ParseError)
            Dim scriptCliente, scriptEstandar As TSqlScript
            Dim createFunctionEstandar, createFunctionCliente As CreateFunctionStatement

            'Obtenemos parser en base a la versión de SQL Server
            srCliente = New IO.StringReader(aScriptCliente)
            srEstandar = New IO.StringReader(aScriptVacia)
            parser = GetParser(aVersion)

            'Parseamos ambos textos
            erroresCliente = Nothing
            erroresEstandar = Nothing
            scriptCliente = parser.Parse(srCliente, erroresCliente)
            scriptEstandar = parser.Parse(srEstandar, erroresEstandar)

            'Comprobamos errores
            If erroresCliente IsNot Nothing AndAlso erroresCliente.Count > 0 Then
                Throw New Exception(String.Format("Script de cliente no válido. Objeto: {0}, Línea: {1}, Columna: {2}, Mensaje: {3}" _
                               , aObjeto, erroresCliente.First.Line, erroresCliente.First.Column, erroresCliente.First.Message))
            End If
            If erroresEstandar IsNot Nothing AndAlso erroresEstandar.Count > 0 Then
                Throw New Exception(String.Format("Script estándar no válido. Objeto: {0}, Línea: {1}, Columna: {2}, Mensaje: {3}" _
                               , aObjeto, erroresEstandar.First.Line, erroresEstandar.First.Column, erroresEstandar.First.Message))
            End If
            If scriptCliente.Batches.Count <> 1 Then
                Throw New Exception("Script de cliente no válido. Debe contener un único batch")
            End If

            'Buscamos el statement que modifica el procedimiento en ambos scripts
            createFunctionEstandar = scriptEstandar.Batches.First.Statements.Where(Function(ss) TypeOf ss Is CreateFunctionStatement).FirstOrDefault
            If createFunctionEstandar Is Nothing Then
                Throw New Exception("Script estándar no válido. No se encontró statement CREATE FUNCTION")
            End If
            createFunctionCliente = Nothing

            'Recorremos statements del script de cliente para encontrar el statement de creación del procedimiento. Obtenemos el texto del cliente hasta el AS
            Dim sb As New Text.StringBuilder

            For Each lBatch As TSqlBatch In scriptCliente.Batches
                For Each lStatement As TSqlStatement In lBatch.Statements
                    If TypeOf lStatement Is CreateFunctionStatement Then
                        createFunctionCliente = lStatement
                        'Statement de cabecera del procedimiento o función. Cogemos desde el inicio hasta el AS del cuerpo
                        For lToken As Integer = 0 To AsDelCuerpo(createFunctionEstandar) - 1
                            Select Case createFunctionEstandar.ScriptTokenStream.Item(lToken).TokenType
                                Case TSqlTokenType.Create
                                    sb.Append("ALTER")
                                Case Else
                                    sb.Append(createFunctionEstandar.ScriptTokenStream(lToken).Text)
                            End Select
                        Next
                        'Cogemos a partir del AS del cuerpo
                        Dim lInicioDefinicion As Boolean = False
                        Dim lAsCuerpo As Integer = AsDelCuerpo(createFunctionCliente)
                        For lToken As Integer = createFunctionCliente.FirstTokenIndex To createFunctionCliente.LastTokenIndex
                            Dim lTipoToken As TSqlTokenType = createFunctionCliente.ScriptTokenStream(lToken).TokenType
                            If lInicioDefinicion Then
                                sb.Append(createFunctionCliente.ScriptTokenStream(lToken).Text)
                            ElseIf lToken = lAsCuerpo OrElse lTipoToken = TSqlTokenType.MultilineComment Then
                                ' The first of these starts the body and is kept. Every later token
                                ' is appended unchanged, whatever its type.
                                lInicioDefinicion = True
                                sb.Append(createFunctionCliente.ScriptTokenStream(lToken).Text)
                            End If
                        Next
                    End If
                Next
            Next
            If createFunctionCliente Is Nothing Then
                Throw New Exception("Script estándar no válido. No se encontró statement CREATE FUNCTION")
            Else
                'Devolvemos procedimiento modificado
                Return sb.ToString()
            End If
        Catch ex As Exception
            aError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
