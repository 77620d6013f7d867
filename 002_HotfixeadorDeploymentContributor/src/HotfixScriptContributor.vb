' Rewrites the DacFx deployment plan into a hotfix script that can be run again, but only while
' the shared Operate flag is on. OnExecute walks the plan's linked list of steps. It swaps each
' create step for a guarded script built by the Get*Script helpers, and turns changed user types
' into ZCambiaTipoDatoTabla calls. It also removes the drop, alter and SQLCMD steps that those
' calls or the hotfix runner make unnecessary. OnExecute reads the shared Diferencias list, so it
' must already hold the comparison's differences. deployContext is set on each run and is the
' source model that GetRenraviaTipoFromObject queries.
Imports System.Text
Imports Microsoft.SqlServer.Dac.Deployment
Imports Microsoft.SqlServer.Dac.Compare
Imports Microsoft.SqlServer.Dac.Model
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports System.IO.Packaging

''' <summary>
''' The first argument is the contributor id that deployment options must list for DacFx to load
''' this modifier.
''' </summary>
<ExportDeploymentPlanModifier("HotfixeadorDeploymentContributor.HotfixScriptContributor", "1.0.0.0")>
Public Class HotfixScriptContributor
    Inherits DeploymentPlanModifier

    ''' <summary>
    ''' Shared gate. While it is False, OnExecute returns without touching the plan, so ordinary
    ''' deployments in the same process are unaffected.
    ''' </summary>
    Public Shared Operate As Boolean = False
    ''' <summary>
    ''' Reset at the start of every OnExecute and set to whatever was thrown while rewriting, so the
    ''' caller can read it after DacFx has swallowed the error.
    ''' </summary>
    Public Shared ContributorException As Exception = Nothing
    ''' <summary>
    ''' Contexto del contributor
    ''' </summary>
    Public Shared deployContext As DeploymentPlanContributorContext
    ''' <summary>
    ''' Listado de cambios entre target y source
    ''' </summary>
    Public Shared Diferencias As IEnumerable(Of SchemaDifference)
    Private pDebug As Boolean
    ''' <summary>
    ''' Generador de scripts a partir de objetos Fragment/Statement que tenga referencias a objetos de bbdd, con lo cual es requerido establecer como fuente el modelo de origen.
    ''' </summary>
    Private pGenerador As Sql100ScriptGenerator = Nothing

    ''' <summary>
    ''' Solo actúa con Operate activo (lo activa el generador del hotfix). Cambia los pasos de creación por
    ''' scripts que pueden ejecutarse de nuevo y quita los pasos SQLCMD, que la aplicación del hotfix no ejecuta.
    ''' DacFx se traga las excepciones en la comparación, por eso se guardan en ContributorException.
    ''' </summary>
    Protected Overrides Sub OnExecute(context As DeploymentPlanContributorContext)
        ' Cleared before the Operate check, so a run that does nothing never leaves an exception
        ' from an earlier run behind.
        ContributorException = Nothing
        If Not Operate Then Return
        Try
            InitializeContext(context)
            ' A fresh generator per run turns ScriptDom fragments (types, column, index and
            ' constraint definitions, default expressions) back into T-SQL text for the Z* calls.
            Me.pGenerador = New Sql100ScriptGenerator()
            'Objetos que cambian: un tipo que cambia se pasa a ZCambiaTipoDatoTabla
            Dim cambiados As List(Of String) = Diferencias.Where(Function(d) d.UpdateAction = SchemaUpdateAction.Change AndAlso d.SourceObject IsNot Nothing).Select(Function(d) d.SourceObject.Name.ToString).ToList
            ' The plan is a linked list that is edited while it is walked.
            Dim [step] As DeploymentStep = context.PlanHandle.Head
            While [step] IsNot Nothing
                Dim currentStep As DeploymentStep = [step]
                ' Next is read before the current step is replaced or removed, because AddBefore
                ' and Remove relink the list around currentStep.
                [step] = [step].Next
                Dim nuevo As DeploymentStep = Nothing
                Dim quitar As Boolean = False
                ' Tables are always rewritten, and types only as the cambiado flag decides. Other
                ' created objects, such as indexes, leave nuevo as Nothing and stay in the plan
                ' unchanged.
                If TypeOf currentStep Is CreateElementStep Then
                    Dim createStep As CreateElementStep = CType(currentStep, CreateElementStep)
                    Dim cambiado As Boolean = cambiados.Contains(createStep.SourceElement.Name.ToString)
                    Select Case createStep.SourceElement.ObjectType.Name
                        Case "Table"
                            nuevo = New DeploymentScriptStep(GetCreateTableScript(createStep))
                        Case "DataType"
                            ' A changed type becomes one ZCambiaTipoDatoTabla call. An unchanged
                            ' type becomes a CREATE that is skipped when the type already exists.
                            nuevo = If(cambiado, GetDataTypeStep(GetListOfStatements(createStep)), New DeploymentScriptStep(GetDataTypeBeginEndScript(createStep)))
                        Case "TableType"
                            nuevo = If(cambiado, GetTableTypeStep(GetListOfStatements(createStep)), New DeploymentScriptStep(GetDataTypeBeginEndScript(createStep)))
                        Case "Procedure", "View", "TableValuedFunction", "ScalarFunction"
                            nuevo = New DeploymentScriptStep(GetBeginEndScript(createStep))
                    End Select
                ElseIf TypeOf currentStep Is DropElementStep Then
                    'DacFx borra el tipo que cambia antes de crearlo de nuevo; ZCambiaTipoDatoTabla hace ambas cosas
                    Dim tipo As TSqlObject = CType(currentStep, DropElementStep).TargetElement
                    ' Drops of other objects, and of types that did not change, stay in the plan.
                    quitar = (tipo.ObjectType.Name.Equals("DataType") OrElse tipo.ObjectType.Name.Equals("TableType")) AndAlso cambiados.Contains(tipo.Name.ToString)
                ElseIf TypeOf currentStep Is AlterElementStep Then
                    'Desvincular/revincular las columnas de un tipo que cambia
                    Dim tabla As TSqlObject = CType(currentStep, AlterElementStep).SourceElement
                    ' The whole alter step is removed if any of its ALTER TABLE ... ALTER COLUMN
                    ' statements targets a column whose data type is in cambiados. The column is
                    ' matched by comparing its last name part with the statement's column
                    ' identifier, case-sensitively.
                    quitar = GetListOfStatements(CType(currentStep, AlterElementStep)).Any(Function(s) TypeOf s Is AlterTableAlterColumnStatement AndAlso
                        tabla.GetReferenced(Table.Columns).Where(Function(c) c.Name.Parts.Last.Equals(CType(s, AlterTableAlterColumnStatement).ColumnIdentifier.Value)).
                        SelectMany(Function(c) c.GetReferenced(Column.DataType)).Any(Function(t) cambiados.Contains(t.Name.ToString)))
                Else
                    'Pasos SQLCMD de la cabecera (:setvar, :on error exit, comprobación de SQLCMD, USE [$(DatabaseName)]);
                    'en los demás pasos (comprobación de las restricciones nuevas) se quitan los lotes con variables SQLCMD
                    Dim texto As String = String.Join(vbLf, currentStep.GenerateTSQL)
                    ' Header steps are recognised by their text markers, or by being a
                    ' SqlChangeDatabaseStep, and are removed outright.
                    quitar = TypeOf currentStep Is SqlChangeDatabaseStep OrElse texto.Contains(":setvar") OrElse texto.Contains(":on error") OrElse texto.Contains("$(__IsSqlCmdEnabled)")
                    ' Other steps are kept, but every line that mentions a SQLCMD variable is
                    ' dropped, so a line containing $(DatabaseName) disappears and the remaining
                    ' lines stay.
                    If Not quitar AndAlso texto.Contains("$(") Then nuevo = New DeploymentScriptStep(currentStep.GenerateTSQL.Where(Function(l) Not l.Contains("$(")))
                End If
                ' The replacement is inserted before the original, so it keeps the original's
                ' place in the execution order.
                If nuevo IsNot Nothing Then AddBefore(context.PlanHandle, currentStep, nuevo)
                ' A step is removed when it was replaced or marked for removal. Otherwise it stays
                ' as DacFx generated it.
                If nuevo IsNot Nothing OrElse quitar Then Remove(context.PlanHandle, currentStep)
            End While
        Catch ex As Exception
            ContributorException = ex
            ' Rethrown after being stored, so DacFx still sees the failure.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the ZCambiaTipoDatoTabla call for an alias type. The call takes the type name, the
    ''' generator's text for its base type, NULL or NOT NULL, a fixed 0 and an empty default, giving
    ''' 'MiTipo','&lt;base type&gt;','NOT NULL',0,''.
    ''' </summary>
    Private Function GetDataTypeStep(statements As List(Of TSqlStatement)) As DeploymentScriptStep
        Try
            'Sacamos el tipo de dato original
            Dim createStatement As CreateTypeUddtStatement = statements.Where(Function(s) TypeOf s Is CreateTypeUddtStatement).FirstOrDefault

            If createStatement Is Nothing Then Throw New InvalidOperationException("No se encontró statement de creación para el tipo")

            ' Only the last identifier is passed, so the schema does not reach the call.
            Dim nombreTipo As String = createStatement.Name.Identifiers.Last.Value
            Dim dataType As SqlDataTypeReference = createStatement.DataType

            Dim descrip As String = Nothing
            Me.pGenerador.GenerateScript(dataType, descrip)


            Dim nulo As String = If(createStatement.NullableConstraint.Nullable, "NULL", "NOT NULL")
            Dim nuevoDefault As String = ""

            Dim paso As String = $"EXEC ZCambiaTipoDatoTabla '{nombreTipo}','{descrip}','{nulo}',0,'{nuevoDefault}' "

            ' The step's properties are set to the same values that were written into the EXEC
            ' text.
            Dim resultado As New ZCambiaTipoDatoTablaStep(paso)

            resultado.TipoDatoOld = nombreTipo
            resultado.Descrip = descrip
            resultado.TipoNull = nulo
            resultado.IgnorarErrores = False
            resultado.NuevoDefault = nuevoDefault

            Return resultado
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the ZCambiaTipoDatoTabla call for a table type. The second argument is the whole
    ''' definition as one string: the columns, then the indexes, then the table constraints, each
    ''' followed by a comma. The nullability and default arguments are left empty.
    ''' </summary>
    Private Function GetTableTypeStep(statements As List(Of TSqlStatement)) As DeploymentScriptStep
        Try

            'Sacamos el tipo de dato original
            Dim createStatement As CreateTypeTableStatement = statements.Where(Function(s) TypeOf s Is CreateTypeTableStatement).FirstOrDefault

            If createStatement Is Nothing Then Throw New InvalidOperationException("No se encontró statement de creación para el tipo")

            Dim nombre As String = createStatement.Name.Identifiers.Last.Value
            Dim definicion As TableDefinition = createStatement.Definition
            Dim contenido As New StringBuilder
            For Each colDef As ColumnDefinition In definicion.ColumnDefinitions
                Dim ssql As String = ""
                Me.pGenerador.GenerateScript(colDef, ssql)
                contenido.Append(ssql & ",")
            Next

            For Each ind As IndexDefinition In definicion.Indexes
                Dim ssql As String = ""
                Me.pGenerador.GenerateScript(ind, ssql)
                contenido.Append(ssql & ",")
            Next
            For Each cons As ConstraintDefinition In definicion.TableConstraints
                Dim ssql As String = ""
                Me.pGenerador.GenerateScript(cons, ssql)
                contenido.Append(ssql & ",")
            Next

            Dim nulo As String = ""
            Dim nuevoDefault As String = ""

            Dim definicionSTR As String = contenido.ToString
            ' Drops the trailing comma left by the last definition, so 'Id INT,' becomes 'Id INT'.
            definicionSTR = definicionSTR.Substring(0, definicionSTR.Length - 1)
            ' Single quotes inside the definition are doubled, because it is passed as a quoted
            ' literal.
            Dim paso As String = $"EXEC ZCambiaTipoDatoTabla '{nombre}','{definicionSTR.Replace("'", "''")}','{nulo}',0,'{nuevoDefault}' "

            ' Unlike the alias-type path, the result is a plain DeploymentScriptStep with no typed
            ' properties.
            Return New DeploymentScriptStep(paso)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Sub InitializeContext(context As DeploymentPlanContributorContext)
        Try
            ' Stored in the shared field so that GetRenraviaTipoFromObject can query
            ' deployContext.Source without taking the context as an argument.
            deployContext = context
        Catch ex As Exception
            Console.WriteLine($"HotfixScriptContributor.InitializeContext.ERROR:{ex.ToString}")
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Flattens the statements of every batch of the step's script into one list. It returns
    ''' Nothing, not an empty list, when the step has no script or the script has no batches.
    ''' </summary>
    Public Function GetListOfStatements(deployStep As DeploymentScriptDomStep) As List(Of TSqlStatement)
        Try
            'Get the script DOM for the deployment step
            Dim lista As List(Of TSqlStatement) = Nothing
            If deployStep.Script IsNot Nothing Then
                For Each batch In CType(deployStep.Script, TSqlScript).Batches
                    ' The list is created on the first batch, which is why a script without
                    ' batches yields Nothing.
                    If lista Is Nothing Then lista = New List(Of TSqlStatement)
                    lista.AddRange(batch.Statements)
                Next
            End If
            Return lista
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetListOfStatements:" & ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' Only the first two members have explicit values. The rest continue implicitly from 1, so
    ''' Personalizable is 2 and Codificado is 6.
    ''' </summary>
    Private Enum eRenraviaTipo
        eRenraviaTipoNoEstablecido = 0
        eRenraviaTipoEstandar = 1
        eRenraviaTipoPersonalizable
        eRenraviaTipoConfigurable
        eRenraviaTipoArtConf
        eRenraviaTipoSistema
        eRenraviaTipoCodificado
    End Enum
    ''' <summary>
    ''' Finds the source-model object by object type name and full name, then its extended property
    ''' whose last name part, uppercased, is RENRAVIA_TIPO. The value is mapped to the enum, and a
    ''' missing object, a missing property or an unknown value all give eRenraviaTipoNoEstablecido.
    ''' deployContext must have been set by OnExecute first.
    ''' </summary>
    Private Function GetRenraviaTipoFromObject(ByVal type As String, name As String) As eRenraviaTipo
        Try
            Dim resultado As eRenraviaTipo = eRenraviaTipo.eRenraviaTipoNoEstablecido

            Dim tipoDato As TSqlObject = Nothing
            tipoDato = (deployContext.Source.GetObjects(DacQueryScopes.All).Where(Function(o) o.ObjectType.Name.Equals(type) AndAlso o.Name.ToString.Equals(name))).FirstOrDefault

            If tipoDato IsNot Nothing Then
                Dim renraviaTipo As TSqlObject = tipoDato.GetChildren(DacQueryScopes.All).Where(Function(o) o.ObjectType.Name.Equals("ExtendedProperty") AndAlso o.Name.Parts.Last.ToUpper.Equals("RENRAVIA_TIPO")).FirstOrDefault

                If renraviaTipo IsNot Nothing Then
                    Dim oValor As Object = renraviaTipo.GetProperty(ExtendedProperty.Value)
                    If oValor IsNot Nothing Then
                        ' Strips the literal wrapping of the stored value. For example N'conf' is
                        ' uppercased to N'CONF', the leading N and quote are trimmed to CONF', and
                        ' the trailing quote is trimmed to CONF.
                        Dim valor As String = oValor.ToString.ToUpper.TrimStart("N"c, "'"c).TrimEnd("'"c)
                        Select Case valor
                            Case "STD"
                                resultado = eRenraviaTipo.eRenraviaTipoEstandar
                            Case "CONF"
                                resultado = eRenraviaTipo.eRenraviaTipoConfigurable
                            Case "PERS"
                                resultado = eRenraviaTipo.eRenraviaTipoPersonalizable
                            Case "ARTC"
                                resultado = eRenraviaTipo.eRenraviaTipoArtConf
                            Case "SYS"
                                resultado = eRenraviaTipo.eRenraviaTipoSistema
                            Case "COD"
                                resultado = eRenraviaTipo.eRenraviaTipoCodificado
                        End Select
                    End If
                End If
            End If

            Return resultado
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetRenraviaTipoFromObject:" & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Wraps a type's CREATE in an IF NOT EXISTS on sys.types, matched by the type's last name part
    ''' and by is_table_type (0 for alias types, 1 for table types). The schema is not checked. Any
    ''' other object type throws.
    ''' </summary>
    Private Function GetDataTypeBeginEndScript(createStep As CreateElementStep) As String
        Try
            Dim sb As New StringBuilder
            Dim tipo As String = Nothing
            Select Case createStep.SourceElement.ObjectType.Name
                Case "DataType"
                    tipo = "0"
                Case "TableType"
                    tipo = "1"
                Case Else
                    Throw New InvalidOperationException("no implementado")
            End Select
            sb.AppendLine($"IF NOT EXISTS(SELECT 1 FROM sys.types WHERE name=N'{createStep.SourceElement.Name.Parts.Last.ToString}' AND is_table_type={tipo}) BEGIN")
            For Each ssql As String In createStep.GenerateTSQL
                sb.AppendLine(ssql)
            Next
            sb.AppendLine("END")
            Return sb.ToString
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetDataTypeBeginEndScript:" & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Wraps a CREATE in an IF NOT EXISTS on sys.objects, using the object's type code and last
    ''' name part.
    ''' </summary>
    Private Function GetBeginEndScript(createStep As CreateElementStep) As String
        Try
            Dim sb As New StringBuilder
            Dim tipo As String = Nothing
            Dim execut As Boolean = False
            Select Case createStep.SourceElement.ObjectType.Name
                ' Type codes: U for a table, P, V, IF or TF for inline or multi-statement table
                ' functions, and FN for scalar functions.
                Case "Table"
                    tipo = "U"
                Case "Procedure"
                    tipo = "P"
                    execut = True
                Case "View"
                    tipo = "V"
                    execut = True
                Case "TableValuedFunction"
                    ' The function kind comes from the model metadata, because inline and
                    ' multi-statement table functions have different codes in sys.objects.
                    Dim funcTipo As FunctionType = createStep.SourceElement.GetMetadata(Of FunctionType)(TableValuedFunction.FunctionType)
                    Select Case funcTipo
                        Case FunctionType.InlineTableValuedFunction
                            tipo = "IF"
                        Case FunctionType.MultiStatementTableValuedFunction
                            tipo = "TF"
                    End Select
                    execut = True
                Case "ScalarFunction"
                    tipo = "FN"
                    execut = True
            End Select
            sb.AppendLine($"IF NOT EXISTS(SELECT 1 FROM sys.objects WHERE type=N'{tipo}' AND name=N'{createStep.SourceElement.Name.Parts.Last.ToString}') BEGIN")
            Dim impreso As Boolean = False
            For Each ssql As String In createStep.GenerateTSQL
                ' The END goes before the first GO, so the batch separator never falls inside
                ' BEGIN ... END. Lines after that GO run unguarded in their own batch.
                If impreso = False AndAlso ssql.Equals("GO") Then
                    sb.AppendLine("END")
                    impreso = True
                ElseIf execut AndAlso ssql.Contains("CREATE ") Then
                    ' Procedures, views and functions must be the only statement in their batch,
                    ' so the first element containing "CREATE " runs through EXEC('...') with its
                    ' quotes doubled. execut is then cleared, so later elements are copied as they
                    ' are.
                    ssql = $"EXEC('{vbCrLf}" & ssql.Replace("'", "''") & $"{vbCrLf}'){vbCrLf}"
                    execut = False
                End If
                sb.AppendLine(ssql)
            Next
            ' When the step has no GO, the block is closed after the last line.
            If impreso = False Then sb.AppendLine("END")
            Return sb.ToString
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetBeginEndScript:" & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the zCambiaPKTabla call from the primary key in the script's table definition. Its
    ''' arguments are the table and key names from the model, the column list, clustered as 1 or 0,
    ''' and the index options.
    ''' </summary>
    Private Function GetZCambiaPKTablaStep(aTable As TableDefinition, aPrimaryKey As TSqlObject) As ZCambiaPKTablaStep
        Try
            'EXEC zCambiaPKTabla 'CostCenterType','PK_CostCenterType','Module, CostCenterCode',0,''
            'Obtención dinámica de los campos

            Dim resultado As String = "EXEC zCambiaPKTabla '{0}','{1}','{2}',{3},'{4}'"
            Dim nombreTabla As String = aPrimaryKey.GetParent(DacQueryScopes.All).Name.Parts.Last.ToString
            Dim nombreIndice As String = aPrimaryKey.Name.Parts.Last.ToString
            Dim clustered As String = ""
            Dim campos As String = ""
            Dim ssql As String = ""
            Dim constraint As UniqueConstraintDefinition = aTable.TableConstraints.Where(Function(d) (TypeOf d Is UniqueConstraintDefinition) AndAlso CType(d, UniqueConstraintDefinition).IsPrimaryKey).FirstOrDefault
            ' Clustered is nullable. When the script does not state it, the comparison is Nothing
            ' and If takes the "0" branch.
            clustered = If(constraint.Clustered = True, "1", "0")

            For Each c As ColumnWithSortOrder In constraint.Columns
                ' Each key column is bracketed and given its direction, so Module ascending and
                ' CostCenterCode descending give "[Module] ASC,[CostCenterCode] DESC," before the
                ' trim.
                campos &= $"[{c.Column.MultiPartIdentifier.Identifiers.Last.Value}]{If(c.SortOrder.Equals(SortOrder.Descending), " DESC,", " ASC,")}"
            Next
            campos = campos.Substring(0, campos.Length - 1)
            If constraint.IndexOptions.Count > 0 Then
                For Each opt As IndexOption In constraint.IndexOptions
                    Select Case opt.OptionKind
                        Case IndexOptionKind.FillFactor
                            ' Only FILLFACTOR is supported. For example FILLFACTOR 80 adds
                            ' "FILLFACTOR = 80,", and any other option kind throws.
                            ssql &= "FILLFACTOR = " & CType(CType(opt, IndexExpressionOption).Expression, IntegerLiteral).Value & ","
                        Case Else
                            Throw New InvalidOperationException($"Opción de scriptado de clave primaria [{opt.OptionKind.ToString}] no soportado")
                    End Select
                Next
                ssql = ssql.Substring(0, ssql.Length - 1)
            End If


            ' When there are no options, the fifth argument is the empty string.
            resultado = String.Format(resultado, nombreTabla, nombreIndice, campos, clustered, ssql)

            Return New ZCambiaPKTablaStep(resultado) With {.NombreTabla = nombreTabla, .NombreClave = nombreIndice, .Campos = campos, .Clustered = clustered, .Opciones = ssql}

        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetZCambiaPKTablaStep:" & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the zInsertaCampoTabla call that adds column aColumn. Its arguments are the table,
    ''' the column, the scripted type, nullable as 1 or 0, the column that follows in the
    ''' definition, the default text, fixed 0 and 1, and the default's name when one was found.
    ''' </summary>
    Private Function GetZInsertaCampoTablaStep(aTable As TSqlObject, aTableDef As TableDefinition, aColumn As String) As ZInsertaCampoTablaStep
        Try
            'Obtenemos el tipo de dato del campo
            Dim nombreTabla As String = aTable.Name.Parts.Last
            Dim cDef As ColumnDefinition = aTableDef.ColumnDefinitions.Where(Function(cw) cw.ColumnIdentifier.Value.Equals(aColumn)).FirstOrDefault
            If cDef Is Nothing Then Throw New InvalidOperationException("No se encontró la definición del nuevo campo en el statement")
            Dim tipoDato As String = Nothing
            Me.pGenerador.GenerateScript(cDef.DataType, tipoDato)
            'Obtenemos si es nulo o no
            Dim nullable As NullableConstraintDefinition = cDef.Constraints.Where(Function(dco) TypeOf dco Is NullableConstraintDefinition).FirstOrDefault
            Dim nullableStr = If(nullable.Nullable, "1", "0")
            'Columna delante de la que se inserta el nuevo campo
            Dim campoAntes As String = ""
            Dim selected As Boolean = False
            Dim padreIndex As Integer = 0
            Dim loopIndex As Integer = 0
            ' Finds the column that follows aColumn. With columns A, B and C, aColumn B gives
            ' campoAntes C and padreIndex 1, while aColumn C gives an empty campoAntes and
            ' padreIndex 2.
            For Each cd As ColumnDefinition In aTableDef.ColumnDefinitions
                If selected = True Then
                    campoAntes = cd.ColumnIdentifier.Value
                    Exit For
                Else
                    If cd.ColumnIdentifier.Value.Equals(aColumn) Then
                        selected = True
                        padreIndex = loopIndex
                    End If
                End If
                loopIndex += 1
            Next
            Dim nombreDefault As String = ""
            Dim cadenaDefault As String = ""
            'Buscamos UNA PRIMERA CONSTRAINT DefaultValue que fuera para el campo
            Dim defaultConstr As DefaultConstraintDefinition = cDef.Constraints.Where(Function(dco) TypeOf dco Is DefaultConstraintDefinition).FirstOrDefault
            ' A default declared inline on the column is used when the constraint list holds no
            ' DefaultConstraintDefinition.
            If defaultConstr Is Nothing AndAlso cDef.DefaultConstraint IsNot Nothing Then defaultConstr = cDef.DefaultConstraint
            If defaultConstr Is Nothing Then
                ' When the script gives no default, the model is searched for DefaultConstraint
                ' objects that reference the table. The first one whose column name matches
                ' aColumn case-insensitively is used.
                For Each cons As TSqlObject In (aTable.GetReferencing(DacQueryScopes.All).Where(Function(o) o.ObjectType.Name.Equals("DefaultConstraint")))
                    Dim consParent As TSqlObject = cons.GetParent(DacQueryScopes.All)
                    Dim refe = cons.GetReferenced(DacQueryScopes.All).Where(Function(o) o.ObjectType.Name.Equals("Column")).FirstOrDefault
                    If refe IsNot Nothing AndAlso refe.Name.Parts.Last.ToLower.Equals(aColumn.ToLower) Then
                        nombreDefault = cons.Name.Parts.Last
                        cadenaDefault = cons.GetProperty(DefaultConstraint.Expression).ToString
                        If cadenaDefault.StartsWith("("c) AndAlso cadenaDefault.EndsWith(")"c) Then
                            ' One outer pair of parentheses is removed, so a stored expression
                            ' ((0)) becomes (0).
                            cadenaDefault = cadenaDefault.Substring(1, cadenaDefault.Length - 2)
                        End If
                        Exit For
                    End If
                Next
            Else
                If defaultConstr.ConstraintIdentifier Is Nothing Then
                    ' An unnamed default is given the name DF_<table>_<column>, so column Alta on
                    ' Clientes gets DF_Clientes_Alta.
                    nombreDefault = $"DF_{nombreTabla}_{aColumn}"
                Else
                    nombreDefault = defaultConstr.ConstraintIdentifier.Value
                End If
                Me.pGenerador.GenerateScript(defaultConstr.Expression, cadenaDefault)
            End If

            Dim ssql As String = Nothing
            ' The name argument is added only when a default name was found. nombreDefault starts
            ' as "", so an empty name means no default was found.
            If nombreDefault IsNot Nothing AndAlso nombreDefault.Length > 0 Then
                ' The literal 0 and 1 carry the same values that are set below on Debug (False)
                ' and RefrescaVistas (True).
                ssql = $"EXEC zInsertaCampoTabla '{nombreTabla}','{aColumn}','{tipoDato}',{nullableStr},'{campoAntes}','{cadenaDefault.Replace("'", "''")}',0,1,'{nombreDefault}'"
            Else
                ssql = $"EXEC zInsertaCampoTabla '{nombreTabla}','{aColumn}','{tipoDato}',{nullableStr},'{campoAntes}','{cadenaDefault.Replace("'", "''")}',0,1"
            End If

            Dim resultado As New ZInsertaCampoTablaStep(ssql)
            resultado.Tabla = nombreTabla
            resultado.Campo = aColumn
            resultado.Tipo = tipoDato
            resultado.Nullable = nullable.Nullable
            resultado.Antes = campoAntes
            resultado.CadenaDefault = cadenaDefault
            resultado.Debug = False
            resultado.RefrescaVistas = True
            resultado.NombreDefault = nombreDefault
            resultado.IndiceNuevoCampo = padreIndex

            Return resultado
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetZinsertaCampoStep:" & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the ZCambiaTipoDatoCampoTabla call for an existing column. The type comes from the
    ''' script's column definition and the nullability from the model column. A default name and
    ''' text are passed only when the inline default has an explicit name.
    ''' </summary>
    Private Function GetZCambiaTipoDatoCampoTablaStep(aTable As TSqlObject, aTableDef As TableDefinition, aColumn As TSqlObject) As ZCambiaTipoDatoCampoTablaStep
        Try
            'Obtenemos el tipo de dato del campo
            Dim nombreTabla As String = aTable.Name.Parts.Last
            Dim nombreCampo As String = aColumn.Name.Parts.Last
            Dim tipoDato As String = Nothing
            ' The column is matched by exact, case-sensitive name against the script's definition.
            Dim cDef As ColumnDefinition = aTableDef.ColumnDefinitions.Where(Function(cw) cw.ColumnIdentifier.Value.Equals(nombreCampo)).FirstOrDefault
            Me.pGenerador.GenerateScript(cDef.DataType, tipoDato)
            'Obtenemos si es nulo o no
            Dim esNulo As Boolean = aColumn.GetProperty(Of Boolean)(Column.Nullable)
            Dim nombreDefault As String = ""
            Dim cadenaDefault As String = ""
            If cDef.DefaultConstraint IsNot Nothing AndAlso cDef.DefaultConstraint.ConstraintIdentifier IsNot Nothing AndAlso cDef.DefaultConstraint.ConstraintIdentifier.Value IsNot Nothing Then
                nombreDefault = cDef.DefaultConstraint.ConstraintIdentifier.Value
            End If

            If nombreDefault.Length > 0 Then
                Dim str As New StringBuilder
                ' The default text is rebuilt from the original tokens, from the expression's
                ' first token to its last, so its spelling and spacing survive. For example
                ' DEFAULT (0) gives (0).
                For i As Integer = cDef.DefaultConstraint.Expression.FirstTokenIndex To cDef.DefaultConstraint.Expression.LastTokenIndex
                    str.Append(cDef.DefaultConstraint.Expression.ScriptTokenStream(i).Text)
                Next
                cadenaDefault = str.ToString
            End If

            ' The fixed 1 in fourth place carries the same value as IgnorarErrores = True set on
            ' the step.
            Dim ssql As String = $"EXEC ZCambiaTipoDatoCampoTabla '{nombreTabla}','{nombreCampo}','{tipoDato}',1,{If(esNulo, "1", "0")},'{nombreDefault}','{cadenaDefault.Replace("'", "''")}'"

            Return New ZCambiaTipoDatoCampoTablaStep(ssql) With {.NombreTabla = nombreTabla, .NombreCampo = nombreCampo, .TipoDatoNew = tipoDato, .IgnorarErrores = True, .AdmiteNulos = esNulo, .NombreDefault = nombreDefault, .ValorDefault = cadenaDefault}

        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetZCambiaTipoDatoCampoTablaStep:" & ex.Message, ex)
        End Try
    End Function
    Private Function GetZInsertaCampoTablaScript(aTable As TSqlObject, aTableDef As TableDefinition, aColumn As String) As String
        Try
            Dim paso As ZInsertaCampoTablaStep = GetZInsertaCampoTablaStep(aTable, aTableDef, aColumn)
            ' Line breaks in the generated call become tabs, so the whole EXEC stays on one line
            ' inside the IF blocks that GetCreateTableScript writes.
            Return String.Join(String.Empty, paso.GenerateTSQL.ToArray).Replace(vbCrLf, vbTab).Replace(vbCr, vbTab).Replace(vbLf, vbTab)
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetZinsertaCampoString:" & ex.Message, ex)
        End Try
    End Function
    Private Function GetZCambiaTipoDatoCampoTablaScript(aTable As TSqlObject, aTableDef As TableDefinition, aColumn As TSqlObject) As String
        Try
            Dim paso As ZCambiaTipoDatoCampoTablaStep = GetZCambiaTipoDatoCampoTablaStep(aTable, aTableDef, aColumn)
            ' Same single-line flattening as GetZInsertaCampoTablaScript, for the column
            ' type-change call.
            Return String.Join(String.Empty, paso.GenerateTSQL.ToArray).Replace(vbCrLf, vbTab).Replace(vbCr, vbTab).Replace(vbLf, vbTab)
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetZCambiaTipoDatoCampoTablaScript:" & ex.Message, ex)
        End Try
    End Function
    Private Function GetZCambiaPKTablaScript(aTable As TableDefinition, aPrimaryKey As TSqlObject) As String
        Try
            Dim paso As ZCambiaPKTablaStep = GetZCambiaPKTablaStep(aTable, aPrimaryKey)
            ' Same single-line flattening, for the primary-key call.
            Return String.Join(String.Empty, paso.GenerateTSQL.ToArray).Replace(vbCrLf, vbTab).Replace(vbCr, vbTab).Replace(vbLf, vbTab)
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetZCambiaTipoDatoCampoTablaScript:" & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates the table when it is missing. Otherwise, in the ELSE branch, it adds each missing
    ''' column, re-types each existing column and re-applies the primary key. Lines that followed
    ''' the first GO are moved after that ELSE block.
    ''' </summary>
    Private Function GetCreateTableScript(createStep As CreateElementStep) As String
        Try
            'For progress without data loss we need to add columns and modify the types of existing ones
            'Check if exists PK different
            'Check if exists new columns
            'Check if exists modified columns
            Dim sb As New StringBuilder
            Dim impreso As Boolean = False
            Dim finIf As Integer = -1
            sb.AppendLine($"IF NOT EXISTS(SELECT 1 FROM sys.objects WHERE type=N'U' AND name=N'{createStep.SourceElement.Name.Parts.Last.ToString}') BEGIN")
            For Each ssql As String In createStep.GenerateTSQL
                If impreso = False AndAlso ssql.Equals("GO") Then
                    sb.AppendLine("END")
                    ' Records where the buffer stands just after the END, so that everything from
                    ' the GO onwards can be cut out and appended after the ELSE block.
                    finIf = sb.Length
                    impreso = True
                End If
                sb.AppendLine(ssql)
            Next
            If impreso = False Then sb.AppendLine("END")
            ' The ELSE has to follow the END in the same batch, so what came after a GO goes after it.
            If finIf < 0 Then finIf = sb.Length
            Dim resto As String = sb.ToString(finIf, sb.Length - finIf)
            sb.Length = finIf
            sb.AppendLine("ELSE BEGIN")
            Dim createTab As CreateTableStatement = Nothing

            ' The first CREATE TABLE found in any batch supplies the column and key definitions
            ' for the ELSE branch.
            For Each b In CType(createStep.Script, TSqlScript).Batches
                createTab = b.Statements.Where(Function(s) TypeOf s Is CreateTableStatement).FirstOrDefault
                If createTab IsNot Nothing Then Exit For
            Next
            Dim tab As TSqlObject = createStep.SourceElement
            Dim tabDef As TableDefinition = createTab.Definition
            ' Columns are walked from last to first. When column i is handled, the following
            ' column, which its zInsertaCampoTabla call names as campoAntes, has already been
            ' ensured in the previous iteration.
            For i As Integer = tabDef.ColumnDefinitions.Count - 1 To 0 Step -1
                Dim cDef As ColumnDefinition = tabDef.ColumnDefinitions(i)
                sb.AppendLine($"IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE object_id=OBJECT_ID('{tab.Name.Parts.Last.ToString}') AND name ='{cDef.ColumnIdentifier.Value}') BEGIN")
                sb.AppendLine(GetZInsertaCampoTablaScript(tab, tabDef, cDef.ColumnIdentifier.Value))

                'Right after that, we need to add to resulting string the code for the rest of fields in the table, if they currently exist
                sb.AppendLine("END ELSE BEGIN")
                ' The model column is looked up because the type-change call reads its nullability
                ' from the model, not from the script.
                Dim actCol As TSqlObject = tab.GetChildren(DacQueryScopes.All).Where(Function(c) c.ObjectType.Name.Equals("Column") AndAlso c.Name.Parts.Last.Equals(cDef.ColumnIdentifier.Value)).FirstOrDefault
                sb.AppendLine(GetZCambiaTipoDatoCampoTablaScript(tab, tabDef, actCol))
                sb.AppendLine("END")
            Next

            Dim primaryKey As TSqlObject = tab.GetChildren(DacQueryScopes.All).
                Where(Function(c) c.ObjectType.Name.Equals("PrimaryKeyConstraint")).
                FirstOrDefault

            ' The key call is added only when the source table has a primary key in the model.
            If primaryKey IsNot Nothing Then sb.AppendLine(GetZCambiaPKTablaScript(tabDef, primaryKey))
            sb.AppendLine("END")
            ' The lines cut at the first GO, starting with that GO, come after the closing END of
            ' the ELSE block.
            sb.Append(resto)
            Return sb.ToString
        Catch ex As Exception
            Throw New InvalidOperationException("HotfixScriptContributor.GetBeginEndScript:" & ex.Message, ex)
        End Try
    End Function
End Class
