' Builds one or two hotfix SQL files for a database schema by comparing a source (dacpac or live
' database) with a target and wrapping the generated deployment script with hand-written pre and
' post scripts, static data files and header and footer templates stored as embedded resources.
' The constructor checks every input path and the version, and derives the script file names from
' that version; Generar must be called after it. Generar runs the comparison only for version 4,
' sorts each difference into okDiffs or koDiffs, then assembles each requested file in a
' StringBuilder through the Añade* helpers in a fixed order. The comparison talks to
' HotfixScriptContributor only through its shared members Operate, Diferencias and
' ContributorException.
Imports Microsoft.SqlServer.Dac.Compare
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports Microsoft.SqlServer.Dac.Model
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class Hotfixeador

    Private pSourceDacPac As String = Nothing
    Private pDestDacPac As String = Nothing
    ''' <summary>
    ''' Holds the single .pre.sql path only when that file exists; otherwise it is set to Nothing
    ''' and the .pre.estructura.sql and .pre.datos.sql pair below is used instead.
    ''' </summary>
    Private pHotFixInputPreSqlFile As String = Nothing
    Private pHotFixInputPreSqlFileDatos As String = Nothing
    Private pHotFixInputPreSqlFileEstructura As String = Nothing
    Private pHotFixInputPostSqlFile As String = Nothing
    Private pHotFixVersion As Version = Nothing
    Private pHotFixForce As Boolean = False
    Private pHotFixOutputFileName As String = Nothing
    Private pHotFixErrorOnDifference As Boolean = False
    Private pDebug As Boolean
    Private pSourceConnectionString As String = Nothing
    Private pTargetConnectionString As String = Nothing
    ''' <summary>
    ''' Seconds applied as ConnectTimeout whenever a side is reached through its connection string.
    ''' </summary>
    Private pSourceTimeOut As Integer = 60
    Private pTargetTimeOut As Integer = 60
    Private pHotFixStaticDataActualizadorObjetosPath As String = Nothing
    Private pStaticDataFolder As String = Nothing

    ''' <summary>
    ''' Created anew at the start of each Generar call, so AgregaDiferencia and AñadeDiferencias
    ''' depend on Generar having started.
    ''' </summary>
    Private okDiffs As StringBuilder = Nothing
    Private koDiffs As StringBuilder = Nothing

    Private Enum VersionHotfix
        HotfixVersionERP4
        HotfixVersionERP5
    End Enum


    ''' <summary>
    ''' Set by Generar before the version loop; AñadeStaticDataAutomatico reads the extended
    ''' properties from it.
    ''' </summary>
    Private pSourceModel As TSqlModel
    Private pGenerarVersion4 As Boolean
    Private pGenerarVersion5 As Boolean

    Private pStaticData As String = Nothing

    ''' <summary>
    ''' Kept as fields so pResultado.SourceModel can be reused later instead of loading the source a
    ''' second time.
    ''' </summary>
    Private pEsquemaOrigen As SchemaCompareEndpoint
    Private pEsquemaDestino As SchemaCompareEndpoint
    Private pComparacion As SchemaComparison
    Private pResultado As SchemaComparisonResult

    ''' <summary>
    ''' Checks run in order and the first failure throws InvalidOperationException; output name,
    ''' flags and version choices are only stored once every check has passed.
    ''' </summary>
    Public Sub New(ByVal aSourceDacPac As String, _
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
        ' The source needs an existing dacpac or a non-empty connection string; a dacpac path that
        ' does not exist falls back to the connection string.
        If (aSourceDacPac Is Nothing OrElse Not IO.File.Exists(aSourceDacPac)) Then
            If (aSourceConnectionString Is Nothing OrElse aSourceConnectionString.Length = 0) Then
                Throw New InvalidOperationException("No se informó DACPAC o cadena de conexión origen")
            End If
        End If
        pSourceDacPac = aSourceDacPac
        pSourceConnectionString = aSourceConnectionString
        pSourceTimeOut = aSourceTimeout
        pTargetTimeOut = aTargetTimeout

        ' The target is required only when version 4 is requested, because only that version runs
        ' the schema comparison.
        If (aDestinationDacPac Is Nothing OrElse Not IO.File.Exists(aDestinationDacPac)) Then
            If (aTargetConnectionString Is Nothing OrElse aTargetConnectionString.Length = 0) Then
                If (aGenerarVersion4) Then
                    Throw New InvalidOperationException("No se informó DACPAC o cadena de conexión destino")
                End If
            End If
        End If

        pDestDacPac = aDestinationDacPac
        pTargetConnectionString = aTargetConnectionString

        If (aVersion Is Nothing) Then Throw New InvalidOperationException("No se informó el número de versión")

        ' Version accepts two to four parts; "4.2.7" parses with Revision -1, and a malformed
        ' string is rethrown with the parser's message.
        Try
            pHotFixVersion = New Version(aVersion)
        Catch ex As Exception
            Throw New InvalidOperationException("Error parseando número de versión:" + ex.Message, ex)
        End Try

        ' A three-part version (Revision -1) or a revision of 0 is rejected only when version 4 is
        ' requested; version 5 alone accepts both.
        If (pHotFixVersion.Revision = -1) OrElse (pHotFixVersion.Revision = 0) Then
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

        ' A trailing separator is needed because the paths below are built by plain concatenation;
        ' "C:\sql" becomes "C:\sql\".
        If Not aSqlFolder.EndsWith(Path.DirectorySeparatorChar) Then
            aSqlFolder = aSqlFolder + Path.DirectorySeparatorChar
        End If

        pHotFixInputPostSqlFile = aSqlFolder + "hotfixes" + Path.DirectorySeparatorChar + pHotFixVersion.Major.ToString + "." + pHotFixVersion.Minor.ToString + "." + pHotFixVersion.Build.ToString + ".sql"

        If Not File.Exists(pHotFixInputPostSqlFile) Then
            Throw New InvalidOperationException(String.Format("No se encontró el archivo de scripts de hotfixes en la ruta esperada ({0})", pHotFixInputPostSqlFile))
        End If

        pHotFixInputPreSqlFile = aSqlFolder + "hotfixes" + Path.DirectorySeparatorChar + pHotFixVersion.Major.ToString + "." + pHotFixVersion.Minor.ToString + "." + pHotFixVersion.Build.ToString + ".pre.sql"


        ' Without a single .pre.sql the split pair is used: the structure file is required only
        ' for version 4, the data file always; clearing pHotFixInputPreSqlFile then tells
        ' AñadeScriptPreHotfix to read the pair.
        If Not File.Exists(pHotFixInputPreSqlFile) Then
            pHotFixInputPreSqlFileEstructura = aSqlFolder + "hotfixes" + Path.DirectorySeparatorChar + pHotFixVersion.Major.ToString + "." + pHotFixVersion.Minor.ToString + "." + pHotFixVersion.Build.ToString + ".pre.estructura.sql"
            pHotFixInputPreSqlFileDatos = aSqlFolder + "hotfixes" + Path.DirectorySeparatorChar + pHotFixVersion.Major.ToString + "." + pHotFixVersion.Minor.ToString + "." + pHotFixVersion.Build.ToString + ".pre.datos.sql"
            If (Not File.Exists(pHotFixInputPreSqlFileEstructura)) Then
                If aGenerarVersion4 Then
                    Throw New InvalidOperationException(String.Format("No se encontró el archivo de scripts previo de hotfixes en la ruta esperada ({0})", pHotFixInputPreSqlFile))
                End If
            End If
            If (Not File.Exists(pHotFixInputPreSqlFileDatos)) Then
                Throw New InvalidOperationException(String.Format("No se encontró el archivo de scripts previo de hotfixes en la ruta esperada ({0})", pHotFixInputPreSqlFile))
            End If
            pHotFixInputPreSqlFile = Nothing
        End If


        ' The staticdata subfolder must exist, but pStaticDataFolder stores the SQL folder itself,
        ' whose parent is searched later for every staticdata folder.
        Dim staticDataDirectory As String = System.IO.Path.Combine(aSqlFolder, "staticdata")
        If Not Directory.Exists(staticDataDirectory) Then
            Throw New InvalidOperationException(String.Format("No se encontró la carpeta 'staticdata' en la ruta esperada ({0})", staticDataDirectory))
        Else
            pStaticDataFolder = aSqlFolder
            ' The output name must include its folder, and that folder must already exist.
            If aHotFixFileName Is Nothing OrElse Not Directory.Exists(Path.GetDirectoryName(aHotFixFileName)) Then
                Throw New InvalidOperationException("No se encontró la ruta de scripts de hotfixes")
            Else
                ' The actualizador_objetos file is optional: Nothing skips it, but a given path
                ' must exist.
                If (Not aStaticDataActualizadorObjetosPath Is Nothing) AndAlso Not File.Exists(aStaticDataActualizadorObjetosPath) Then
                    Throw New InvalidOperationException("No se encontró el fichero staticdata de actualizador_objetos")
                Else
                    pHotFixStaticDataActualizadorObjetosPath = aStaticDataActualizadorObjetosPath
                    pHotFixOutputFileName = aHotFixFileName
                    pHotFixForce = aForce
                    pHotFixErrorOnDifference = aHotFixErrorOnDifference
                    pGenerarVersion4 = aGenerarVersion4
                    pGenerarVersion5 = aGenerarVersion5
                    pDebug = aDebug
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any failure is wrapped with a "HotFix.Generar:" prefix; a version 4 file already written
    ''' stays on disk if version 5 fails afterwards.
    ''' </summary>
    Public Sub Generar()
        Try
            okDiffs = New StringBuilder
            koDiffs = New StringBuilder
            Dim scriptEstructura As String = Nothing

            ' Only version 4 carries the differences and the structure script, so only it compares.
            If pGenerarVersion4 Then
                Dim nombreBD As String
                ' As in the constructor, an existing dacpac wins over the connection string on
                ' each side.
                If pSourceDacPac IsNot Nothing AndAlso File.Exists(pSourceDacPac) Then
                    pEsquemaOrigen = New SchemaCompareDacpacEndpoint(pSourceDacPac)
                Else
                    pEsquemaOrigen = New SchemaCompareDatabaseEndpoint(New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(pSourceConnectionString) With {.ConnectTimeout = pSourceTimeOut}.ConnectionString)
                End If
                If pDestDacPac IsNot Nothing AndAlso File.Exists(pDestDacPac) Then
                    pEsquemaDestino = New SchemaCompareDacpacEndpoint(pDestDacPac)
                    ' The name passed to GenerateScript is the target dacpac's file name without
                    ' extension, or the database named in the target connection.
                    nombreBD = Path.GetFileNameWithoutExtension(pDestDacPac)
                Else
                    pEsquemaDestino = New SchemaCompareDatabaseEndpoint(New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(pTargetConnectionString) With {.ConnectTimeout = pTargetTimeOut}.ConnectionString)
                    nombreBD = CType(pEsquemaDestino, SchemaCompareDatabaseEndpoint).DatabaseName
                End If

                pComparacion = New SchemaComparison(pEsquemaOrigen, pEsquemaDestino)
                ' The contributor is loaded by this id during both Compare and GenerateScript.
                pComparacion.Options.AdditionalDeploymentContributors = "HotfixeadorDeploymentContributor.HotfixScriptContributor"
                ' The contributor also runs inside Compare(); it stays idle until Operate is set.
                HotfixScriptContributor.Operate = False
                pResultado = pComparacion.Compare()
                ' All comparison errors are joined one per line into a single exception.
                If Not pResultado.IsValid Then
                    Throw New InvalidOperationException(String.Join(vbNewLine, pResultado.GetErrors.Select(Function(e) e.Message)))
                End If

                ' OK: what the contributor turns into a script that can run again (creations, changed
                ' types) and the ALTER of code objects, which runs again as it is. KO: anything else,
                ' drops and table changes included; left out of the script unless forced.
                For Each diferencia As SchemaDifference In pResultado.Differences
                    ' An added object exists only in the source and a dropped one only in the
                    ' target, so the non-null side names the difference.
                    Dim objeto As TSqlObject = If(diferencia.SourceObject, diferencia.TargetObject)
                    Dim tipo As String = objeto.ObjectType.Name
                    ' Worked cases: Add of a Table is OK, Change of a Table is KO, Change of a
                    ' View is OK, Delete of a Procedure is KO.
                    Dim ok As Boolean = (diferencia.UpdateAction = SchemaUpdateAction.Add AndAlso tipo = "Table") OrElse (diferencia.UpdateAction <> SchemaUpdateAction.Delete AndAlso {"Procedure", "View", "TableValuedFunction", "ScalarFunction", "DataType", "TableType"}.Contains(tipo))
                    AgregaDiferencia(ok, diferencia.UpdateAction.ToString, tipo, objeto.Name.ToString)
                    ' Only child objects are logged, not property changes, and each carries its
                    ' parent's verdict and action.
                    For Each hijo As SchemaDifference In diferencia.Children.Where(Function(h) h.DifferenceType = SchemaDifferenceType.Object)
                        Dim objetoHijo As TSqlObject = If(hijo.SourceObject, hijo.TargetObject)
                        AgregaDiferencia(ok, diferencia.UpdateAction.ToString, tipo, objeto.Name.ToString, hijo.UpdateAction.ToString, objetoHijo.ObjectType.Name, objetoHijo.Name.ToString)
                    Next
                    ' Excluded KO differences are left out of the generated script; with force
                    ' they stay in, though still listed as KO.
                    If Not ok AndAlso Not pHotFixForce Then pResultado.Exclude(diferencia)
                Next
                ' This check reads koDiffs, so it fails on any KO difference even when force kept
                ' them in the script.
                If pHotFixErrorOnDifference AndAlso koDiffs.Length > 0 Then
                    Throw New InvalidOperationException("Diferencias no admitidas en el hotfix:" & vbNewLine & koDiffs.ToString)
                End If

                ' The contributor receives the differences as they stand after the exclusions
                ' above.
                HotfixScriptContributor.Diferencias = pResultado.Differences
                HotfixScriptContributor.Operate = True
                Dim generado As SchemaCompareScriptGenerationResult
                ' Finally resets Operate so a failed generation does not leave the contributor
                ' active for later comparisons.
                Try
                    generado = pResultado.GenerateScript(nombreBD)
                Finally
                    HotfixScriptContributor.Operate = False
                End Try
                ' DacFx swallows the contributor's exceptions, so it leaves them here.
                If HotfixScriptContributor.ContributorException IsNot Nothing Then Throw HotfixScriptContributor.ContributorException
                If Not generado.Success Then Throw New InvalidOperationException(generado.Message)
                scriptEstructura = generado.Script
            End If

            ' AñadeStaticDataAutomatico reads the RENRAVIA_DATO extended properties of the source.
            If pSourceDacPac IsNot Nothing AndAlso File.Exists(pSourceDacPac) Then
                pSourceModel = New TSqlModel(pSourceDacPac)
            ElseIf pResultado IsNot Nothing Then
                pSourceModel = pResultado.SourceModel
            Else
                pSourceModel = TSqlModel.LoadFromDatabase(New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(pSourceConnectionString) With {.ConnectTimeout = pSourceTimeOut}.ConnectionString)
            End If

            ' Version 4 is always built before version 5, and each version is skipped unless its
            ' flag is set.
            For Each version As VersionHotfix In {VersionHotfix.HotfixVersionERP4, VersionHotfix.HotfixVersionERP5}
                Dim esVersion4 As Boolean = (version = VersionHotfix.HotfixVersionERP4)
                If Not If(esVersion4, pGenerarVersion4, pGenerarVersion5) Then Continue For
                ' Each file runs header, pre script, then for version 4 only the difference list
                ' and structure script, then post script, automatic static data and footer.
                Dim writer As New StringBuilder
                AñadeCabecera(writer, version)
                AñadeScriptPreHotfix(writer, esVersion4)
                If esVersion4 Then
                    AñadeDiferencias(writer)
                    writer.AppendLine(scriptEstructura)
                End If
                AñadeStaticData(writer)
                AñadeStaticDataAutomatico(writer, version)
                AñadePie(writer, version)
                ' With both versions requested, version 5 goes beside version 4 with "_5" added to its name.
                Dim fichero As String = pHotFixOutputFileName
                ' With both versions, C:\out\hf.sql yields C:\out\hf_5.sql for version 5; version
                ' 5 alone uses the given name unchanged.
                If Not esVersion4 AndAlso pGenerarVersion4 Then
                    fichero = Path.Combine(Path.GetDirectoryName(fichero), Path.GetFileNameWithoutExtension(fichero) & "_5" & Path.GetExtension(fichero))
                End If
                File.WriteAllText(fichero, writer.ToString)
            Next
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.Generar:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parent-only form that delegates with empty child parts.
    ''' </summary>
    Private Sub AgregaDiferencia(ByVal ok As Boolean, ByVal accion As String, ByVal tipo As String, ByVal nombre As String)
        Try
            AgregaDiferencia(ok, accion, tipo, nombre, "", "", "")
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub AgregaDiferencia(ByVal ok As Boolean, ByVal accion As String, ByVal tipo As String, ByVal nombre As String, ByVal accionhijo As String, ByVal tipohijo As String, ByVal nombrehijo As String)
        Try
            ' A child line reads like "[OK]:Add Table [dbo].[T] Add PrimaryKeyConstraint
            ' [dbo].[PK_T]"; the prefix decides which builder gets the line.
            Dim l As String = (If(ok, "[OK]:", "[KO]:") & accion & " " & tipo & " " & nombre & If(accionhijo Is Nothing, "", " " & accionhijo) & If(tipohijo Is Nothing, "", " " & tipohijo) & If(nombrehijo Is Nothing, "", " " & nombrehijo))
            If pDebug Then Console.WriteLine(l)
            If ok Then
                okDiffs.AppendLine(l)
            Else
                koDiffs.AppendLine(l)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Template placeholders: {0} the revision, {1} Major.Minor.Build and {2} the local date and
    ''' time; literal braces in the templates must be doubled for String.Format.
    ''' </summary>
    Private Sub AñadeCabecera(writer As StringBuilder, version As VersionHotfix)
        Try
            ' Revision is converted to text implicitly, so a three-part version prints -1.
            Dim hotfixMicro As String = pHotFixVersion.Revision
            Dim hotfixCod As String = pHotFixVersion.Major.ToString + "." + pHotFixVersion.Minor.ToString + "." + pHotFixVersion.Build.ToString
            Dim vFecha As String = Now.ToLongDateString & " - " & Now.ToLongTimeString

            Dim s As String = String.Format(If(version = VersionHotfix.HotfixVersionERP4, GetRecurso("cabecera_hotfix.sql"), GetRecurso("cabecera_hotfix_5.sql")), hotfixMicro, hotfixCod, vFecha)

            writer.AppendLine(s)
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeCabecera:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The lists go inside a block comment so they travel with the version 4 script without being
    ''' executed.
    ''' </summary>
    Private Sub AñadeDiferencias(writer As StringBuilder)
        Try
            writer.AppendLine("/*")
            writer.AppendLine("--Diferencias OK detectadas")
            writer.AppendLine(okDiffs.ToString())
            writer.AppendLine("--Diferencias KO detectadas")
            writer.AppendLine(koDiffs.ToString())
            writer.AppendLine("*/")
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeDiferencias:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Errors for all missing or duplicate files are gathered and thrown together, so the footer is
    ''' written only when every table's file was found.
    ''' </summary>
    Private Sub AñadeStaticDataAutomatico(writer As StringBuilder, version As VersionHotfix)
        Try

            If version = VersionHotfix.HotfixVersionERP4 Then
                writer.AppendLine(GetRecurso("cabecera_staticdata.sql"))
            Else
                writer.AppendLine(GetRecurso("cabecera_staticdata_5.sql"))
            End If


            ' Matches extended properties named RENRAVIA_DATO, comparing case-insensitively
            ' through ToUpper.
            Dim q = pSourceModel.GetObjects(DacQueryScopes.All, ModelSchema.ExtendedProperty).Where(Function(o) o.Name.Parts.Last.ToUpper.Equals("RENRAVIA_DATO"))
            Dim staticdata_tables As New List(Of String)

            Dim value As Object
            Dim statico As String
            Dim entre_corchetes As String

            For Each propiedad As TSqlObject In q
                value = propiedad.GetProperty(ExtendedProperty.Value)
                If propiedad IsNot Nothing Then
                    ' Normalization worked through: N'h[x]' becomes N'H[X]', loses leading N and
                    ' quote characters to give H[X]', then the trailing quote to give H[X].
                    statico = value.ToString.ToUpper.TrimStart("N"c, "'"c).TrimEnd("'"c)
                    ' Every bracketed segment is removed before the H test, so H[X] becomes H,
                    ' while [H] alone leaves nothing and is not selected.
                    While (statico.IndexOf("["c) > -1)
                        entre_corchetes = statico.Substring(statico.IndexOf("["c), statico.IndexOf("]"c) - statico.IndexOf("["c) + 1)
                        statico = statico.Replace(entre_corchetes, "")
                    End While
                    If statico.Contains("H") Then
                        ' The third part of the property's name becomes the base of the static
                        ' data file name.
                        staticdata_tables.Add(propiedad.Name.Parts(2))
                    End If
                End If
            Next

            Dim error_ficheros As String = ""

            Dim di As DirectoryInfo = New DirectoryInfo(pStaticDataFolder)
            ' Every folder named staticdata at any depth under the SQL folder's parent is
            ' searched, not only the one checked by the constructor.
            Dim directories As String() = Directory.GetDirectories(di.Parent.FullName, "staticdata", SearchOption.AllDirectories)

            For Each static_table As String In staticdata_tables
                Dim nombre_fichero As String = static_table + ".sql"

                ' Each staticdata folder contributes at most its first match, so the count is the
                ' number of folders holding that file.
                Dim q_static_data_file = From d In directories Select s = System.IO.Directory.GetFiles(d, nombre_fichero, System.IO.SearchOption.AllDirectories).FirstOrDefault Where Not s Is Nothing

                ' Zero folders or more than one are both errors; exactly one file is appended
                ' verbatim.
                If (q_static_data_file.Count = 0) Then
                    error_ficheros = error_ficheros + String.Format("No se encontró archivo {0} en ninguna carpeta ""staticdata"" de la solución. La tabla tiene configurada su propiedad RENRAVIA_DATO con el valor 'H'.", nombre_fichero) & vbNewLine
                ElseIf (q_static_data_file.Count <> 1) Then
                    error_ficheros = error_ficheros + String.Format("Se encontró más de un fichero {0} en las carpetas ""staticdata"" de la solución. La tabla tiene configurada su propiedad RENRAVIA_DATO con el valor 'H'.", nombre_fichero, pStaticDataFolder) & vbNewLine
                Else
                    writer.AppendLine(File.ReadAllText(q_static_data_file.First()))
                End If

            Next

            If Not error_ficheros.Length = 0 Then
                Throw New InvalidOperationException(error_ficheros)
            Else
                If version = VersionHotfix.HotfixVersionERP4 Then
                    writer.AppendLine(GetRecurso("pie_staticdata.sql"))
                Else
                    writer.AppendLine(GetRecurso("pie_staticdata_5.sql"))
                End If

            End If
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeStaticData:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A single pre file goes into both versions; otherwise the structure file goes only into
    ''' version 4.
    ''' </summary>
    Private Sub AñadeScriptPreHotfix(writer As StringBuilder, aVersion4 As Boolean)
        Try
            If (Not pHotFixInputPreSqlFile Is Nothing) AndAlso File.Exists(pHotFixInputPreSqlFile) Then
                writer.AppendLine(File.ReadAllText(pHotFixInputPreSqlFile))
            ElseIf (Not pHotFixInputPreSqlFileDatos Is Nothing) AndAlso File.Exists(pHotFixInputPreSqlFileDatos) Then
                If (aVersion4) Then
                    writer.AppendLine(File.ReadAllText(pHotFixInputPreSqlFileEstructura))
                End If
                ' The data file goes into both versions; the constructor requires the structure
                ' file only for version 4.
                writer.AppendLine(File.ReadAllText(pHotFixInputPreSqlFileDatos))
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeScriptPreHotfix:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the post script and the optional actualizador_objetos file for both versions.
    ''' </summary>
    Private Sub AñadeStaticData(writer As StringBuilder)
        Try

            Dim data = File.ReadAllText(pHotFixInputPostSqlFile)
            ' The post script is parsed and checked only when version 5 is the sole output; any
            ' problem stops generation.
            If (pGenerarVersion5 And Not pGenerarVersion4) Then
                RevisarScriptHotfix(data)
            End If
            writer.AppendLine(data)
            ' The actualizador_objetos static data, when given, follows the post script.
            If pHotFixStaticDataActualizadorObjetosPath IsNot Nothing Then
                writer.AppendLine(File.ReadAllText(pHotFixStaticDataActualizadorObjetosPath))
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadeStaticData:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parse errors are reported as message, line and column, one per line; a clean parse then runs
    ''' the visitor, and any failure is rethrown with a "Error revisando script hotfix:" prefix.
    ''' </summary>
    Public Sub RevisarScriptHotfix(sql As String)
        Dim listaErrores As IList(Of ParseError)
        ' False turns off quoted identifiers, so double-quoted text is parsed as string literals.
        Dim parser = New TSql130Parser(False)
        Dim tree As TSqlFragment
        Try

            tree = parser.Parse(New StringReader(sql), listaErrores)
            If listaErrores.Count > 0 Then
                Dim sb As New StringBuilder
                For Each e As ParseError In listaErrores
                    sb.AppendLine(String.Format("{0}.Línea {1}.Columna {2}", e.Message, e.Line, e.Column))
                Next
                Throw New Exception(sb.ToString)
            Else
                Dim script As TSqlScript = TryCast(tree, TSqlScript)
                Dim visitor As New HotfixScriptCustomVisitor
                script.Accept(visitor)

                If visitor.Errors.Count > 0 Then
                    Dim sb As New StringBuilder
                    For Each s As String In visitor.Errors
                        sb.AppendLine(s)
                    Next
                    Throw New Exception(sb.ToString)
                End If


            End If

        Catch ex As Exception
            Throw New Exception("Error revisando script hotfix:" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same {0} revision and {1} code placeholders as the header, with a per-version
    ''' template.
    ''' </summary>
    Private Sub AñadePie(writer As StringBuilder, version As VersionHotfix)
        Try
            Dim hotfixMicro As String = pHotFixVersion.Revision
            Dim hotfixCod As String = pHotFixVersion.Major.ToString + "." + pHotFixVersion.Minor.ToString + "." + pHotFixVersion.Build.ToString
            Dim vFecha As String = Now.ToLongDateString & " - " & Now.ToLongTimeString


            Dim s As String = String.Format(If(version = VersionHotfix.HotfixVersionERP4, GetRecurso("pie_hotfix.sql"), GetRecurso("pie_hotfix_5.sql")), hotfixMicro, hotfixCod)

            writer.AppendLine(s)
        Catch ex As Exception
            Throw New InvalidOperationException("HotFix.AñadePie:" & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Names are looked up with the "Hotfixeador." prefix; a name with no matching embedded
    ''' resource gives no stream, and the StreamReader constructor then throws.
    ''' </summary>
    Private Function GetRecurso(nombre As String) As String
        Using stream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Hotfixeador." & nombre)
            Using sr As New StreamReader(stream)
                Return sr.ReadToEnd
            End Using
        End Using
    End Function

End Class

''' <summary>
''' TSqlFragmentVisitor walks every node of the parsed script that Accept is given.
''' </summary>
Class HotfixScriptCustomVisitor
    Inherits TSqlFragmentVisitor

    ''' <summary>
    ''' Starts empty; RevisarScriptHotfix fails with every entry joined one per line.
    ''' </summary>
    Public Property Errors As List(Of String)

    Public Sub New()
        Errors = New List(Of String)
    End Sub


End Class
