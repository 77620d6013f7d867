' Validates the inputs for building a SQL Server hotfix script and appends its sections to a
' StringBuilder. The constructor derives the script paths from a four-part version and fails fast
' on any missing source, destination, folder or file. The private Añade* helpers then write the
' header, pre-scripts, manual and automatic static data, the list of differences and the footer.
' Each helper takes a VersionHotfix value that picks between the ERP4 and ERP5 templates in the
' project resources. Shared state is the parsed version, the resolved paths, the two difference
' buffers and pSourceModel, which must be loaded before automatic static data is added.
Imports System.IO
Imports System.Text
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Dac.Model
Imports Microsoft.SqlServer.Dac.Compare
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports System.Reflection
Imports BriroZo
Imports System.Data.SqlClient

Public Class Hotfixeador
    ''' <summary>
    ''' Source and destination may each be a DACPAC path or a connection string; the constructor
    ''' accepts either form for each.
    ''' </summary>
    Private pSourceDacPac As String = Nothing
    Private pDestDacPac As String = Nothing
    ''' <summary>
    ''' The pre-script is either one combined file, kept here, or a pair of structure and data files
    ''' held in the next two fields.
    ''' </summary>
    Private pHotFixInputPreSqlFile As String = Nothing
    Private pHotFixInputPreSqlFileDatos As String = Nothing
    Private pHotFixInputPreSqlFileEstructura As String = Nothing
    Private pHotFixInputPostSqlFile As String = Nothing
    ''' <summary>
    ''' Only Major.Minor.Build select script files; Revision appears only in the header and footer
    ''' text.
    ''' </summary>
    Private pHotFixVersion As System.Version = Nothing
    Private pHotFixForce As Boolean = False
    Private pHotFixOutputFileName As String = Nothing
    Private pHotFixErrorOnDifference As Boolean = False
    Private pDebug As Boolean
    Private pSourceConnectionString As String = Nothing
    Private pTargetConnectionString As String = Nothing
    ''' <summary>
    ''' These defaults of 60 are always replaced by the constructor arguments.
    ''' </summary>
    Private pSourceTimeOut As Integer = 60
    Private pTargetTimeOut As Integer = 60
    Private pHotFixStaticDataActualizadorObjetosPath As String = Nothing
    Private pStaticDataFolder As String = Nothing
    ''' <summary>
    ''' Lines of accepted and rejected differences, appended by AgregaDiferencia and dumped by
    ''' AñadeDiferencias.
    ''' </summary>
    Private okDiffs As StringBuilder = Nothing
    Private koDiffs As StringBuilder = Nothing
    ''' <summary>
    ''' DacFx model whose extended properties decide which tables get automatic static data.
    ''' </summary>
    Private pSourceModel As TSqlModel
    Private pGenerarVersion4 As Boolean
    Private pGenerarVersion5 As Boolean
    Private pStaticData As String = Nothing
    ''' <summary>
    ''' Endpoints and result of a DacFx schema comparison between source and destination.
    ''' </summary>
    Private pEsquemaOrigen As SchemaCompareEndpoint
    Private pEsquemaDestino As SchemaCompareEndpoint 'Base de datos de despliegue para comparar
    Private pComparacion As SchemaComparison 'Comparación
    Private pResultado As SchemaComparisonResult
    'Versiones generadas
    Private Enum VersionHotfix
        HotfixVersionERP4
        HotfixVersionERP5
    End Enum
    Sub New(ByVal aSourceDacPac As String, _
            ByVal aDestinationDacPac As String, _
            ByVal aSqlFolder As String, _
            ByVal aVersion As String, _
            ByVal aForce As Boolean, _
            ByVal aHotFixFileName As String, _
            ByVal aHotFixErrorOnDifference As Boolean, _
            ByVal aDebug As Boolean, _
            ByVal aSourceConnectionString As String, _
            ByVal aTargetConnectionString As String, _
            ByVal aStaticDataActualizadorObjetosPath As String, _
            ByVal aSourceTimeout As Integer, _
            ByVal aTargetTimeout As Integer, _
            ByVal aGenerarVersion4 As Boolean, _
            ByVal aGenerarVersion5 As Boolean)
        ' The source needs either an existing DACPAC file or a non-empty connection string; a
        ' missing file with an empty string throws.
        If aSourceDacPac Is Nothing OrElse Not File.Exists(aSourceDacPac) Then
            If aSourceConnectionString Is Nothing OrElse aSourceConnectionString.Length = 0 Then
                Throw New InvalidOperationException("No se informó DACPAC o cadena de conexión origen")
            End If
        End If
        pSourceDacPac = aSourceDacPac
        pSourceConnectionString = aSourceConnectionString
        pSourceTimeOut = aSourceTimeout
        pTargetTimeOut = aTargetTimeout
        ' The destination is enforced only when generating version 4; a version-5-only run may
        ' supply neither.
        If aDestinationDacPac Is Nothing OrElse Not File.Exists(aDestinationDacPac) Then
            If aTargetConnectionString Is Nothing OrElse aTargetConnectionString.Length = 0 Then
                If aGenerarVersion4 Then
                    Throw New InvalidOperationException("No se informó DACPAC o cadena de conexión destino")
                End If
            End If
        End If
        pDestDacPac = aDestinationDacPac
        pTargetConnectionString = aTargetConnectionString
        If aVersion Is Nothing Then
            Throw New InvalidOperationException("No se informó el número de versión")
        End If
        Try
            ' Version accepts two to four parts; any parse failure is rewrapped with the original
            ' as inner exception.
            pHotFixVersion = New Version(aVersion)
        Catch ex As Exception
            Throw New InvalidOperationException("Error parseando número de versión:" & ex.Message, ex)
        End Try
        If pHotFixVersion.Revision = -1 OrElse pHotFixVersion.Revision = 0 Then
            If aGenerarVersion4 Then
                Throw New InvalidOperationException(String.Format("Número de version incorrecto ({0})", aVersion))
            End If
        End If

        If aSqlFolder Is Nothing Then
            Throw New InvalidOperationException("No se especificó la ruta de scripts de hotfixes")
        End If
        If Not Directory.Exists(aSqlFolder) Then
            Throw New InvalidOperationException(String.Format("No se encontró la ruta de scripts de hotfixes ({0})", aSqlFolder))
        End If
        ' A trailing backslash is ensured because every later path is built by plain
        ' concatenation.
        If Not aSqlFolder.EndsWith("\") Then
            aSqlFolder &= "\"
        End If
        pHotFixInputPostSqlFile = aSqlFolder & "hotfixes\" & pHotFixVersion.Major.ToString & "." & pHotFixVersion.Minor.ToString & "." & pHotFixVersion.Build.ToString & ".sql"
        If Not File.Exists(pHotFixInputPostSqlFile) Then
            Throw New InvalidOperationException(String.Format("No se encontró el archivo de scripts de hotfixes en la ruta esperada ({0})", pHotFixInputPostSqlFile))
        End If
        'Chequear pre
        pHotFixInputPreSqlFile = aSqlFolder & "hotfixes\" & pHotFixVersion.Major.ToString & "." & pHotFixVersion.Minor.ToString & "." & pHotFixVersion.Build.ToString & ".pre.sql"
        ' Without a combined .pre.sql the split pair is used instead: the data file is always
        ' required, the structure file only for ERP4.
        If Not File.Exists(pHotFixInputPreSqlFile) Then
            pHotFixInputPreSqlFileEstructura = aSqlFolder & "hotfixes\" & pHotFixVersion.Major.ToString & "." & pHotFixVersion.Minor.ToString & "." & pHotFixVersion.Build.ToString & ".pre.estructura.sql"
            pHotFixInputPreSqlFileDatos = aSqlFolder & "hotfixes\" & pHotFixVersion.Major.ToString & "." & pHotFixVersion.Minor.ToString & "." & pHotFixVersion.Build.ToString & ".pre.datos.sql"
            If Not File.Exists(pHotFixInputPreSqlFileEstructura) Then
                If aGenerarVersion4 Then
                    Throw New InvalidOperationException(String.Format("No se encontró el archivo de scripts previo de hotfixes en la ruta esperada ({0})", pHotFixInputPreSqlFile))
                End If
            End If
            If Not File.Exists(pHotFixInputPreSqlFileDatos) Then
                Throw New InvalidOperationException(String.Format("No se encontró el archivo de scripts previo de hotfixes en la ruta esperada ({0})", pHotFixInputPreSqlFile))
            End If
            ' Clearing the combined path makes AñadeScriptPreHotfix take the split branch.
            pHotFixInputPreSqlFile = Nothing
        End If

        'Chequear Staticdata
        Dim staticdatapath As String = Path.Combine(aSqlFolder, "staticdata")
        ' A staticdata subfolder must exist; the SQL folder itself is stored, and its parent is
        ' later searched for staticdata folders.
        If Not Directory.Exists(staticdatapath) Then
            Throw New InvalidOperationException(String.Format("No se encontró la carpeta 'staticdata' en la ruta esperada ({0})", staticdatapath))
        End If
        pStaticDataFolder = aSqlFolder
        ' The output name must contain a backslash, and the directory part before the last one
        ' must already exist.
        If aHotFixFileName Is Nothing OrElse Not Directory.Exists(aHotFixFileName.Substring(0, aHotFixFileName.LastIndexOf("\"c))) Then
            Throw New InvalidOperationException("No se encontró la ruta de scripts de hotfixes")
        End If

        ' This script is optional; Nothing skips it, but any path given must exist.
        If aStaticDataActualizadorObjetosPath IsNot Nothing AndAlso Not File.Exists(aStaticDataActualizadorObjetosPath) Then
            Throw New InvalidOperationException("No se encontró el fichero staticdata de actualizador_objetos")
        End If
        pHotFixStaticDataActualizadorObjetosPath = aStaticDataActualizadorObjetosPath

        pHotFixOutputFileName = aHotFixFileName
        pHotFixForce = aForce
        pHotFixErrorOnDifference = aHotFixErrorOnDifference
        pGenerarVersion4 = aGenerarVersion4
        pGenerarVersion5 = aGenerarVersion5
        pDebug = aDebug
    End Sub

    ''' <summary>
    ''' Shortcut for top-level objects; passes empty child parts, which still add separating spaces.
    ''' </summary>
    Private Sub AgregaDiferencia(ByVal ok As Boolean, _
                                 ByVal accion As String, _
                                 ByVal tipo As String, _
                                 ByVal nombre As String)
        Try
            AgregaDiferencia(ok, accion, tipo, nombre, "", "", "")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds one line of text, for example ok=True, "Create", "Table", "dbo.X" through the short
    ''' overload gives "[OK]:Create Table dbo.X" plus three trailing spaces. Child parts are dropped
    ''' only when Nothing.
    ''' </summary>
    Private Sub AgregaDiferencia(ByVal ok As Boolean, _
                                 ByVal accion As String, _
                                 ByVal tipo As String, _
                                 ByVal nombre As String, _
                                 ByVal accionhijo As String, _
                                 ByVal tipohijo As String, _
                                 ByVal nombrehijo As String)
        Try
            Dim sTexto As String = If(ok, "[OK]:", "[KO]:") & accion & " " & tipo & " " & nombre & If(accionhijo Is Nothing, "", " " & accionhijo) & If(tipohijo Is Nothing, "", " " & tipohijo) & If(nombrehijo Is Nothing, "", " " & nombrehijo)
            ' In debug mode each difference is also echoed to the console.
            If pDebug Then
                Console.WriteLine(sTexto)
            End If
            If ok Then
                okDiffs.AppendLine(sTexto)
            Else
                koDiffs.AppendLine(sTexto)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub AñadeCabecera(ByVal writer As StringBuilder, ByVal version As VersionHotfix)
        Try
            ' The integer revision is converted implicitly to text for the template.
            Dim sRevision As String = pHotFixVersion.Revision
            Dim sVersion As String = pHotFixVersion.Major.ToString & "." & pHotFixVersion.Minor.ToString & "." & pHotFixVersion.Build.ToString
            ' Placeholders receive revision, Major.Minor.Build and the local date and time, in
            ' that order.
            Dim sFecha As String = Now.ToLongDateString & " - " & Now.ToLongTimeString
            Dim sCabecera As String
            If version = VersionHotfix.HotfixVersionERP4 Then
                sCabecera = String.Format(My.Resources.Resources.cabecera_hotfix, sRevision, sVersion, sFecha)
            Else
                sCabecera = String.Format(My.Resources.Resources.cabecera_hotfix_5, sRevision, sVersion, sFecha)
            End If
            writer.AppendLine(sCabecera)
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeCabecera:" & ex.Message, ex)
        End Try
    End Sub

    Private Sub AñadeDiferencias(ByVal writer As StringBuilder)
        Try
            writer.AppendLine("/*")
            writer.AppendLine("--Diferencias OK detectadas")
            writer.AppendLine(okDiffs.ToString)
            writer.AppendLine("--Diferencias KO detectadas")
            writer.AppendLine(koDiffs.ToString)
            writer.AppendLine("*/")
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeDiferencias:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the static data scripts of tables flagged through the RENRAVIA_DATO extended property,
    ''' wrapped in the version's header and footer templates.
    ''' </summary>
    Private Sub AñadeStaticDataAutomatico(ByVal writer As StringBuilder, ByVal version As VersionHotfix)
        Try
            'Recorrer las tablas con el nuevo campo RENRAVIA_DATO que indique que se deba actualizar su contenido
            If version = VersionHotfix.HotfixVersionERP4 Then
                writer.AppendLine(My.Resources.Resources.cabecera_staticdata)
            Else
                writer.AppendLine(My.Resources.Resources.cabecera_staticdata_5)
            End If
            ' Matches properties whose last name part is RENRAVIA_DATO, ignoring case.
            Dim cols = pSourceModel.GetObjects(DacQueryScopes.All, ModelSchema.ExtendedProperty).Where(Function(o) o.Name.Parts.Last.ToUpper.Equals("RENRAVIA_DATO"))
            Dim lst As New List(Of String)
            For Each o In cols
                Dim v As Object = o.GetProperty(ExtendedProperty.Value)
                If o IsNot Nothing Then
                    ' Normalises the value by uppercasing it, trimming leading N and quote
                    ' characters and trailing quotes; for example N'[x]H' becomes [X]H.
                    Dim sExtProp As String = v.ToString.ToUpper.TrimStart("N"c, "'"c).TrimEnd("'"c)
                    'Si el valor de RENRAVIA_DATO contiene entre corchetes cursores SQL que no interesan filtrarlos
                    Do While sExtProp.IndexOf("["c) > -1
                        ' Cuts from the first [ to the first ]; Replace removes every copy of that
                        ' piece, so [X]H reduces to H.
                        Dim sTrozo As String = sExtProp.Substring(sExtProp.IndexOf("["c), sExtProp.IndexOf("]"c) - sExtProp.IndexOf("["c) + 1)
                        sExtProp = sExtProp.Replace(sTrozo, "")
                    Loop
                    ' Any H left in the value qualifies, for example H or HX.
                    If sExtProp.Contains("H") Then
                        ' The third part of the property name becomes the base name of the script
                        ' file to look up.
                        lst.Add(o.Name.Parts(2)) 'Está planteado para el actualizado_objetos
                    End If
                End If
            Next
            Dim errores As String = ""
            Dim dacPath As DirectoryInfo = New DirectoryInfo(pStaticDataFolder)
            ' Every folder named staticdata under the parent of the SQL folder is searched
            ' recursively.
            Dim directories As String() = Directory.GetDirectories(dacPath.Parent.FullName, "staticdata", SearchOption.AllDirectories)
            'La ejecución del script que inserta registros en estas tablas debe producirse al final del hotfix
            For Each t In lst
                Dim fichero As String = t & ".sql"
                ' Takes the first matching file from each staticdata folder and drops folders
                ' without one, so the count tells missing, duplicated or unique.
                Dim files = From dir In directories Select filespath = Directory.GetFiles(dir, fichero, SearchOption.AllDirectories).FirstOrDefault() Where filespath IsNot Nothing
                ' Errors for every table are gathered before one exception is thrown; scripts of
                ' earlier tables may already be in the writer by then.
                If files.Count = 0 Then
                    errores &= String.Format("No se encontró archivo {0} en ninguna carpeta ""staticdata"" de la solución. La tabla tiene configurada su propiedad RENRAVIA_DATO con el valor 'H'.", fichero) & vbNewLine
                ElseIf files.Count <> 1 Then
                    errores &= String.Format("Se encontró más de un fichero {0} en las carpetas ""staticdata"" de la solución. La tabla tiene configurada su propiedad RENRAVIA_DATO con el valor 'H'.", fichero, pStaticDataFolder) & vbNewLine
                Else
                    writer.AppendLine(File.ReadAllText(files.First))
                End If
            Next
            If errores.Length > 0 Then
                Throw New InvalidOperationException(errores)
            End If
            If version = VersionHotfix.HotfixVersionERP4 Then
                writer.AppendLine(My.Resources.Resources.pie_staticdata)
            Else
                writer.AppendLine(My.Resources.Resources.pie_staticdata_5)
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeStaticData:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The combined pre-script wins; otherwise the structure file is added only for ERP4, and the
    ''' data file is always added after it.
    ''' </summary>
    Private Sub AñadeScriptPreHotfix(ByVal writer As StringBuilder, aVersion4 As Boolean)
        Try
            If pHotFixInputPreSqlFile IsNot Nothing AndAlso File.Exists(pHotFixInputPreSqlFile) Then
                writer.AppendLine(File.ReadAllText(pHotFixInputPreSqlFile))
            ElseIf pHotFixInputPreSqlFileDatos IsNot Nothing AndAlso File.Exists(pHotFixInputPreSqlFileDatos) Then
                If aVersion4 Then
                    writer.AppendLine(File.ReadAllText(pHotFixInputPreSqlFileEstructura))
                End If
                writer.AppendLine(File.ReadAllText(pHotFixInputPreSqlFileDatos))
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeScriptPreHotfix:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the manual post-script for the version, then the actualizador_objetos script when one
    ''' was given.
    ''' </summary>
    Private Sub AñadeStaticData(ByVal writer As StringBuilder)
        Try
            'Se incorporan las actualizaciones manuales de datos estáticos a la salida
            Dim script As String = File.ReadAllText(pHotFixInputPostSqlFile)
            ' The script is validated only when generating version 5 alone; a failure stops before
            ' anything is written.
            If pGenerarVersion5 And Not pGenerarVersion4 Then
                RevisarScriptHotfix(script)
            End If

            writer.AppendLine(script)
            'Scripts del actualizador_objetos, cuando se informan
            If pHotFixStaticDataActualizadorObjetosPath IsNot Nothing Then
                writer.AppendLine(File.ReadAllText(pHotFixStaticDataActualizadorObjetosPath))
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeStaticData:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the script with the SQL Server 2016 (level 130) parser with quoted identifiers
    ''' initially off. It reports syntax errors with message, line and column, then runs the custom
    ''' visitor. Every failure is rethrown with the prefix "Error revisando script hotfix:".
    ''' </summary>
    Public Sub RevisarScriptHotfix(ByVal sql As String)
        Try
            'Validación de script: T-SQL
            Dim parser As TSqlParser = New TSql130Parser(False)
            Dim parseErrors As IList(Of ParseError) = Nothing
            Dim ast As TSqlFragment = parser.Parse(New StringReader(sql), parseErrors)
            ' Syntax errors stop validation before the visitor runs.
            If parseErrors.Count > 0 Then
                Dim strError = New Text.StringBuilder
                For Each er As ParseError In parseErrors
                    strError.AppendLine(String.Format("{0}.Línea {1}.Columna {2}", _
                                                      er.Message, er.Line, er.Column))
                Next
                Throw New Exception(strError.ToString)
            End If

            Dim scriptObject As TSqlScript = TryCast(ast, TSqlScript)
            'Visita el árbol con las custom rules
            Dim validator = New HotfixScriptCustomVisitor()
            ' Accept walks the whole tree, calling the visitor's overrides, which add messages to
            ' Errors.
            scriptObject.Accept(validator)
            If validator.Errors.Count > 0 Then
                Dim strError = New Text.StringBuilder
                For Each a As String In validator.Errors
                    strError.AppendLine(a)
                Next
                Throw New Exception(strError.ToString)
            End If
        Catch ex As Exception
            Throw New Exception("Error revisando script hotfix:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills only the revision and Major.Minor.Build placeholders of the chosen footer template.
    ''' </summary>
    Private Sub AñadePie(ByVal writer As StringBuilder, ByVal version As VersionHotfix)
        Try
            Dim sRevision As String = pHotFixVersion.Revision
            Dim sVersion As String = pHotFixVersion.Major.ToString & "." & pHotFixVersion.Minor.ToString & "." & pHotFixVersion.Build.ToString

            Dim sFecha As String = Now.ToLongDateString & " - " & Now.ToLongTimeString
            Dim sResult As String

            If version = VersionHotfix.HotfixVersionERP4 Then
                sResult = String.Format(My.Resources.Resources.pie_hotfix, sRevision, sVersion)
            Else
                sResult = String.Format(My.Resources.Resources.pie_hotfix_5, sRevision, sVersion)
            End If

            writer.AppendLine(sResult)
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadePie:" & ex.Message, ex)
        End Try
    End Sub
End Class

''' <summary>
''' Visitor that collects rule messages while walking a parsed hotfix script.
''' </summary>
Friend Class HotfixScriptCustomVisitor
    Inherits TSqlFragmentVisitor

    'Almacena la lista de errores que se van produciendo durante la validación
    Public Property Errors As List(Of String)

    ''' <summary>
    ''' The list is created here so callers can read Errors.Count without checking for Nothing.
    ''' </summary>
    Public Sub New()

        Errors = New List(Of String)

    End Sub

End Class
