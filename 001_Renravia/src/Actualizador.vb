Imports Microsoft.SqlServer.Management.Smo
Imports Renravia.Datos
Imports Renravia.Auditoria
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Management.Common
Imports System.Text
Imports System.IO.Compression
Imports Microsoft.SqlServer.Dac.Extensions

Partial Public Class Actualizador

    Private ScriptsVacia As DataTable
    Private ScripterBD As Scripter

    Private pCnCliente As DataManager
    Private pCnVacia As DataManager
    Private pCnTmp As DataManager
    Private pCnServer As ServerConnection
    Private pSMO As Microsoft.SqlServer.Management.Smo.Server
    Private pSMOCliente As Microsoft.SqlServer.Management.Smo.Database
    Private pSMOVacia As Microsoft.SqlServer.Management.Smo.Database

    Private pServidor As String
    Private pBBDDCliente, pBBDDVacia, pBBDDTmp As String
    Private pUsuario As String
    Private pContraseña As String
    Private pConexionWindows As Boolean
    Private pInicializado As Boolean
    Private pOpciones As New ActualizadorOpciones
    Private pModo As eModoEjecucion
    Private pSaveLog As Boolean
    Private pAuditor As AuditToken
    Private pComparadorVacias As Comparador
    Private pComparadorCliente As Comparador
    Private pRecompilaTodo As Boolean?
    Private pVersionCliente As String = ""
    Private pVersionVacia As String = ""
    Private pEmpresas As String = ""
    Private pNivelCompatibilidad As eNivelCompatibilidad
    Private pCollateBD As String = ""
    Private pIdActualizacion As Integer = 0

    Public ModoAutomatico As Boolean = True

    Public DiferenciasVacia As DataTable
    Public DiferenciasCliente As DataTable
    Public DiferenciasAplicarVacia As DataTable
    Public DiferenciasAplicarCliente As DataTable
    Public DiferenciasConflicto As DataTable

    Public Event EstadoProceso As EstadoProcesoEventHandler
    Public Event IniciaPaso As IniciaPasoEventHandler
    Public Event TerminaPaso As TerminaPasoEventHandler
    Public Event NuevoMensaje As NuevoMensajeEventHandler

    Public Mensajes As New List(Of Mensaje)

    Public ReadOnly Property BBDDCliente As String
        Get
            Return pBBDDCliente
        End Get
    End Property

    Public Opciones As New ActualizadorOpciones

    ''' <summary>
    ''' Nivel de compatibilidad de la base de datos vacía
    ''' </summary>
    Public ReadOnly Property NivelCompatibilidad() As eNivelCompatibilidad
        Get
            Return pNivelCompatibilidad
        End Get
    End Property

    ''' <summary>
    ''' Constructor del objeto actualizador.
    ''' </summary>
    ''' <param name="aServidor">Servidor SQL</param>
    ''' <param name="aBBDDCliente">Base de datos del cliente</param>
    ''' <param name="aBBDDVacia">Base de datos vacía</param>
    Public Sub New(ByVal aServidor As String,
                   ByVal aBBDDCliente As String,
                   ByVal aBBDDVacia As String,
                   ByVal aUsuario As String,
                   ByVal aContraseña As String,
                   ByVal aModo As eModoEjecucion,
                   ByVal aConexionWindows As Boolean,
                   ByVal aModoConsola As Boolean,
                   ByVal aCrearBBDD As Boolean)

        pServidor = aServidor
        pBBDDCliente = aBBDDCliente
        pBBDDVacia = aBBDDVacia
        ' The temporary database name is derived from the client's, so "Ventas" gives
        ' "Tmp_Actualizador_Ventas".
        pBBDDTmp = "Tmp_Actualizador_" & pBBDDCliente

        pUsuario = aUsuario
        pContraseña = aContraseña
        pModo = aModo
        pConexionWindows = aConexionWindows
        pAuditor = New AuditToken(New AuditFileLog(False, Application.StartupPath & "\" & "Actualizador.Log"), False, Nothing, Nothing, My.User.Name, "", True, False, False, "", "", False, "", False)
        pModoConsola = aModoConsola

        '14/03/2018 Sólo comparamos datos si estamos en la IC. Evitamos que si queremos actualizar la eCube a través de la IC actualice también los datos.
        Dim vTmp As Boolean = False
        ' When creating the database, data comparison and data update stay off. Otherwise they
        ' follow Actualizador.EsIC.
        If Not aCrearBBDD Then
            vTmp = EsIC()
        End If
        ' The constructor fills the public Opciones, not pOpciones.
        With Opciones
            .ActualizacionEstructura = True
            .EjecucionScriptsFinales = True
            .EjecucionScriptsPosteriores = True
            .EjecucionScriptsPrevios = True
            .GeneracionScriptsCliente = True
            .ComprobacionesPrevias = True
            .Recompilacion = True
            .RestauracionScriptsCliente = True
            .ComparacionDatos = vTmp
            .ActualizacionDatos = vTmp
        End With

        Dim vString As String = Nothing
        Dim vStringCliente As String = Nothing

        Try

            ' vString always targets the reference database, even when the client database is
            ' created from it later.
            If aConexionWindows Then
                vString = "Data Source=" & aServidor & ";Initial Catalog=" & aBBDDVacia & ";Trusted_Connection=Yes;TrustServerCertificate=True;Encrypt=False"
            Else
                vString = "Data Source=" & aServidor & ";Initial Catalog=" & aBBDDVacia & ";Persist Security Info=True;User ID=" & aUsuario & ";Password=" & aContraseña & ";TrustServerCertificate=True;Encrypt=False"
            End If

            Dim cn As New SqlClient.SqlConnection(vString)

            ' When creating, the connection is never opened, so no reference database has to exist
            ' yet.
            If Not aCrearBBDD Then
                cn.Open()
            End If

            ' If the open fails, an exception reaches the Catch. If this block is skipped,
            ' pInicializado stays False.
            If (Not aCrearBBDD AndAlso cn.State = ConnectionState.Open) Or aCrearBBDD Then
                ' The test connection has done its check and is released.
                cn.Dispose()
                pCnVacia = New DataManager(vString, eDBType.SQL, Nothing)
                pCnVacia.Timeout = 5400

                'Abrimos una conexión al servidor
                pCnServer = New ServerConnection(New Microsoft.Data.SqlClient.SqlConnection(pCnVacia.ConnectString))
                pSMO = New Server(pCnServer)
                ' When creating, pSMOVacia stays Nothing and pNivelCompatibilidad keeps its
                ' default value.
                If Not aCrearBBDD Then
                    pSMOVacia = pSMO.Databases(pBBDDVacia)

                    '03/08/2020 Obtenemos el nivel de compatibilidad para cuando actualizemos la pCnVacía con el nv de la pCnCliente (Es/No eCubeV5) no nos revienten los asistentes
                    pNivelCompatibilidad = pSMOVacia.CompatibilityLevel
                End If

                ' In eModoGeneracionVacia, pCnCliente is never set, so GuardarLog and Log cannot
                ' be used in that mode.
                If pModo <> eModoEjecucion.eModoGeneracionVacia Then
                    If aConexionWindows Then
                        vStringCliente = "Data Source=" & aServidor & ";Initial Catalog=" & aBBDDCliente & ";Trusted_Connection=Yes;TrustServerCertificate=True;Encrypt=False"
                    Else
                        vStringCliente = "Data Source=" & aServidor & ";Initial Catalog=" & aBBDDCliente & ";Persist Security Info=True;User ID=" & aUsuario & ";Password=" & aContraseña & ";TrustServerCertificate=True;Encrypt=False"
                    End If

                    If pModo = eModoEjecucion.eModoCrear Then
                        ' eModoCrear refuses a database that already exists. The new database is
                        ' created through the reference connection string.
                        If pSMO.Databases(pBBDDCliente) IsNot Nothing Then Throw New Exception("ERROR.La base de datos " & pBBDDCliente & " ya existe")
                        Dim vDb As New DatabaseHelper
                        If Not vDb.CreaBaseDeDatos(pBBDDCliente, vString, False, True) Then Throw New Exception("Error creando base de datos")
                    End If
                    pCnCliente = New DataManager(vStringCliente, eDBType.SQL, pAuditor, True, Nothing)
                    pCnCliente.Timeout = 5400
                    ' When creating, pSMOCliente stays Nothing and no ANSI_WARNINGS setting is
                    ' sent.
                    If Not aCrearBBDD Then

                        ' ANSI_WARNINGS is set on the client connection before any other work: ON
                        ' for version 5, OFF otherwise.
                        If EsVersion5() Then
                            pCnCliente.ExecuteSql("SET ANSI_WARNINGS ON")
                        Else
                            pCnCliente.ExecuteSql("SET ANSI_WARNINGS OFF")
                        End If
                        pSMOCliente = pSMO.Databases(pBBDDCliente)
                    End If
                End If

                ' Nothing means it is not yet decided whether everything must be recompiled.
                pRecompilaTodo = Nothing
                pInicializado = True


            End If

        Catch e As Exception
            ' Every connection failure is rethrown with a common prefix, and the cause is kept as
            ' InnerException.
            Throw New Exception("Actualizador: Error conectando con bases de datos." & vbNewLine & e.Message, e)

        End Try

    End Sub

#Region "Método de ejecución principal"

    Private pFicheroXml As String
    Private pLog As StringBuilder
    Private pScript As String
    Private pResult As Boolean
    Private pReport As String = ""

    Private pTempFolder As String = Nothing

    ''' <summary>
    ''' Fecha y hora de inicio del proceso de actualización
    ''' </summary>
    Private pInicio As DateTime

    ''' <summary>
    ''' Fecha y hora de final del proceso de actualización estimada
    ''' </summary>
    Private pFinEstimado As DateTime

    ''' <summary>
    ''' Nombre del fichero DACPAC
    ''' </summary>
    Private pDacName As String

    ''' <summary>
    ''' Versión del fichero DACPAC
    ''' </summary>
    Private pDacVersion As String

    ''' <summary>
    ''' Fecha y hora de final real del proceso de actualización
    ''' </summary>
    Private pFinReal As DateTime
    ''' <summary>
    ''' Progreso del proceso en %.
    ''' </summary>
    Private pProgress As Integer = 0
    Private pDacPacVariables As Dictionary(Of String, String)

    ''' <summary>
    ''' Identificador de idioma al usar el asistente para generar la BBDD vacía
    ''' </summary>
    Private pIdiomaBd As Integer = -1

    ''' <summary>
    ''' Identificador de idioma al usar el asistente para generar la BBDD vacía
    ''' </summary>
    Public Property IdiomaBBDD() As Integer
        Get
            Return pIdiomaBd
        End Get
        Set(ByVal value As Integer)
            pIdiomaBd = value
        End Set
    End Property

    ''' <summary>
    ''' Nivel de recompilación del motor
    ''' </summary>
    Private pNumeroRecompilaciones As Integer = 4

    ''' <summary>
    ''' Nivel de recompilación del motor
    ''' </summary>
    Public Property NumeroRecompilaciones() As Integer
        Get
            Return pNumeroRecompilaciones
        End Get
        Set(ByVal value As Integer)
            pNumeroRecompilaciones = value
        End Set
    End Property

    ''' <summary>
    ''' Verdadero si se debe guardar el log, falso en caso contrario.
    ''' </summary>
    Public Property GuardarLog() As Boolean
        Get
            ' pCnCliente must exist. It is Nothing when the mode is eModoGeneracionVacia.
            Return pCnCliente.AdtToken.LogToFile.LogToFileOn
        End Get
        Set(ByVal value As Boolean)
            ' Every assignment deletes the previous log file; file logging is turned on or off as given.
            If My.Computer.FileSystem.FileExists(pCnCliente.AdtToken.LogToFile.LogFilename) Then My.Computer.FileSystem.DeleteFile(pCnCliente.AdtToken.LogToFile.LogFilename)
            pCnCliente.AdtToken.LogToFile.LogToFileOn = value
        End Set
    End Property

    ''' <summary>
    ''' Contiene el log de la última ejecución.
    ''' </summary>
    Public ReadOnly Property Log() As String
        Get
            ' This returns the whole log file only while file logging is on. Otherwise it returns
            ' an empty string.
            If GuardarLog Then
                Return My.Computer.FileSystem.ReadAllText(pCnCliente.AdtToken.LogToFile.LogFilename)
            Else
                Return ""
            End If
        End Get
    End Property

#End Region

#Region "Modo Consola"

    Private pModoConsola As Boolean
    Private pOpt As DacDeployOptions

#End Region

#Region "Funcionalidades auxiliares"

    Private pFichero As String


    Private pScriptsPropiedadesExtendidas As New Dictionary(Of String, Specialized.StringCollection)

#End Region

End Class
