' Fills in parts of the deployment script that the plan left blank: column data types in CREATE
' TABLE statements, and the referenced table and columns of foreign keys added by ALTER TABLE. On
' its first run, OnExecute loads the model XML of every .dacpac in the folder given by the
' dacpacPath argument into shared state. It then walks the plan's steps and, for each
' create-element step holding such a statement, runs the matching visitor over its script. The
' visitors edit the script tree in place, using GetColumnDataType or GetForeignKeyNode for the
' missing pieces and checking the source model through the shared context. Visitor messages are
' published after each visit, and any exception is published as an error and rethrown.
Imports System.IO.Packaging
Imports Microsoft.SqlServer.Dac.Deployment
Imports Microsoft.SqlServer.Dac.Model
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports System.Xml
Imports System.IO
Imports Microsoft.SqlServer.Dac.Extensibility

''' <summary>
''' Registers the class as a deployment plan modifier under this id and version, so the deployment
''' engine can load it by that id.
''' </summary>
<ExportDeploymentPlanModifier("BriroZo.ReferenciasFaltantesContributor", "1.0.0.0")>
Public Class ReferenciasFaltantesContributor
    Inherits DeploymentPlanModifier

    ''' <summary>
    ''' Shared so the visitors, which get no reference to the contributor, can query the source
    ''' model; being non-Nothing also marks that the packages were already loaded.
    ''' </summary>
    Public Shared deployContext As DeploymentPlanContributorContext
    ''' <summary>
    ''' Model XML of every package read by InitializeXmlDacPacs, searched in load order by both
    ''' lookups; the first package with a match wins.
    ''' </summary>
    Public Shared xmlDacPacs As List(Of XmlDocument)
    Private Shared pDacPacPath As String
    ''' <summary>
    ''' Part URI of the model inside each package, relative to the package root.
    ''' </summary>
    Const URI_MODEL_XML As String = "/model.xml"
    ''' <summary>
    ''' Namespace of the model.xml elements; it is bound to the prefix dac because XPath 1.0 can
    ''' only match namespaced elements through a prefix.
    ''' </summary>
    Const DAC_XML_NAMESPACE As String = "http://schemas.microsoft.com/sqlserver/dac/Serialization/2012/02"

    ''' <summary>
    ''' Walks the plan once from head to tail, hands each CREATE TABLE or ALTER TABLE ... ADD
    ''' statement to its visitor, and publishes whatever that visitor reports.
    ''' </summary>
    Protected Overrides Sub OnExecute(ByVal context As DeploymentPlanContributorContext)
        Try
            Dim [step] As DeploymentStep = context.PlanHandle.Head
            ' Packages load only while deployContext is Nothing; InitializeXmlDacPacs sets it, so
            ' later executions in the same process reuse the packages already loaded.
            If ReferenciasFaltantesContributor.deployContext Is Nothing Then
                InitializeXmlDacPacs(context)
            End If
            While [step] IsNot Nothing
                Dim currentStep As DeploymentStep = [step]
                ' The next link is saved before the current step is handled, and the walk
                ' continues from that saved link.
                [step] = [step].Next

                If TypeOf currentStep Is CreateElementStep Then
                    Dim createStep As CreateElementStep = CType(currentStep, CreateElementStep)
                    Dim script = TryCast(createStep.Script, TSqlScript)
                    ' The kind of each statement inside the step's script decides which visitor
                    ' runs; other statement kinds are left untouched.
                    For Each lBatch As TSqlBatch In script.Batches
                        For Each lStatement As TSqlStatement In lBatch.Statements
                            If TypeOf lStatement Is CreateTableStatement Then
                                Dim lVisitor As New CreateTableStatementVisitor()
                                ' The visitors read the shared context to query the source model,
                                ' so it must be set before Accept.
                                If deployContext Is Nothing Then
                                    deployContext = context
                                End If
                                ' The visitor walks the whole script and edits its fragment tree
                                ' in place, so its changes stay in the step's script.
                                createStep.Script.Accept(lVisitor)
                                ' Messages stays Nothing when the visitor changed nothing.
                                If lVisitor.Messages IsNot Nothing Then
                                    For Each msg In lVisitor.Messages
                                        PublishMessage(msg)
                                    Next
                                End If
                            ElseIf TypeOf lStatement Is AlterTableAddTableElementStatement Then
                                ' Follows the same pattern as the CREATE TABLE branch, but fills
                                ' in foreign key references instead of column types.
                                Dim lVisitor As New AlterTableAddTableElementStatementVisitor()
                                If deployContext Is Nothing Then
                                    deployContext = context
                                End If
                                createStep.Script.Accept(lVisitor)
                                If lVisitor.Messages IsNot Nothing Then
                                    For Each msg In lVisitor.Messages
                                        PublishMessage(msg)
                                    Next
                                End If
                            End If
                        Next
                    Next
                End If
            End While

        Catch ex As Exception
            ' The full exception text is published as an error before the rethrow, so the cause
            ' shows in the deployment output and the deployment still fails.
            Dim msg As ExtensibilityError = New ExtensibilityError(String.Format("ReferenciasFaltantesContributor.OnExecute.ERROR:{0}", ex.ToString()), Severity.Error)
            PublishMessage(msg)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds xmlDacPacs from every .dacpac file in the folder named by the dacpacPath deployment
    ''' argument; it must run before any lookup, since both lookups iterate that list.
    ''' </summary>
    Private Sub InitializeXmlDacPacs(context As DeploymentPlanContributorContext)
        Try
            ReferenciasFaltantesContributor.xmlDacPacs = New List(Of XmlDocument)
            ReferenciasFaltantesContributor.deployContext = context
            ' Parse command line parameters
            Dim arguments As Dictionary(Of String, String) = context.Arguments
            ' The key is matched case-insensitively. When it is absent, FirstOrDefault yields an
            ' empty pair whose Value is Nothing, and the next check turns that into an exception.
            Dim dacPacPath As String = (From item In arguments Where item.Key.ToLower().Equals("dacpacpath")).FirstOrDefault().Value
            If dacPacPath Is Nothing Then
                Throw New InvalidOperationException("ConstraintFromEstandarContributor.No se ha informado el parámetro dacpacPath para realizar el deploy")
            End If

            ' Quita las comillas al valor
            dacPacPath = dacPacPath.Trim(""""c)

            ' Inicializa el xml que contiene toda la información que
            '  buscaremos sobre los diferentes elementos
            ' Recorremos todos los dacpacs para obtener su xml de información
            For Each lFileName As String In Directory.GetFiles(dacPacPath, "*.dacpac")
                ' Opens package in read only filemode
                Dim lPackage As Package = Package.Open(lFileName, FileMode.Open, FileAccess.Read)

                ' Get package part where model is stored
                '  (there may be several parts)
                Dim part As PackagePart = lPackage.GetPart(New Uri(URI_MODEL_XML, UriKind.Relative))

                ' Creates stream reader of model xml
                Dim reader As New StreamReader(part.GetStream())

                ' Reads model xml into a string
                Dim modelXml As String = reader.ReadToEnd()

                ' The whole model part is read into a string and parsed, so each package's model
                ' stays in memory for as long as the shared list holds it.
                Dim xmlDoc As XmlDocument = New XmlDocument()
                xmlDoc.LoadXml(modelXml)

                ' Close package
                lPackage.Close()

                ' Files are added in the order Directory.GetFiles returns them, and that order
                ' decides which package answers first when several define the same object.
                ReferenciasFaltantesContributor.xmlDacPacs.Add(xmlDoc)

            Next

        Catch ex As Exception
            ' The error goes to the console and is also rethrown, so OnExecute publishes it as an
            ' error as well.
            Console.WriteLine($"ConstraintFromEstandarContributor.InitializeXmlDacPacs.ERROR:{ex.ToString}")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns a column's type as text, built from the first package that defines the column, or
    ''' Nothing when none does. For example, a specifier referencing "[varchar]" with Length 50
    ''' gives "[varchar](50)"; without a Length property it gives the bare name.
    ''' </summary>
    Public Shared Function GetColumnDataType(aSchema As String, aTable As String, aColumn As String) As String
        Try
            For Each xml As XmlDocument In xmlDacPacs
                ' Obtiene el namespace del xml encontrado
                Dim lXmlNamespaceManager As New XmlNamespaceManager(xml.NameTable)
                ' A new manager is made for each document because a manager is tied to that
                ' document's name table.
                lXmlNamespaceManager.AddNamespace("dac", DAC_XML_NAMESPACE)
                ' Obtenida la raíz del dacpac, buscamos la tabla con sus características y
                '   el campo que se desea inspeccionar para obtener su tipo de campo
                Dim lXmlTableNode As XmlNode = xml.SelectSingleNode("//dac:Model", lXmlNamespaceManager)
                ' Si encontrado el nodo de objetos, seguimos su cadena de nodos
                If Not lXmlTableNode Is Nothing Then
                    ' Names are put into the bracketed [schema].[table] pattern exactly as given;
                    ' XPath string comparison is exact, so case must match.
                    Dim lXmlTableXPath As String = $".//dac:Element[@Type='SqlTable' and @Name='[{aSchema}].[{aTable}]']"
                    Dim lXmlTableObject As XmlNode = lXmlTableNode.SelectSingleNode(lXmlTableXPath, lXmlNamespaceManager)
                    If Not lXmlTableObject Is Nothing Then
                        ' The column is searched only beneath its own table's element, so a
                        ' same-named column of another table is not picked up, and only
                        ' SqlSimpleColumn elements match.
                        Dim lXmlColumnXPath As String = $".//dac:Element[@Type='SqlSimpleColumn' and @Name='[{aSchema}].[{aTable}].[{aColumn}]']"
                        Dim lXmlColumnObject As XmlNode = lXmlTableObject.SelectSingleNode(lXmlColumnXPath, lXmlNamespaceManager)
                        If Not lXmlColumnObject Is Nothing Then
                            ' El tipo de datos está declarado en un hijo que contiene la relación con ese tipo
                            '  se puede asignar directamente el nombre de tipo para usarlo en la columna de la tabla
                            '  hay que ver si la cadenas con conversion se mantiene, en caso de que estén declarados su longitud
                            Dim lXmlTypeSpecifier As XmlNode = lXmlColumnObject.SelectSingleNode(".//dac:Element[@Type='SqlTypeSpecifier']", lXmlNamespaceManager)
                            ' Hay que obtener la longitud del campo para componerla con el tipo
                            If Not lXmlTypeSpecifier Is Nothing Then
                                ' Stays empty unless a Length property with a Value exists, so
                                ' types without a length return the bare name.
                                Dim lLongitud As String = ""
                                Dim lXmlLength As XmlNode = lXmlTypeSpecifier.SelectSingleNode(".//dac:Property[@Name='Length']", lXmlNamespaceManager)
                                If Not lXmlLength Is Nothing AndAlso Not lXmlLength.Attributes("Value") Is Nothing Then
                                    lLongitud = "(" & lXmlLength.Attributes("Value").Value & ")"
                                End If
                                ' The type name is the Name attribute of the entry referenced
                                ' under the specifier's Type relationship.
                                Dim lXmlTypeName As XmlNode = lXmlTypeSpecifier.SelectSingleNode(".//dac:Relationship[@Name='Type']/dac:Entry/dac:References", lXmlNamespaceManager)
                                If Not lXmlTypeName Is Nothing AndAlso Not lXmlTypeName.Attributes("Name") Is Nothing Then
                                    Return lXmlTypeName.Attributes("Name").Value & lLongitud
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Reached when no package holds the table, the column or a usable type; the caller
            ' then leaves that column unchanged.
            Return Nothing

        Catch ex As Exception
            Console.WriteLine($"ConstraintFromEstandarContributor.GetColumnDataType.ERROR:{ex.ToString}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Finds the named foreign key in the first package that defines it and returns its element,
    ''' filling the ByRef outputs with the referenced table name and its column names; returns
    ''' Nothing when no package has it.
    ''' </summary>
    Public Shared Function GetForeignKeyNode(
                aSchema As String,
                aForeignKeyName As String,
                ByRef aReferencedTableName As String,
                ByRef aReferencedTableColumns As List(Of String)) As XmlNode
        Try
            For Each xml As XmlDocument In xmlDacPacs
                ' Obtiene el namespace del xml encontrado
                Dim lXmlNamespaceManager As New XmlNamespaceManager(xml.NameTable)
                lXmlNamespaceManager.AddNamespace("dac", DAC_XML_NAMESPACE)
                ' Obtenida la raíz del dacpac, buscamos la tabla con sus características y
                '   la Foreign Key que se desea obtener
                Dim lXmlTableNode As XmlNode = xml.SelectSingleNode("//dac:Model", lXmlNamespaceManager)
                ' Si encontrado el nodo de objetos, seguimos su cadena de nodos
                If Not lXmlTableNode Is Nothing Then
                    Dim lXmlForeignKeyXPath As String = $".//dac:Element[@Type='SqlForeignKeyConstraint' and @Name='[{aSchema}].[{aForeignKeyName}]']"
                    Dim lXmlForeignKeyObject As XmlNode = lXmlTableNode.SelectSingleNode(lXmlForeignKeyXPath, lXmlNamespaceManager)
                    If Not lXmlForeignKeyObject Is Nothing Then
                        ' The referenced table and columns sit under the constraint's ForeignTable
                        ' and ForeignColumns relationships.
                        Dim lXmlForeignKeyTableXPath As String = ".//dac:Relationship[@Name='ForeignTable']//dac:References"
                        Dim lXmlForeignKeyTableObject As XmlNode = lXmlForeignKeyObject.SelectSingleNode(lXmlForeignKeyTableXPath, lXmlNamespaceManager)
                        Dim lXmlForeignKeyTableColumnsXPath As String = ".//dac:Relationship[@Name='ForeignColumns']//dac:References"
                        Dim lXmlForeignKeyTableColumnsObject As XmlNodeList = lXmlForeignKeyObject.SelectNodes(lXmlForeignKeyTableColumnsXPath, lXmlNamespaceManager)
                        ' If the ForeignTable reference or its Name is missing, the element is
                        ' still returned, but both ByRef outputs keep the values passed in.
                        If Not lXmlForeignKeyTableObject Is Nothing Then
                            If Not lXmlForeignKeyTableObject.Attributes("Name") Is Nothing Then
                                ' Informamos el nombre de la tabla
                                aReferencedTableName = lXmlForeignKeyTableObject.Attributes("Name").Value
                                If Not lXmlForeignKeyTableColumnsObject Is Nothing Then
                                    aReferencedTableColumns = New List(Of String)
                                    For Each lXmlColumn As XmlNode In lXmlForeignKeyTableColumnsObject
                                        If Not lXmlColumn.Attributes("Name") Is Nothing Then
                                            ' Column reference names begin with the table name, so
                                            ' that prefix and the dot after it are cut off. With
                                            ' table "[dbo].[Pais]" (12 characters) and column
                                            ' "[dbo].[Pais].[Id]", Substring(13) leaves "[Id]".
                                            aReferencedTableColumns.Add(lXmlColumn.Attributes("Name").Value.Substring(aReferencedTableName.Length + 1))
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' Y devolvemos el nodo ubicado
                        Return lXmlForeignKeyObject
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Console.WriteLine($"ConstraintFromEstandarContributor.GetForeignKeyNode.ERROR:{ex.ToString}")
            Throw
        End Try
    End Function


End Class


''' <summary>
''' Visitor for CREATE TABLE statements that restores column types missing from the generated
''' script.
''' </summary>
Public Class CreateTableStatementVisitor
    Inherits TSqlConcreteFragmentVisitor

    ''' <summary>
    ''' Stays Nothing until the first AddMessage, which is why OnExecute checks it before
    ''' publishing.
    ''' </summary>
    Public Messages As List(Of ExtensibilityError)

    Sub New()
    End Sub

    Private Sub AddMessage(aMsg As ExtensibilityError)
        If Messages Is Nothing Then Messages = New List(Of ExtensibilityError)
        Messages.Add(aMsg)
    End Sub

    ''' <summary>
    ''' For each column without a data type, checks that the table and the column exist in the
    ''' source model and throws ArgumentException if either is missing, then sets the type found in
    ''' the packages; columns that already have a type are skipped.
    ''' </summary>
    Public Overrides Sub ExplicitVisit(ByVal node As CreateTableStatement)
        Try
            For Each lmvColumn As ColumnDefinition In node.Definition.ColumnDefinitions
                If lmvColumn.DataType Is Nothing Then
                    Dim SchemaName As String = node.SchemaObjectName.SchemaIdentifier.Value
                    Dim TableName As String = node.SchemaObjectName.BaseIdentifier.Value
                    Dim ColumnName As String = lmvColumn.ColumnIdentifier.Value

                    ' The type is looked up before the model checks but is applied only after they
                    ' pass.
                    Dim referenciaExterna = ReferenciasFaltantesContributor.GetColumnDataType(SchemaName, TableName, ColumnName)

                    'Buscamos la tabla en el modelo
                    Dim lmvTable = (From t In ReferenciasFaltantesContributor.deployContext.Source.GetObjects(DacQueryScopes.All, Table.TypeClass)
                                    Where t.Name.Parts.Count = node.SchemaObjectName.Count AndAlso
                                    t.Name.Parts.First.Equals(SchemaName) AndAlso
                                    t.Name.Parts.Last.Equals(TableName)).FirstOrDefault
                    If lmvTable Is Nothing Then Throw New ArgumentException($"Tabla {SchemaName}.{TableName} no encontrada en el modelo.")
                    'Buscamos el campo en el modelo
                    Dim lmvColumnModel = (From c In lmvTable.GetReferenced(Table.Columns, DacQueryScopes.All)
                                          Where c.ObjectType.Name.Equals("Column") AndAlso
                                    c.Name.Parts.Last.Equals(ColumnName)).FirstOrDefault
                    If lmvColumnModel Is Nothing Then Throw New ArgumentException($"Columna {SchemaName}.{TableName}.{ColumnName} no encontrada en el modelo.")

                    ' A column no package holds as a simple column (a computed one) keeps no type.
                    If referenciaExterna Is Nothing Then Continue For
                    Dim lSchemaObjectName As SchemaObjectName = New SchemaObjectName()
                    ' A user type comes as [schema].[type], a built-in one as [type] with any length.
                    For Each lParte As String In referenciaExterna.Split("."c)
                        lSchemaObjectName.Identifiers.Add(New Identifier() With {.Value = lParte})
                    Next
                    ' The bracketed text from the package is kept unchanged in the identifiers of
                    ' this reference.
                    lmvColumn.DataType = New UserDataTypeReference()
                    lmvColumn.DataType.Name = lSchemaObjectName
                    ' One informational message is added for each column that gets a type.
                    AddMessage(New ExtensibilityError($"ZenneDorDeployment:Scriptado de {TableName}.{ColumnName} procesado correctamente", Severity.Message))

                End If

            Next
        Catch ex As Exception
            Console.WriteLine($"CreateTableStatementVisitor.ExplicitVisit:{ex.ToString}")
            Throw
        End Try
    End Sub

End Class

''' <summary>
''' Visitor for ALTER TABLE ... ADD statements that restores the referenced table and columns of
''' foreign keys that lack them.
''' </summary>
Public Class AlterTableAddTableElementStatementVisitor
    Inherits TSqlConcreteFragmentVisitor

    Public Messages As List(Of ExtensibilityError)

    Sub New()
    End Sub

    Private Sub AddMessage(aMsg As ExtensibilityError)
        If Messages Is Nothing Then Messages = New List(Of ExtensibilityError)
        Messages.Add(aMsg)
    End Sub
    ''' <summary>
    ''' Only foreign key constraints without a referenced table are changed; each one must exist in
    ''' the source model and in a package, or ArgumentException is thrown.
    ''' </summary>
    Public Overrides Sub ExplicitVisit(ByVal node As AlterTableAddTableElementStatement)
        Try
            Dim pNodeForeignKey As XmlNode = Nothing
            For Each lmvConstraint In node.Definition.TableConstraints
                If TypeOf lmvConstraint Is ForeignKeyConstraintDefinition Then
                    Dim lConstraint = CType(lmvConstraint, ForeignKeyConstraintDefinition)
                    If lConstraint.ReferenceTableName Is Nothing Then
                        Dim SchemaName As String = node.SchemaObjectName.SchemaIdentifier.Value
                        Dim TableName As String = node.SchemaObjectName.BaseIdentifier.Value
                        Dim ConstraintName As String = lConstraint.ConstraintIdentifier.Value

                        'Buscamos la tabla en el modelo
                        Dim lmvTable = (From t In ReferenciasFaltantesContributor.deployContext.Source.GetObjects(DacQueryScopes.All, Table.TypeClass)
                                        Where t.Name.Parts.Count = node.SchemaObjectName.Count AndAlso
                                        t.Name.Parts.First.Equals(SchemaName) AndAlso
                                        t.Name.Parts.Last.Equals(TableName)).FirstOrDefault
                        If lmvTable Is Nothing Then
                            Throw New ArgumentException($"AlterTableAddTableElementStatementVisitor.Tabla {node.SchemaObjectName.SchemaIdentifier.Value}.{node.SchemaObjectName.BaseIdentifier.Value} no encontrada en el modelo.")
                        End If
                        'Buscamos la restricción en el modelo
                        Dim lmvForeignKey = (From c In lmvTable.GetReferencing(ForeignKeyConstraint.Host, DacQueryScopes.All)
                                             Where c.Name.Parts.Last.ToLower().Equals(ConstraintName.ToLower())).FirstOrDefault
                        If lmvForeignKey Is Nothing Then
                            Throw New ArgumentException($"AlterTableAddTableElementStatementVisitor.Foreign Key {SchemaName}.{TableName}.{ConstraintName} no encontrada en el modelo.")
                        End If

                        Dim referencedTable As String = Nothing
                        Dim stReferencedTableColumns As List(Of String) = Nothing
                        ' The package supplies the referenced table and columns that the script
                        ' lacks.
                        pNodeForeignKey = ReferenciasFaltantesContributor.GetForeignKeyNode(SchemaName, ConstraintName, referencedTable, stReferencedTableColumns)
                        If pNodeForeignKey Is Nothing Then
                            Throw New ArgumentException($"AlterTableAddTableElementStatementVisitor.Foreign Key {SchemaName}.{TableName}.{ConstraintName} no encontrada en el modelo.")
                        End If
                        ' Si existe la información en un dacpac, proporcionamos las
                        '   características de la FK
                        Dim lSchemaObjectName As SchemaObjectName = New SchemaObjectName()
                        ' The package gives the referenced table with its schema, e.g. [dbo].[Pais].
                        lSchemaObjectName.Identifiers.Add(New Identifier() With {.Value = referencedTable})
                        ' A single identifier keeps the package's already-qualified name whole,
                        ' rather than splitting it into schema and table.
                        lConstraint.ReferenceTableName = lSchemaObjectName
                        ' Columns are appended in the order the package lists them, and they pair
                        ' by position with the constraint's own columns.
                        For Each lColumn As String In stReferencedTableColumns
                            lConstraint.ReferencedTableColumns.Add(New Identifier() With {.Value = lColumn})
                        Next
                        AddMessage(New ExtensibilityError($"ZenneDorDeployment:Scriptado de {ConstraintName} procesado correctamente", Severity.Message))

                    End If
                End If
            Next
        Catch ex As Exception
            ' Only the exception message is written here, while the other handlers write the full
            ' exception text.
            Console.WriteLine($"AlterTableAddTableElementStatementVisitor.ExplicitVisit:{ex.Message}")
            Throw
        End Try
    End Sub

End Class
