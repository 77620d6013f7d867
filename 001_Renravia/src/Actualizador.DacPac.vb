' Prepares and deploys a DACPAC package against the client database through DacFx, and compares
' the empty reference database with the client one. PreparaFichero must run first. It picks the
' package (given directly or found inside a zip), builds the shared deploy options, reads the
' SqlCmd variables from model.xml, applies any publish.xml overrides, and records the package name
' and version. AplicarDacPac then loads pFichero, copies the variables into the options, and
' either generates a script or deploys, streaming DacFx messages into pLog and EstadoProceso.
' Progress is time-based: a per-package history in My.Settings gives the expected end, and
' DacPacProgress turns elapsed time into a percentage.
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.IO.Packaging
Imports System.Reflection
Imports System.Xml
Imports Renravia.Datos
Imports Renravia.Utilidades

Partial Public Class Actualizador
    ' Mensages de información procesados
    'Propiedades para DacPac
    ''' <summary>
    ''' Devuelve los objetos del tipo indicado que existen en la BBDD Vacia pero no en la del Cliente o son distintos
    ''' </summary>
    ''' <param name="aTipos">Tipo de objetos a buscar 'P,FN,FS'</param>
    ''' <returns></returns>
    Private Function DameObjetosVacia(aTipos As String) As DataTable
        Try
            ' The type codes are passed through Util.SQLString one by one and then joined in their
            ' given order inside parentheses, giving the IN list used by every branch of both
            ' queries.
            Dim lstr() As String = aTipos.Split(","c)

            For i As Integer = LBound(lstr) To UBound(lstr)
                lstr(i) = Util.SQLString(lstr(i))
            Next

            Dim tipos As String = "(" & String.Join(",", lstr) & ")"

            ' With pRecompilaTodo set, every module of the requested types in the empty database
            ' is returned whether or not the client already has it. Actualizador_Objetos rows need
            ' xtype XM and also need XM among the requested types, so for aTipos "P,FN" that
            ' second branch returns nothing.
            If pRecompilaTodo Then
                Return pCnVacia.DataTable("SELECT DISTINCT " &
                                          "so.Name COLLATE " & pCollateBD & " Objeto, so.type COLLATE " & pCollateBD & " type, asm.definition COLLATE " & pCollateBD & " Script " &
                                          "FROM  sys.sql_modules asm " &
                                          "INNER JOIN sys.objects so on asm.object_id = so.object_id  " &
                                          "WHERE so.type COLLATE " & pCollateBD & " in " & tipos & " " &
                                          "UNION " &
                                          "SELECT DISTINCT " &
                                          "ao.Name COLLATE " & pCollateBD & " Objeto, ao.xtype COLLATE " & pCollateBD & " type, ao.Script COLLATE " & pCollateBD & " Script " &
                                          "FROM Actualizador_Objetos ao " &
                                          "WHERE ao.xtype COLLATE " & pCollateBD & " in " & tipos & " AND ao.xtype COLLATE " & pCollateBD & " = 'XM'")
            Else
                ' Otherwise a module is kept when no client object with the same name and type has
                ' an identical definition, because the left joins leave asmcli null both when the
                ' object is missing and when its text differs. XM rows are kept only when the
                ' client has no XML schema collection of that name outside the sys schema. Every
                ' comparison is forced to pCollateBD so columns from the two databases can be
                ' compared and unioned.
                Return pCnVacia.DataTable("SELECT DISTINCT so.Name COLLATE " & pCollateBD & " Objeto, so.type COLLATE " & pCollateBD & " type, asm.definition COLLATE " & pCollateBD & " Script " &
                                          " FROM sys.sql_modules asm " &
                                          " INNER JOIN sys.objects so on asm.object_id = so.object_id " &
                                          " LEFT JOIN [" & Replace(pBBDDCliente, "]", "]]") & "].sys.objects socli      on so.name = socli.name COLLATE " & pCollateBD & " AND so.type = socli.type COLLATE " & pCollateBD &
                                          " LEFT JOIN [" & Replace(pBBDDCliente, "]", "]]") & "].sys.sql_modules asmcli on socli.object_id = asmcli.object_id AND asm.definition=asmcli.definition COLLATE " & pCollateBD &
                                          " WHERE so.type COLLATE " & pCollateBD & " in " & tipos & "  AND asmcli.object_id IS NULL" &
                                          " UNION" &
                                          " SELECT DISTINCT ao.Name COLLATE " & pCollateBD & " Objeto, ao.xtype COLLATE " & pCollateBD & " type, ao.Script COLLATE " & pCollateBD & " Script " &
                                          " FROM Actualizador_Objetos ao " &
                                          " WHERE ao.xtype COLLATE " & pCollateBD & " in " & tipos & " AND ao.xtype COLLATE " & pCollateBD & " = 'XM' AND" &
                                          " NOT EXISTS (SELECT 1 FROM [" & Replace(pBBDDCliente, "]", "]]") & "].sys.xml_schema_collections xmlesqCli " &
                                          vbTab & vbTab & "INNER JOIN  [" & Replace(pBBDDCliente, "]", "]]") & "].sys.schemas esqCli ON esqCli.schema_id = xmlesqCli.schema_id WHERE esqCli.name<>'sys' AND xmlesqCli.name COLLATE " & pCollateBD & " = ao.name COLLATE " & pCollateBD & ") ")
            End If
        Catch ex As Exception
            ' Every method here handles errors the same way: in console mode the error is rethrown
            ' prefixed with the method name, otherwise a message box is shown and a neutral value
            ' is returned.
            If pModoConsola Then
                Throw New Exception("Actualizador.DameObjetosVacia:" & ex.Message)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.DameObjetosVacia")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Indica si la BBDD es del tipo IC
    ''' </summary>
    ''' <returns></returns>
    Public Function EsIC() As Boolean
        Try
            ' True only when the TIPO_BBDD value of the empty database reads exactly IC; any
            ' failure outside console mode yields False.
            Return gCnVacia.Valor("SELECT Valor FROM LORNEVAN_Configuracion WHERE Parametro = 'TIPO_BBDD'").ToString = "IC"
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.EsIC:" & ex.Message)
            End If
            MsgBox("EsIC:" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Indica si la BBDD vacia es de la versión 5
    ''' </summary>
    ''' <returns></returns>
    Public Function EsVersion5() As Boolean
        Try
            ' Only the first character of VERSION is compared, so a value of 5.2.1 counts as
            ' version 5 while 15 does not, since its first character is 1.
            Return gCnVacia.Valor("SELECT SUBSTRING(Valor,1,1) FROM LORNEVAN_Configuracion WHERE Parametro = 'VERSION'").ToString = "5"
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.EsVersion5:" & ex.Message)
            End If
            MsgBox("EsVersion5:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a plain-text report of the run and sends it by SMTP. The subject shows machine,
    ''' server, client database and the version change. The body lists summary lines, then the type,
    ''' step, object, text and script of each Mensaje. Every exception is caught and discarded, so a
    ''' failed send never reaches the caller.
    ''' </summary>
    Private Sub EnviaCorreo()
        Dim MyMailMessage As MailMessage
        Dim MySmtpClient As SmtpClient
        Try
            MyMailMessage = New MailMessage("info@empresa.example", "soporte@empresa.example")

            With MyMailMessage
                .Subject = "Actualizador [" & My.Computer.Name & "] " & pServidor & "." & pBBDDCliente & " (" & pVersionCliente & " -> " & pVersionVacia & ")"

                ' Body starts empty, so each += appends one more line in order.
                .Body += ("Actualización de las empresas: " & pEmpresas & vbCrLf)
                .Body += ("Equipo: " & My.Computer.Name & vbCrLf)
                .Body += ("Servidor: " & pServidor & vbCrLf)
                .Body += ("BBDD Cliente: " & pBBDDCliente & vbTab & "(" & pVersionCliente & ")" & vbCrLf)
                .Body += ("BBDD Vacia: " & pBBDDVacia & vbTab & "(" & pVersionVacia & ")" & vbCrLf)
                ' Only major, minor and build are shown; the revision part is left out.
                .Body += "Versión Actualizador.exe: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & vbCrLf
                .Body += ("Fecha: " & Now.ToString & vbCrLf)
                .Body += ("Mensajes: " & Mensajes.Count) & vbCrLf & vbCrLf

                For Each oMsg As Mensaje In Mensajes
                    .Body += ("Tipo: " & oMsg.Tipo & vbCrLf)
                    .Body += ("Paso: " & oMsg.Paso & vbCrLf)
                    .Body += ("Objeto: " & oMsg.Objeto & vbCrLf)
                    .Body += ("Mensaje: " & vbCrLf & oMsg.Mensaje & vbCrLf)
                    .Body += ("Script: " & vbCrLf & oMsg.Script & vbCrLf)
                Next
            End With
            MySmtpClient = New SmtpClient("mail.empresa.example")
            ' The SMTP server is authenticated with the credentials of the current Windows user.
            MySmtpClient.UseDefaultCredentials = True
            MySmtpClient.Send(MyMailMessage)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates the shared pOpt on first call and returns that same instance afterwards. Overrides
    ''' applied by PreparaFichero and variables set by AplicarDacPac therefore stay on it across
    ''' later files. The defaults block deployments that may lose data, never create the database,
    ''' and keep constraints, triggers, indexes, statistics and extended properties that the package
    ''' lacks.
    ''' </summary>
    Public Function GetDeployOptions() As DacDeployOptions
        Try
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
            If pModoConsola Then
                Throw New Exception("Actualizador.AplicarDacPac:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.AplicarDacPac")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' With script set, only pScript is filled with the generated deployment script; otherwise the
    ''' package is deployed to pBBDDCliente on pCnCliente.
    ''' </summary>
    Public Sub AplicarDacPac(path As String, script As Boolean)
        Try
            Dim oDacServices As DacServices

            ' PreparaFichero must have succeeded first, since it is what sets pFichero.
            If pFichero Is Nothing Then Throw New Exception("Actualizador.AplicarDacPac: No se seleccióno fichero a implementar")

            oDacServices = Nothing
            Try
                Using oDacpac As DacPackage = DacPackage.Load(pFichero, DacSchemaModelStorageType.File)
                    ' Load DacServices
                    oDacServices = New DacServices(pCnCliente.ConnectString)

                    Dim opt As DacDeployOptions = GetDeployOptions()

                    ' Cleared first so variables from an earlier run do not linger; the current
                    ' pDacPacVariables, which callers may edit through DacPacVariables, is copied
                    ' in whole.
                    opt.SqlCommandVariableValues.Clear()
                    For Each vari As KeyValuePair(Of String, String) In pDacPacVariables
                        opt.SqlCommandVariableValues.Add(vari.Key, vari.Value)
                    Next

                    ' Register events
                    AddHandler oDacServices.Message, AddressOf DacService_Message
                    ' Handlers are attached before deploying so every DacFx message reaches pLog,
                    ' and they are detached in the Finally block even when deployment fails.
                    AddHandler oDacServices.ProgressChanged, AddressOf DacService_ProgressChanged
                    ' Deploy the package
                    pLog = New StringBuilder(1048576)
                    ' pInicio must be set before CalculaFinEstimado, because the estimated end is
                    ' computed as an offset from it.
                    pInicio = Now()
                    CalculaFinEstimado()
                    pProgress = 0

                    ' The run is assumed successful; only the inner catch clears pResult.
                    pResult = True
                    pScript = ""

                    ' Passes the folder holding the package to deployment contributors, e.g.
                    ' C:\Temp\abc\Cliente.dacpac gives dacPacPath="C:\Temp\abc". A bare file name
                    ' gives an empty folder.
                    opt.AdditionalDeploymentContributorArguments = "dacPacPath=""" & System.IO.Path.GetDirectoryName(pFichero) & """"

                    ' Script generation skips GuardaFinReal, so only real deployments feed the
                    ' timing history.
                    If script Then
                        pScript = oDacServices.GenerateDeployScript(oDacpac, pBBDDCliente, opt)
                    Else
                        ' Passing True upgrades the existing client database in place instead of
                        ' creating a new one.
                        oDacServices.Deploy(oDacpac, pBBDDCliente, True, opt)
                        GuardaFinReal()
                    End If
                End Using
            Catch ex As Exception
                ' The exception text is put at the start of the log so it reads first, then the
                ' error goes to the outer handler.
                pLog.Insert(0, ex.ToString & vbCrLf)
                pResult = False
                Throw ex
            Finally
                ' oDacServices stays Nothing when the package fails to load, and then there is
                ' nothing to detach.
                If oDacServices IsNot Nothing Then
                    ' Unregister events
                    RemoveHandler oDacServices.Message, AddressOf DacService_Message
                    RemoveHandler oDacServices.ProgressChanged, AddressOf DacService_ProgressChanged
                End If
            End Try
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.AplicarDacPac:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.AplicarDacPac")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a .dacpac path directly, or a .zip whose one custom package is chosen; the extension
    ''' check ignores case. For a zip, the previous temporary folder is deleted, the archive is
    ''' extracted to a new one, and only the top-level .dacpac files are examined. Any error outside
    ''' console mode leaves pFichero Nothing, which is how callers see that preparation failed.
    ''' </summary>
    Public Sub PreparaFichero(aFileName As String)
        Try
            Dim oFileInfo As FileInfo
            Dim Externo As String()

            pFichero = Nothing
            pFicheroXml = Nothing

            If aFileName.ToLower.EndsWith(".dacpac") Then
                pFichero = aFileName
            ElseIf aFileName.ToLower.EndsWith(".zip") Then
                'Creamos una carpeta temporal
                If pTempFolder IsNot Nothing AndAlso Directory.Exists(pTempFolder) Then
                    Directory.Delete(pTempFolder, True)
                End If
                pTempFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
                ' New random names are drawn until one matches neither an existing folder nor an
                ' existing file.
                While IO.Directory.Exists(pTempFolder) Or IO.File.Exists(pTempFolder)
                    pTempFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
                End While
                Directory.CreateDirectory(pTempFolder)
                'Extraemos el contenido del ZIP
                ZipFile.ExtractToDirectory(aFileName, pTempFolder)

                Externo = Directory.GetFiles(pTempFolder, "*.dacpac")

                For Each x As String In Externo
                    oFileInfo = New FileInfo(x)
                    Select Case oFileInfo.Name.ToLower
                        ' Packages on this fixed list are skipped; exactly one other package must
                        ' remain, and a second one or none at all stops preparation.
                        Case "erpahorasoluciones.dacpac", "erpestandar.dacpac", "erpconfigurables.dacpac", "erptipos.dacpac", "master.dacpac", "erppersonalizados.dacpac", "erpapi.dacpac", "erpcrm.dacpac", "erppda.dacpac", "erpservicio.dacpac", "erpsii.dacpac", "erptpv.dacpac"
                        Case Else
                            If pFichero IsNot Nothing Then
                                Throw New Exception("El fichero contiene varios DACPACs personalizados, No es posible continuar")
                            Else
                                pFichero = oFileInfo.FullName
                            End If
                    End Select
                Next
                If pFichero Is Nothing Then
                    Throw New Exception("El fichero no contiene ningún DACPAC personalizado")
                End If
            Else
                Throw New Exception("Fichero no válido")
            End If

            ' Makes sure pOpt exists before publish.xml overrides are written into it.
            GetDeployOptions()
            pDacPacVariables = GetDacPacSqlCmdVariables()

            ' The options file is looked up next to the package: first with the same base name, so
            ' Cliente.dacpac looks for Cliente.publish.xml, then Externos.publish.xml in the same
            ' folder.
            If File.Exists(Path.ChangeExtension(pFichero, ".publish.xml")) Then
                'Si tiene asociado fichero opciones lo leemos y actualizamos las opciones
                pFicheroXml = Path.ChangeExtension(pFichero, ".publish.xml")
            ElseIf File.Exists(Path.Combine(Path.GetDirectoryName(pFichero), "Externos.publish.xml")) Then
                pFicheroXml = Path.Combine(Path.GetDirectoryName(pFichero), "Externos.publish.xml")
            End If
            If Not String.IsNullOrEmpty(pFicheroXml) Then
                Try
                    Dim Doc As XmlDocument = New XmlDocument()
                    ' No resolver is set, so loading never fetches external DTDs or entities.
                    Doc.XmlResolver = Nothing
                    Doc.Load(pFicheroXml)
                    ' Only the children of the root's first child are read. Each element name is
                    ' matched to a DacDeployOptions property of the same name, and only Boolean
                    ' and Integer properties are set. For example, BlockOnPossibleDataLoss holding
                    ' False overrides the default True, while unknown names or other property
                    ' types are ignored.
                    Dim rootNode As XmlElement = Doc.DocumentElement.FirstChild
                    Dim myType As Type = pOpt.GetType()
                    For Each node As XmlElement In rootNode.ChildNodes
                        Dim propertyName As String = node.Name
                        Dim propertyValue As String = node.InnerText
                        ' Obtener la información de la propiedad
                        Dim propertyInfo As PropertyInfo = myType.GetProperty(propertyName)

                        If propertyInfo IsNot Nothing Then
                            ' Convertir el valor del XML al tipo adecuado
                            Dim propertyType As Type = propertyInfo.PropertyType
                            If propertyType Is GetType(Boolean) Then
                                propertyInfo.SetValue(pOpt, CBool(propertyValue))
                            ElseIf propertyType Is GetType(Integer) Then
                                propertyInfo.SetValue(pOpt, CInt(propertyValue))
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' Any parsing or conversion error is reported together with the options file
                    ' path.
                    Throw New Exception(String.Format("Error leyendo fichero de opciones {0}." & ex.Message, pFicheroXml))
                End Try
            End If

            ' The package is opened again only to record its name and version for the history and
            ' the properties.
            Using oDacpac As DacPackage = DacPackage.Load(pFichero, DacSchemaModelStorageType.File)
                pDacName = oDacpac.Name
                pDacVersion = oDacpac.Version.ToString
            End Using
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.PreparaFichero:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.PreparaFichero")
            pFichero = Nothing
            pFicheroXml = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each DacFx message is logged as "[Type]:text" and raised with the current pProgress. That
    ''' value only changes when DacPacProgress is read, so several events can report the same
    ''' percentage.
    ''' </summary>
    Private Sub DacService_Message(ByVal sender As Object, ByVal e As DacMessageEventArgs)
        Dim msg As String = "[" & e.Message.MessageType.ToString & "]:" & e.Message.Message

        pLog.Append(vbCrLf & msg)
        If pModoConsola Then Console.WriteLine(msg)
        RaiseEvent EstadoProceso(msg, pProgress)
    End Sub
    ''' <summary>
    ''' Same path as DacService_Message but without the type prefix; the console gets the text
    ''' without the leading line break.
    ''' </summary>
    Private Sub DacService_ProgressChanged(ByVal sender As Object, ByVal e As DacProgressEventArgs)
        Dim msg As String = vbCrLf & e.Message

        pLog.Append(msg)
        If pModoConsola Then Console.WriteLine(e.Message)
        RaiseEvent EstadoProceso(msg, pProgress)
    End Sub

    ''' <summary>
    ''' The expected duration is the average stored for this package name: total seconds divided by
    ''' executions. For example, Tiempo 900 over 3 runs gives 300 s. With no history, or when the
    ''' division cannot convert to an integer (such as zero executions), it falls back to five
    ''' minutes.
    ''' </summary>
    Private Sub CalculaFinEstimado()
        Try
            Dim tiempoSegundos As Integer = 0
            ' The history table is created and saved on first use with the three columns that
            ' CalculaFinEstimado and GuardaFinReal read.
            If My.Settings.HistoricoDacPacs Is Nothing Then
                My.Settings.HistoricoDacPacs = New DataTable("Ejecuciones")
                My.Settings.HistoricoDacPacs.Columns.Add("Proyecto", GetType(String))
                My.Settings.HistoricoDacPacs.Columns.Add("Ejecuciones", GetType(Integer))
                My.Settings.HistoricoDacPacs.Columns.Add("Tiempo", GetType(Integer))
                My.Settings.Save()
            End If
            ' Single quotes in the package name are doubled so the DataTable filter expression
            ' stays valid.
            Dim historial() As DataRow = My.Settings.HistoricoDacPacs.Select("Proyecto='" & pDacName.Replace("'", "''") & "'")
            If historial.Length = 0 Then
                tiempoSegundos = 5 * 60
            Else
                Try
                    tiempoSegundos = CInt(historial(0)("Tiempo")) / CInt(historial(0)("Ejecuciones"))
                Catch ex As Exception
                    tiempoSegundos = 5 * 60
                End Try
            End If
            pFinEstimado = DateAdd(DateInterval.Second, tiempoSegundos, pInicio)
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.CalculaFinEstimado:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.CalculaFinEstimado")
        End Try
    End Sub
    ''' <summary>
    ''' Runs only after a successful deployment. It creates the package row on first use, then adds
    ''' one execution and the elapsed seconds, so runs of 280 s and 320 s leave 2 and 600, giving a
    ''' next estimate of 300 s. AcceptChanges and Save persist the table in user settings.
    ''' </summary>
    Private Sub GuardaFinReal()
        Try
            If pResult Then
                Dim historial() As DataRow = My.Settings.HistoricoDacPacs.Select("Proyecto='" & pDacName.Replace("'", "''") & "'")
                Dim registro As DataRow = Nothing
                If historial.Length = 0 Then
                    registro = My.Settings.HistoricoDacPacs.NewRow
                    registro("Proyecto") = pDacName
                    registro("Ejecuciones") = 0
                    registro("Tiempo") = 0
                    My.Settings.HistoricoDacPacs.Rows.Add(registro)
                Else
                    registro = historial(0)
                End If
                registro("Ejecuciones") = CInt(registro("Ejecuciones")) + 1
                registro("Tiempo") = CInt(registro("Tiempo")) + Date.Now.Subtract(pInicio).TotalSeconds
                My.Settings.HistoricoDacPacs.AcceptChanges()
                My.Settings.Save()
            End If
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.GuardaFinReal:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.GuardaFinReal")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the package as an OPC archive and streams its /model.xml. When it finds the CustomData
    ''' element for SqlCmd variables, it reads the consecutive Metadata children as Name/Value
    ''' pairs.
    ''' </summary>
    Private Function GetDacPacSqlCmdVariables() As Dictionary(Of String, String)
        Try
            Dim dacPacVariables = New Dictionary(Of String, String)()

            ' The package is only read, so a read-only file opens too.
            Using fs As FileStream = File.Open(pFichero, FileMode.Open, FileAccess.Read)
                Dim dacPacArchive = Package.Open(fs)

                Dim relativeModelUri As Uri = New Uri("/model.xml", UriKind.Relative)

                ' Read SqlCmd variables from the model
                Dim modelPart = dacPacArchive.GetPart(relativeModelUri)

                Dim settings = New XmlReaderSettings()
                settings.IgnoreWhitespace = True
                Using reader As XmlReader = XmlReader.Create(modelPart.GetStream(), settings)
                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element Then
                            If reader.Name = "CustomData" AndAlso
                                (reader.GetAttribute("Category") = "SqlCmdVariables" And
                                reader.GetAttribute("Type") = "SqlCmdVariable") Then

                                ' Advance to Metadata child
                                reader.Read()

                                ' Every variable is a Metadata child of this one CustomData.
                                While reader.NodeType = XmlNodeType.Element AndAlso
                                    reader.Name = "Metadata"
                                    ' A repeated variable name makes Dictionary.Add throw, which
                                    ' sends control to the catch below.
                                    dacPacVariables.Add(reader.GetAttribute("Name"), reader.GetAttribute("Value"))
                                    reader.Read()
                                End While
                            End If

                            ' Skip the rest of the file once the Model element is reached
                            ' because SqlCmd is at model level.
                            If reader.Name = "Model" Then Exit While
                        End If
                    End While
                End Using
            End Using

            Return dacPacVariables
        Catch ex As Exception
            ' On failure, both file fields are emptied and the error is also appended to the log.
            pFichero = ""
            pFicheroXml = ""
            pLog.Append(vbCrLf & ex.ToString)
            If pModoConsola Then
                Throw New Exception("Actualizador.GetDacPacSqlCmdVariables:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.GetDacPacSqlCmdVariables")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The percentage is elapsed time over estimated time, clamped to 0 to 100. For example, with a
    ''' 300 s estimate and 150 s elapsed it gives 50; runs longer than the estimate stay at 100
    ''' until they end.
    ''' </summary>
    Private Sub UpdateProgressBar()
        Try
            Dim _tiempoEstimado As TimeSpan = pFinEstimado.Subtract(pInicio)
            Dim _tiempoActual As TimeSpan = Date.Now.Subtract(pInicio)
            Dim porcentaje As Decimal = _tiempoActual.TotalSeconds * 100 / _tiempoEstimado.TotalSeconds
            If porcentaje < 0 Then porcentaje = 0
            If porcentaje > 100 Then porcentaje = 100
            pProgress = porcentaje
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.UpdateProgressBar:" & ex.ToString)
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.UpdateProgressBar")
        End Try
    End Sub

    Public ReadOnly Property DacPacFile As String
        Get
            Return pFichero
        End Get
    End Property

    Public ReadOnly Property DacPacResult As Boolean
        Get
            Return pResult
        End Get
    End Property

    Public ReadOnly Property DacPacProgress As Integer
        Get
            ' Recomputed on every read, so the value follows the clock rather than DacFx events.
            UpdateProgressBar()
            Return pProgress
        End Get
    End Property

    Public ReadOnly Property DacPacLog As String
        Get
            ' The builder itself is the lock object, and it is replaced at the start of each
            ' AplicarDacPac.
            SyncLock pLog
                Return pLog.ToString()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property DacPacScript As String
        Get
            Return pScript
        End Get
    End Property

    Public Property DacPacVariables As Dictionary(Of String, String)
        Get
            Return pDacPacVariables
        End Get
        Set(value As Dictionary(Of String, String))
            ' Callers can replace the variables between PreparaFichero and AplicarDacPac; the new
            ' dictionary is what gets copied into the deploy options.
            pDacPacVariables = value
        End Set
    End Property

    Public ReadOnly Property DacPacName As String
        Get
            Return pDacName
        End Get
    End Property

    Public ReadOnly Property DacPacVersion As String
        Get
            Return pDacVersion
        End Get
    End Property

    Public ReadOnly Property DacPacOptionsFile As String
        Get
            ' Nothing when no publish.xml was found for the current package.
            Return pFicheroXml
        End Get
    End Property
End Class
