' Deploys a SQL Server database package (dacpac) to a target database, or only generates its
' deploy script. Callers build an Aplicador with connection data and a file path, then call
' AplicarHotfix, which runs PreparaFichero and then AplicarDacPac in that order. PreparaFichero
' finds the package to use: either the given file, or the one package in a zip whose name is not
' in a fixed list. It also builds the shared deploy options, reads SQLCMD variables from the
' package model and applies overrides from a publish XML. AplicarDacPac reuses those options and
' variables through DacServices and writes service messages to a shared log and the console.
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Packaging
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Dac.Model

Public Class Aplicador

    ''' <summary>
    ''' Starts as the caller's path. After PreparaFichero it holds the resolved .dacpac path, which
    ''' may sit inside the temp folder.
    ''' </summary>
    Private pFichero As String
    Private pFicheroXml As String
    ''' <summary>
    ''' Extraction folder for zip input. It is deleted only when a later zip preparation runs on the
    ''' same instance.
    ''' </summary>
    Private pTempFolder As String = Nothing
    Private pScript As String = ""
    ''' <summary>
    ''' SQLCMD variable defaults read from the package's model.xml. They are copied into the deploy
    ''' options before each deployment.
    ''' </summary>
    Private pDacPacVariables As Dictionary(Of String, String)
    ''' <summary>
    ''' Created lazily by GetDeployOptions. Publish XML overrides write into this same instance,
    ''' which is why AplicarDacPac sees them.
    ''' </summary>
    Private pOpt As DacDeployOptions
    Private pLog As StringBuilder
    Private pDacName As String
    Private pDacVersion As String
    ''' <summary>
    ''' Set True just before deploying and False if deployment throws.
    ''' </summary>
    Private pResult As Boolean
    ''' <summary>
    ''' True means generate and print the script instead of changing the database.
    ''' </summary>
    Private pDacPacScript As Boolean


    Private pServer As String
    Private pDatabase As String
    Private pUser As String
    Private pPassword As String
    Private pConexionWindows As Boolean

    Public Sub New(lDacPacServer As String, lDacPacDb As String, lDacPacUser As String, lDacPacPwd As String, lDacPacConexionWindows As Boolean, lDacPacFile As String, lDacPacScript As Boolean, lDacPacCrear As Boolean)
        pFichero = lDacPacFile
        pDacPacScript = lDacPacScript
        pServer = lDacPacServer
        pDatabase = lDacPacDb
        pUser = lDacPacUser
        pPassword = lDacPacPwd
        pConexionWindows = lDacPacConexionWindows
        pLog = New StringBuilder(1048576)
    End Sub


    ''' <summary>
    ''' Picks Windows authentication or a SQL login. Both forms turn encryption off and trust the
    ''' server certificate.
    ''' </summary>
    Private Function GetConnectionString() As String

        Dim result As String = Nothing

        If pConexionWindows Then
            result = "Data Source=" & pServer & ";Initial Catalog=" & pDatabase & ";Trusted_Connection=Yes;TrustServerCertificate=True;Encrypt=False"
        Else
            result = "Data Source=" & pServer & ";Initial Catalog=" & pDatabase & ";Persist Security Info=True;User ID=" & pUser & ";Password=" & pPassword & ";TrustServerCertificate=True;Encrypt=False"
        End If

        Return result

    End Function

    ''' <summary>
    ''' The order matters: AplicarDacPac needs pFichero, pOpt and pDacPacVariables, and
    ''' PreparaFichero is what fills them.
    ''' </summary>
    Friend Sub AplicarHotfix()

        PreparaFichero()
        AplicarDacPac()
    End Sub

    Private Sub PreparaFichero()

        Try

            ' The input moves to a local and the fields are cleared, so a rejected file leaves
            ' pFichero as Nothing.
            Dim lTmpFichero As String = pFichero
            pFichero = Nothing
            pFicheroXml = Nothing

            ' The extension check is case-insensitive through ToLower, so "Fix.DACPAC" is accepted
            ' as is.
            If lTmpFichero.ToLower().EndsWith(".dacpac") Then
                pFichero = lTmpFichero
            ElseIf lTmpFichero.ToLower().EndsWith(".zip") Then

                ' Removes the folder left by a previous zip preparation on this instance before
                ' making a new one.
                If (pTempFolder IsNot Nothing AndAlso Directory.Exists(pTempFolder)) Then
                    Directory.Delete(pTempFolder, True)
                End If

                ' Random names are retried until no folder or file of that name exists, and only
                ' then is the folder created.
                pTempFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
                While Directory.Exists(pTempFolder) Or File.Exists(pTempFolder)
                    pTempFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
                End While

                Directory.CreateDirectory(pTempFolder)
                ZipFile.ExtractToDirectory(lTmpFichero, pTempFolder)

                ' Only the top level of the extracted folder is searched. For example, a zip
                ' holding ERPEstandar.dacpac and Cliente.dacpac resolves to Cliente.dacpac, while
                ' two names outside the list throw.
                For Each lDacPac As String In Directory.GetFiles(pTempFolder, "*.dacpac")

                    Dim lFilePac As New FileInfo(lDacPac)
                    Select Case lFilePac.Name.ToLower()
                        Case "erpdalriza.dacpac",
                        "erpestandar.dacpac",
                        "erpconfigurables.dacpac",
                        "erptipos.dacpac",
                        "master.dacpac",
                        "erppersonalizados.dacpac",
                        "erpapi.dacpac",
                        "erpcrm.dacpac",
                        "erppda.dacpac",
                        "erpservicio.dacpac",
                        "erpsii.dacpac",
                        "erptpv.dacpac"
                        Continue For
                    End Select

                    If pFichero IsNot Nothing Then Throw New Exception("El fichero contiene varios DACPACs personalizados, No es posible continuar")
                    pFichero = lFilePac.FullName

                Next

                If pFichero Is Nothing Then Throw New Exception("El fichero no contiene ningún DACPAC personalizado")

            Else

                Throw New Exception("Fichero no válido")

            End If

            ' Called only to make sure pOpt exists before publish XML values are written into it.
            ' The returned value is not needed here.
            GetDeployOptions()

            pDacPacVariables = GetDacPacSqlCmdVariables()


            ' ChangeExtension turns C:\t\Cliente.dacpac into C:\t\Cliente.publish.xml. If that
            ' file is missing, Externos.publish.xml in the same folder is used instead.
            If File.Exists(Path.ChangeExtension(pFichero, ".publish.xml")) Then
                pFicheroXml = Path.ChangeExtension(pFichero, ".publish.xml")
            ElseIf File.Exists(Path.Combine(Path.GetDirectoryName(pFichero), "Externos.publish.xml")) Then
                pFicheroXml = Path.Combine(Path.GetDirectoryName(pFichero), "Externos.publish.xml")
            End If

            If Not String.IsNullOrEmpty(pFicheroXml) Then

                Try
                    Dim doc As New XmlDocument()
                    doc.Load(pFicheroXml)
                    ' Options are expected as the children of the root's first child element. Each
                    ' element name must match a DacDeployOptions property exactly.
                    Dim xmlOptions As XmlElement = doc.DocumentElement.FirstChild

                    Dim optionsType As Type = pOpt.GetType()

                    For Each selectedOption As XmlElement In xmlOptions.ChildNodes

                        Dim propName As String = selectedOption.Name
                        Dim propValue As String = selectedOption.InnerText

                        Dim propInfo As PropertyInfo = optionsType.GetProperty(propName)

                        If propInfo IsNot Nothing Then

                            Dim propType As Type = propInfo.PropertyType

                            ' Only Boolean and Integer properties are set; unknown names and other
                            ' types are ignored. Text that CBool or CInt cannot convert throws and
                            ' is rewrapped below.
                            If propType Is GetType(Boolean) Then
                                propInfo.SetValue(pOpt, CBool(propValue))
                            ElseIf propType Is GetType(Integer) Then
                                propInfo.SetValue(pOpt, CInt(propValue))
                            End If

                        End If

                    Next

                Catch ex As Exception

                    Throw New Exception(String.Format("Error leyendo fichero de opciones {0}." + ex.Message, pFicheroXml))

                End Try

            End If


            ' Loads the package only to read its name and version, which also confirms the file
            ' opens as a package.
            Using lDacPac As DacPackage = DacPackage.Load(pFichero, DacSchemaModelStorageType.Memory)

                pDacName = lDacPac.Name
                pDacVersion = lDacPac.Version.ToString()

            End Using


        Catch ex As Exception
            ' The log gets the exception, and the rethrown message carries the full inner text,
            ' stack included.
            pLog.Append(ex)
            Throw New Exception("Actualizador.PreparaFichero" + ":" + ex.ToString)
        End Try

    End Sub

    Private Sub AplicarDacPac()

        Try

            If pFichero Is Nothing Then Throw New Exception("Actualizador.AplicarDacPac: No se seleccióno fichero a implementar")



            '-- Aplicamos el fichero
            Dim ds As DacServices = Nothing
            Try
                ' The package is loaded again here, because PreparaFichero disposed its copy.
                Using lDacPac As DacPackage = DacPackage.Load(pFichero, DacSchemaModelStorageType.Memory)

                    ds = New DacServices(GetConnectionString())
                    ' Returns the pOpt built during preparation, publish XML overrides included.
                    Dim lOpt As DacDeployOptions = GetDeployOptions()

                    ' Cleared first so the package defaults fully replace any variable values
                    ' already present on the shared options.
                    lOpt.SqlCommandVariableValues.Clear()

                    For Each lVariable As KeyValuePair(Of String, String) In pDacPacVariables
                        lOpt.SqlCommandVariableValues.Add(lVariable.Key, lVariable.Value)
                    Next

                    ' Handlers are attached to this DacServices and detached in Finally, even when
                    ' Deploy throws.
                    AddHandler ds.Message, AddressOf DacService_Message
                    AddHandler ds.ProgressChanged, AddressOf DacService_ProgressChanged

                    pResult = True
                    pScript = ""

                    ' Passes the package's folder, e.g. C:\tmp\abc\x.dacpac gives
                    ' dacPacPath="C:\tmp\abc".
                    lOpt.AdditionalDeploymentContributorArguments = "dacPacPath=""" + Path.GetDirectoryName(pFichero) + """"

                    ' Script mode only reads the target to compare it. Deploy passes True to
                    ' upgrade an existing database, while CreateNewDatabase stays False.
                    If pDacPacScript Then
                        pScript = ds.GenerateDeployScript(lDacPac, pDatabase, lOpt)
                        Console.WriteLine(pScript)
                    Else
                        ds.Deploy(lDacPac, pDatabase, True, lOpt)
                    End If

                End Using
            Catch ex As Exception
                ' Puts the failure at the start of the log. The outer Catch then appends it again
                ' at the end.
                pLog.Insert(0, ex.ToString() + vbCrLf)
                pResult = False
                Throw
            Finally
                If ds IsNot Nothing Then
                    RemoveHandler ds.Message, AddressOf DacService_Message
                    RemoveHandler ds.ProgressChanged, AddressOf DacService_ProgressChanged
                End If
            End Try
        Catch ex As Exception
            pLog.Append(ex)
            Throw New Exception("Actualizador.AplicarDacPac" + ":" + ex.ToString)
        End Try

    End Sub


    Private Function GetDeployOptions() As DacDeployOptions

        Try
            ' The defaults keep the target safe from loss: deployment stops on possible data loss,
            ' and constraints, triggers, indexes, statistics and extended properties missing from
            ' the package are not dropped.
            If pOpt Is Nothing Then

                pOpt = New DacDeployOptions()
                pOpt.CreateNewDatabase = False
                pOpt.BlockOnPossibleDataLoss = True
                pOpt.GenerateSmartDefaults = True
                pOpt.IncludeTransactionalScripts = False
                pOpt.IncludeCompositeObjects = True
                pOpt.DropConstraintsNotInSource = False
                pOpt.DropDmlTriggersNotInSource = False
                pOpt.DropExtendedPropertiesNotInSource = False
                pOpt.DropIndexesNotInSource = False
                pOpt.CompareUsingTargetCollation = True
                pOpt.DropStatisticsNotInSource = False

            End If

            Return pOpt

        Catch ex As Exception
            Throw New Exception("Actualizador.AplicarDacPac" + ":" + ex.ToString)
        End Try

    End Function


    Private Function GetDacPacSqlCmdVariables() As Dictionary(Of String, String)

        Try
            Dim result As New Dictionary(Of String, String)

            ' A dacpac is an OPC package, so System.IO.Packaging can open its model.xml part
            ' directly.
            Using lPfichero As FileStream = File.Open(pFichero, FileMode.Open, FileAccess.Read)

                ' Descomprimir el fichero dacpac (es un archivo zip)
                Dim lDacPac As Package = Package.Open(lPfichero)

                ' Abrir la parte que contiene el modelo de datos (model.xml)
                Dim ParteModel As Uri = New Uri("/model.xml", UriKind.Relative)
                Dim Model As PackagePart = lDacPac.GetPart(ParteModel)

                ' Configurar el lector XML para ignorar los espacios en blanco
                Dim settings As New XmlReaderSettings()
                settings.IgnoreWhitespace = True

                ' Crear el lector XML para el modelo de datos
                Using reader As XmlReader = XmlReader.Create(Model.GetStream(), settings)

                    ' Recorrer el modelo en busca de variables SQLCMD
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element Then

                            ' Matches the CustomData element that holds the SQLCMD variables, then
                            ' reads its consecutive Metadata children. Each child gives a
                            ' Name/Value pair, for example Name="Entorno" Value="Prod".
                            If reader.Name = "CustomData" AndAlso
                                    (reader.GetAttribute("Category") = "SqlCmdVariables" And
                                    reader.GetAttribute("Type") = "SqlCmdVariable") Then
                                ' Leer el elemento de la variable SQLCMD
                                reader.Read()
                                ' Every variable is a Metadata child of this one CustomData; a
                                ' repeated variable name throws from Dictionary.Add.
                                While reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "Metadata"
                                    result.Add(reader.GetAttribute("Name"), reader.GetAttribute("Value"))
                                    reader.Read()
                                End While
                            End If

                            ' Scanning stops at the Model element, so only CustomData that appears
                            ' before it is read. With no variables, the dictionary comes back
                            ' empty.
                            If reader.Name = "Model" Then
                                ' No encontramos más CustomData en la parte de modelos
                                Exit While
                            End If

                        End If

                    End While

                End Using

            End Using

            Return result

        Catch ex As Exception
            ' Clears both paths so the instance no longer refers to the rejected package before
            ' the error is rethrown.
            pFichero = ""
            pFicheroXml = ""
            pLog.Append(vbCrLf + ex.ToString())
            Throw New Exception("Actualizador.GetDacPacSqlCmdVariables" + ":" + ex.ToString)
        End Try

    End Function


    Private Sub DacService_Message(ByVal sender As Object, ByVal e As DacMessageEventArgs)
        ' An error message, for example, is logged as "[Error]:" followed by the service text,
        ' each entry on its own log line.
        Dim strMessage = "[" & e.Message.MessageType.ToString() & "]:" & e.Message.Message
        pLog.Append(vbCrLf + strMessage)
        Console.WriteLine(strMessage)
    End Sub

    Private Sub DacService_ProgressChanged(ByVal sender As Object, ByVal e As DacProgressEventArgs)
        ' Progress text is logged with a leading line break but printed to the console without
        ' one.
        Dim strMessage = vbCrLf + e.Message
        pLog.Append(strMessage)
        Console.WriteLine(e.Message)
    End Sub
End Class
