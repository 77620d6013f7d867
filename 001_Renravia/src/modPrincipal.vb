' Parses the command-line switches into local values, picks one run mode, and then runs either a
' console workflow or the login and main windows. Every database console mode checks its required
' switches, copies the connection values into My.Settings and calls Conecta to build the shared
' DataManager objects and gActualizador. It then wires handlers that echo progress to the console,
' runs one operation whose Finally calls Termina, and rethrows any captured message. The outer
' Catch sends errors to stderr and sets exitCode in console modes, or shows a message box
' otherwise. An AssemblyResolve handler stays registered for the whole of Main and loads missing
' assemblies from a dll\x64 or dll\x86 folder under the base directory.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports System.Collections.Generic

Imports Renravia.Datos
Imports Renravia.Utilidades

Module modPrincipal

    ''' <summary>
    ''' Win32 entry points. AttachConsole(-1) attaches the process to the console of the process
    ''' that started it, so Console writes can appear there. FreeConsole detaches it again in Main's
    ''' Finally.
    ''' </summary>
    Public Declare Function AttachConsole Lib "kernel32.dll" (dwProcessId As Int32) As Boolean
    Public Declare Function FreeConsole Lib "kernel32.dll" () As Boolean

    ''' <summary>
    ''' Replaced with a new instance on every call to Conecta. Main adds its event handlers only
    ''' after Conecta returns, and any property such as IdiomaBBDD or GuardarLog must also be set
    ''' after that call.
    ''' </summary>
    Public gActualizador As Actualizador
    ''' <summary>
    ''' Conecta builds this only when gModo is not eModoGeneracionVacia, so in generation mode it
    ''' keeps whatever value it had, which is Nothing on a fresh run.
    ''' </summary>
    Public gCnCliente As DataManager
    ''' <summary>
    ''' Points at the catalog held in My.Settings.BBDDVacia. Several modes copy the client database
    ''' name into that setting, so there this connection targets the client database.
    ''' </summary>
    Public gCnVacia As DataManager

    ''' <summary>
    ''' The values are 0 and 1 by position.
    ''' </summary>
    Public Enum eExitCodes
        eExito
        eError
    End Enum

    'Variable con información de si vamos a ejecutar desde la consola
    Public gModoConsola As Boolean
    ''' <summary>
    ''' Starts at 0. It is set to 1 by the outer Catch, and in console mode also by Generador and
    ''' Actualizador.Actualiza when they catch an error and return False.
    ''' </summary>
    Public exitCode As UInt32
    'Variable con información de si tenemos que rtealizar peticiones de debug en consola
    Public gDebug As Boolean

    ''' <summary>
    ''' Left as eModoNoEstablecido when no mode switch is given, which sends Main down the forms
    ''' path. Each mode switch overwrites it, so if several are passed, the last one wins.
    ''' </summary>
    Public gModo As eModoEjecucion = eModoEjecucion.eModoNoEstablecido

    'Número de veces que intentamos recompilar objetos que darán error por estar mal ordenados
    Public pNumeroRecompilaciones As Int32 = 4

    Public Sub Main()
        Dim vServidor As String = Nothing
        Dim vBBDDCliente As String = Nothing
        Dim vBBDDVacia As String = Nothing
        Dim vUsuario As String = Nothing
        Dim vContraseña As String = Nothing
        Dim vConexionWindows As Boolean = False
        Dim vNumeroVersion As String = Nothing

        Dim vFicheroDacPac As String = Nothing
        Dim vAplicarScript As Boolean = False
        Dim vCrearConstraints As Boolean = False
        ' -1 marks "no /i given". Only create mode checks it and refuses to continue while it is
        ' still -1.
        Dim vIdioma As Int32 = -1
        Dim vGuardarLog As Boolean = False


        Dim vStoreDeploy As String = Nothing
        Dim vTableDeploy As String = Nothing
        Dim vHotfixCodeType As String = Nothing
        Dim vHotfixValor As String = Nothing
        Dim vHotfixEntidad As Boolean = False
        Dim vPathScriptsAEjecutar As String = Nothing
        Dim vEliminarDesactivadas As Boolean = False
        Dim vScriptCreateTableStructure As String = Nothing
        Dim vTableCreateTableStructure As String = Nothing
        Dim vScriptAlterScriptStatus As String = Nothing
        ' Defaults used when /sdt, /tdt or /hct are absent. The first two go to the Hotfixeador
        ' constructor and the third goes to AplicarHotfix.
        Dim vTiempoDeployTables As Int32 = 60
        Dim vTiempoDeployScripts As Int32 = 60
        Dim vHotfixComplementaryTimeout As Int32 = 600
        Dim vUtilizaTransaccionesSQLsPersonalizados As Boolean = False
        Dim vUtilizaTransaccionesSQLsHotfix As Boolean = False
        ' Cleared by /ncs. When False, generation mode skips CompararScripts and treats the
        ' comparison as passed.
        Dim vIncorporarScriptsComplementarios As Boolean = True


        Try
            ' Registered before any other work, so that types first touched later in Main
            ' (including inside the forms) can be found by ServiceAssemblyResolver. The Finally
            ' removes it again.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ServiceAssemblyResolver

            ' Environment.GetCommandLineArgs puts the executable path at index 0. The loop starts
            ' at 0 and compares that path too, but the path matches none of the switches, so it
            ' has no effect.
            Dim args As String() = Environment.GetCommandLineArgs()
            Dim NumParm As String
            Dim I As Integer

            If args.Length > 0 Then
                For I = 0 To args.Length - 1

                    NumParm = args(I)
                    ' String.Compare with ignoreCase True makes every switch case-insensitive, so
                    ' "/G" and "/g" are the same. Matching is on the whole argument, which is why
                    ' "/v" never matches "/vv".
                    If String.Compare(NumParm, "/g", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo generación de bbdd vacia
                        gModo = eModoEjecucion.eModoGeneracionVacia
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/c", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo creación de bbdd vacia
                        gModo = eModoEjecucion.eModoCrear
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/a", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo actualización de bbdd
                        gModo = eModoEjecucion.eModoActualizar
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/dacpac", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo aplicación de DacPac
                        gModo = eModoEjecucion.eModoDacPac
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/hotfix", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo generación de script de hotfix
                        gModo = eModoEjecucion.eModoHotFix
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/cp", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo modificación de procesos personalizados
                        gModo = eModoEjecucion.eModoProcesosPersonalizados
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/ah", True) = 0 Then
                        'Estamos ejecutando el programa desde la consola
                        'En modo Aplicación de Hotfix
                        gModo = eModoEjecucion.eModoAplicarHotfix
                        gModoConsola = True
                    ElseIf String.Compare(NumParm, "/s", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'Servidor
                        I += 1
                        vServidor = args(I)
                    ElseIf String.Compare(NumParm, "/i", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'Idioma
                        I += 1
                        ' The string is converted implicitly to Int32. A non-numeric value such as
                        ' "/i es" throws, and the outer Catch reports the conversion error.
                        vIdioma = args(I)
                    ElseIf String.Compare(NumParm, "/b", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'basededatos cliente
                        I += 1
                        vBBDDCliente = args(I)
                    ElseIf String.Compare(NumParm, "/v", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'Basededatos vacia
                        I += 1
                        vBBDDVacia = args(I)
                    ElseIf String.Compare(NumParm, "/vv", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'version
                        I += 1
                        vNumeroVersion = args(I)
                    ElseIf String.Compare(NumParm, "/u", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'usuario
                        I += 1
                        vUsuario = args(I)
                    ElseIf String.Compare(NumParm, "/p", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'Password
                        I += 1
                        vContraseña = args(I)
                    ElseIf String.Compare(NumParm, "/o", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                        'fichero dacpac
                        I += 1
                        vFicheroDacPac = args(I)
                    ElseIf String.Compare(NumParm, "/script", True) = 0 Then
                        'Generar script
                        vAplicarScript = True
                    ElseIf String.Compare(NumParm, "/crear", True) = 0 Then
                        'Crear base de datos
                        vCrearConstraints = True
                    ElseIf String.Compare(NumParm, "/gv4", True) = 0 Then
                        'Generar hotfix para bbdd v4
                        vUtilizaTransaccionesSQLsPersonalizados = True
                    ElseIf String.Compare(NumParm, "/gv5", True) = 0 Then
                        'Generar hotfix para bbdd v5
                        vUtilizaTransaccionesSQLsHotfix = True
                    ElseIf String.Compare(NumParm, "/log", True) = 0 Then
                        'Guardar Log
                        vGuardarLog = True
                    ElseIf String.Compare(NumParm, "/d", True) = 0 Then
                        'Conexion Windows
                        vConexionWindows = True
                    ElseIf String.Compare(NumParm, "/debug", True) = 0 Then
                        'Debug
                        gDebug = True
                    Else
                        If String.Compare(NumParm, "/sd", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Store deploy para rehacer los valores
                            I += 1
                            vStoreDeploy = args(I)
                        End If

                        If String.Compare(NumParm, "/td", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Tabla donde recuperar los valores a utilizar en el deploy
                            I += 1
                            vTableDeploy = args(I)
                        End If

                        If String.Compare(NumParm, "/sdt", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Timeout para las consultas que se usan en el deploy de datos
                            I += 1
                            ' Implicit string-to-integer conversion, as with /i. A non-numeric
                            ' timeout throws before any mode runs.
                            vTiempoDeployTables = args(I)
                        End If

                        If String.Compare(NumParm, "/hct", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Timeout para las consultas que se usan en el Hotfix de datos
                            I += 1
                            vHotfixComplementaryTimeout = args(I)
                        End If

                        If String.Compare(NumParm, "/tdt", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Timeout para las consultas que se usan en el deploy de scripts
                            I += 1
                            vTiempoDeployScripts = args(I)
                        End If

                        If String.Compare(NumParm, "/dd", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Tipo de código del hotfix
                            I += 1
                            vHotfixCodeType = args(I)
                        End If

                        If String.Compare(NumParm, "/hv", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Valor del hotfix
                            I += 1
                            vHotfixValor = args(I)
                        End If

                        If String.Compare(NumParm, "/fs", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Fichero de scripts
                            I += 1
                            vPathScriptsAEjecutar = args(I)
                        End If

                        ' The value after /hf is optional in meaning but is always consumed when
                        ' present. vHotfixEntidad is True only for the exact text "1". For
                        ' example, "/hf 0" gives False, and "/hf /ed" swallows "/ed" as the value,
                        ' so vEliminarDesactivadas stays False.
                        If String.Compare(NumParm, "/hf", True) = 0 Then
                            'Hotfix de entidad
                            vHotfixEntidad = False
                            If I + 1 <= args.Length - 1 Then
                                vHotfixEntidad = (args(I + 1).Equals("1"))
                                I += 1
                            End If

                        End If

                        If String.Compare(NumParm, "/ed", True) = 0 Then
                            'Eliminar desactivadas
                            vEliminarDesactivadas = True
                        End If

                        If String.Compare(NumParm, "/scs", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Script de creación de la estructura de tablas
                            I += 1
                            vScriptCreateTableStructure = args(I)
                        End If

                        If String.Compare(NumParm, "/tcs", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Tabla de creación de la estructura de tablas
                            I += 1
                            vTableCreateTableStructure = args(I)
                        End If

                        If String.Compare(NumParm, "/sdao", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Script de modificación del estado de los scripts
                            I += 1
                            vScriptAlterScriptStatus = args(I)
                        End If

                        ' /ncs and /nr share one If/ElseIf pair. Because they are different
                        ' strings, only one of them can apply to a given argument.
                        If String.Compare(NumParm, "/ncs", True) = 0 Then
                            'No generar complementary script
                            vIncorporarScriptsComplementarios = False
                        ElseIf String.Compare(NumParm, "/nr", True) = 0 AndAlso (I + 1 <= args.Length - 1) Then
                            'Número de recopiliaciones al regenerar las vistas
                            I += 1
                            ' Overwrites the module default of 4. The value is converted
                            ' implicitly and checked just below.
                            pNumeroRecompilaciones = args(I)
                        End If
                    End If
                Next
            End If

            ' Rejects zero and negative counts, such as "/nr 0", before any mode starts. If no
            ' mode switch was given, gModo is still eModoNoEstablecido, so the outer Catch shows
            ' this message in a message box rather than writing it to stderr.
            If pNumeroRecompilaciones <= 0 Then
                Throw New Exception("Valor de parámetro Número de Recompilaciones incorrecto:  " & pNumeroRecompilaciones.ToString())
            End If

            ' Generation mode works on the client database alone. /v is not required, and
            ' BBDDVacia is filled with the client name, so the connection that Conecta builds on
            ' that setting targets the client database.
            If gModo = eModoEjecucion.eModoGeneracionVacia Then
                'Volvemos a activar la consola
                AttachConsole(-1)

                If vServidor Is Nothing Then Throw New Exception("Servidor no especificado")
                If vBBDDCliente Is Nothing Then Throw New Exception("Base de datos no especificada")
                ' With /d the credentials are blanked to empty strings. That makes Conecta take
                ' its Trusted_Connection branch and passes empty strings to the Actualizador
                ' constructor, so /u and /p are not needed.
                If vConexionWindows Then
                    vUsuario = ""
                    vContraseña = ""
                Else
                    If vUsuario Is Nothing Then Throw New Exception("Usuario no especificado")
                    If vContraseña Is Nothing Then Throw New Exception("Contraseña no especificada")
                End If
                ' Conecta takes server, databases and credentials only from My.Settings, so these
                ' must be assigned before it runs. Save also keeps them, but the password, on disk
                ' for later runs.
                My.Settings.Servidor = vServidor
                My.Settings.BBDDCliente = vBBDDCliente
                My.Settings.BBDDVacia = vBBDDCliente
                My.Settings.Usuario = vUsuario
                My.Settings.Contraseña = vContraseña
                My.Settings.ConexionWindows = vConexionWindows
                My.Settings.Save()

                ' Printed only with /debug. The text is the assembly name, the process bitness
                ' taken from Is64BitEnvironment, and the assembly version.
                If gDebug Then Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & If(Is64BitEnvironment(), " (x64) ", " (x86) ") & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

                ' Conecta opens and closes a test connection before it creates anything. A
                ' connection failure surfaces here as an exception that carries only the original
                ' message.
                Conecta()

                Dim vGenerador As New Generador()
                ' The handler is attached only in debug mode and detached after the generation
                ' steps. Generador_Estado also checks gDebug itself.
                If gDebug Then AddHandler vGenerador.Estado, AddressOf Generador_Estado
                If gDebug Then Console.WriteLine("Realizando comprobaciones...")
                ' exitCode is already 0, so setting it again below adds nothing. A False from any
                ' of these three calls comes from its own Catch, which has already written the
                ' error to stderr and set exitCode to 1.
                If vGenerador.ComprobacionesGenerar(False, Nothing) Then
                    ' The three steps run in strict order. The comparison runs only if the checks
                    ' passed, and the version is generated only if the comparison passed.
                    Dim vCompararOk As Boolean
                    If gDebug Then Console.WriteLine("Realizando comparaciones...")
                    vCompararOk = False
                    ' With /ncs, CompararScripts is never called. Both vCompararOk and the
                    ' generator's ComparacionesOk are set True directly, so the flow goes straight
                    ' on to GenerarVersion.
                    If vIncorporarScriptsComplementarios Then
                        vCompararOk = vGenerador.CompararScripts(False, Nothing)
                    Else
                        vCompararOk = True
                        vGenerador.ComparacionesOk = True
                    End If

                    If vCompararOk Then
                        If gDebug Then Console.WriteLine("Generando versión...")
                        ' vNumeroVersion is Nothing unless /vv was given, and it is passed through
                        ' unchanged.
                        If vGenerador.GenerarVersion(False, Nothing, vNumeroVersion) Then
                            If gDebug Then Console.WriteLine("Versión generada con éxito.")
                            exitCode = eExitCodes.eExito
                        End If
                    End If
                End If

                If gDebug Then RemoveHandler vGenerador.Estado, AddressOf Generador_Estado
            ElseIf gModo = eModoEjecucion.eModoActualizar Then
                'Volvemos a activar la consola
                AttachConsole(-1)
                If vServidor Is Nothing Then Throw New Exception("Servidor no especificado")
                If vBBDDCliente Is Nothing Then Throw New Exception("Base de datos no especificada")
                ' Update mode is the one database mode that requires /v. Every other database mode
                ' copies the client database name into BBDDVacia.
                If vBBDDVacia Is Nothing Then Throw New Exception("Base de datos vacia no especificada")
                If vConexionWindows Then
                    vUsuario = ""
                    vContraseña = ""
                Else
                    If vUsuario Is Nothing Then Throw New Exception("Usuario no especificado")
                    If vContraseña Is Nothing Then Throw New Exception("Contraseña no especificada")
                End If
                My.Settings.Servidor = vServidor
                My.Settings.BBDDCliente = vBBDDCliente
                My.Settings.BBDDVacia = vBBDDVacia
                My.Settings.Usuario = vUsuario
                My.Settings.Contraseña = vContraseña
                My.Settings.ConexionWindows = vConexionWindows
                My.Settings.Save()

                If gDebug Then Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

                Conecta()

                ' The progress and step handlers are attached only for /debug. They are removed in
                ' the matching block after the update, on both the success path and the failure
                ' path.
                If gDebug Then
                    AddHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                    AddHandler gActualizador.IniciaPaso, AddressOf Actualizador_IniciaPaso
                    AddHandler gActualizador.TerminaPaso, AddressOf Actualizador_TerminaPaso
                End If

                If gDebug Then Console.WriteLine("Inicio actualización...")

                ' The /log flag is applied only in update mode, and only after Conecta, because
                ' Conecta replaces gActualizador.
                gActualizador.GuardarLog = vGuardarLog
                ' Attached regardless of /debug, so errors and warnings raised during the update
                ' always reach the console.
                AddHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                Dim mMensajeError As String = ""

                Dim vNumMensajesError As Integer = 0

                Try
                    gActualizador.Actualiza()
                    ' After Actualiza returns, each collected message of error type is counted and
                    ' written to stderr with its step, object and text. For example, two such
                    ' messages print two lines and then raise "Se encontraron 2 error/es durante
                    ' la actualización". The local Catch turns that into mMensajeError.
                    For Each vMensaje In gActualizador.Mensajes
                        If vMensaje.Tipo = eTiposMensajesActualizador.eError Then
                            vNumMensajesError += 1
                            Console.Error.WriteLine($"Error en la actualización. Paso: {vMensaje.Paso}. Objeto: {vMensaje.Objeto}. Mensaje: {vMensaje.Mensaje}")
                        End If
                    Next
                    If vNumMensajesError > 0 Then
                        Throw New Exception($"Se encontraron {vNumMensajesError} error/es durante la actualización")
                    End If
                Catch ex As Exception
                    ' Only the message is kept, not the exception. This lets the Finally and the
                    ' handler removals run before the failure is raised again.
                    mMensajeError = ex.Message
                Finally
                    ' Runs after success, after an exception from Actualiza, and after the error
                    ' count above.
                    gActualizador.Termina()
                End Try

                RemoveHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje


                If gDebug Then
                    Console.WriteLine("Fin actualización...")
                    RemoveHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                    RemoveHandler gActualizador.IniciaPaso, AddressOf Actualizador_IniciaPaso
                    RemoveHandler gActualizador.TerminaPaso, AddressOf Actualizador_TerminaPaso
                End If

                ' Raises the failure again only after cleanup has run. The outer Catch then writes
                ' it to stderr and sets exitCode to 1.
                If mMensajeError IsNot Nothing AndAlso mMensajeError.Length > 0 Then
                    Throw New Exception(mMensajeError)
                End If
            ElseIf gModo = eModoEjecucion.eModoCrear Then
                'Volvemos a activar la consola
                AttachConsole(-1)
                If vServidor Is Nothing Then Throw New Exception("Servidor no especificado")
                If vBBDDCliente Is Nothing Then Throw New Exception("Base de datos no especificada")
                If vBBDDVacia Is Nothing Then Throw New Exception("Base de datos vacia no especificada")
                If vConexionWindows Then
                    vUsuario = ""
                    vContraseña = ""
                Else
                    If vUsuario Is Nothing Then Throw New Exception("Usuario no especificado")
                    If vContraseña Is Nothing Then Throw New Exception("Contraseña no especificada")
                End If
                ' Only create mode requires /i. The -1 default is the marker for a missing
                ' language.
                If vIdioma = -1 Then Throw New Exception("Idioma de base de datos a crear no especificado")

                My.Settings.Servidor = vServidor
                My.Settings.BBDDCliente = vBBDDCliente
                My.Settings.BBDDVacia = vBBDDVacia
                My.Settings.Usuario = vUsuario
                My.Settings.Contraseña = vContraseña
                My.Settings.ConexionWindows = vConexionWindows
                My.Settings.Save()

                If gDebug Then Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

                Conecta()

                ' Set after Conecta, because Conecta constructs a new Actualizador and would
                ' discard a value set earlier.
                gActualizador.IdiomaBBDD = vIdioma

                If gDebug Then
                    AddHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                    AddHandler gActualizador.IniciaPaso, AddressOf Actualizador_IniciaPaso
                    AddHandler gActualizador.TerminaPaso, AddressOf Actualizador_TerminaPaso
                End If

                If gDebug Then Console.WriteLine("Inicio actualización...")

                AddHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                Dim mMensajeError As String = ""
                Try
                    ' Unlike update mode, the collected messages are not inspected afterwards.
                    ' Here only an exception thrown by Actualiza counts as a failure.
                    gActualizador.Actualiza()
                Catch ex As Exception
                    mMensajeError = ex.Message
                Finally
                    gActualizador.Termina()
                End Try

                RemoveHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje

                If gDebug Then
                    Console.WriteLine("Fin actualización...")
                    RemoveHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                    RemoveHandler gActualizador.IniciaPaso, AddressOf Actualizador_IniciaPaso
                    RemoveHandler gActualizador.TerminaPaso, AddressOf Actualizador_TerminaPaso
                End If

                If mMensajeError IsNot Nothing AndAlso mMensajeError.Length > 0 Then
                    Throw New Exception(mMensajeError)
                End If
            ElseIf gModo = eModoEjecucion.eModoDacPac Then
                'Volvemos a activar la consola
                AttachConsole(-1)
                If vServidor Is Nothing Then Throw New Exception("Servidor no especificado")
                If vBBDDCliente Is Nothing Then Throw New Exception("Base de datos no especificada")
                If vConexionWindows Then
                    vUsuario = ""
                    vContraseña = ""
                Else
                    If vUsuario Is Nothing Then Throw New Exception("Usuario no especificado")
                    If vContraseña Is Nothing Then Throw New Exception("Contraseña no especificada")
                End If
                My.Settings.Servidor = vServidor
                My.Settings.BBDDCliente = vBBDDCliente
                My.Settings.BBDDVacia = vBBDDCliente
                My.Settings.Usuario = vUsuario
                My.Settings.Contraseña = vContraseña
                My.Settings.ConexionWindows = vConexionWindows
                My.Settings.Save()

                If gDebug Then Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & If(Is64BitEnvironment(), " (x64) ", " (x86) ") & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

                ' The /crear flag is passed as aCrearBBDD. That makes Conecta skip its test Open
                ' and forward the flag to the Actualizador constructor.
                Conecta(vCrearConstraints)
                If gDebug Then AddHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado

                If gDebug Then Console.WriteLine("Inicio aplicación DACPAC...")
                AddHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                Dim mMensajeError As String = ""
                Try
                    ' Both calls receive the /o path, which is Nothing when /o was not given.
                    ' PreparaFichero runs first on the same path.
                    gActualizador.PreparaFichero(vFicheroDacPac)
                    gActualizador.AplicarDacPac(vFicheroDacPac, vAplicarScript)
                    ' With /script, the text in DacPacScript is written to stdout after
                    ' AplicarDacPac returns.
                    If vAplicarScript Then Console.WriteLine(gActualizador.DacPacScript)
                Catch ex As Exception
                    mMensajeError = ex.Message
                Finally
                    gActualizador.Termina()
                End Try
                RemoveHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                If gDebug Then
                    Console.WriteLine("Fin aplicación DACPAC...")
                    RemoveHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                End If

                If mMensajeError IsNot Nothing AndAlso mMensajeError.Length > 0 Then
                    Throw New Exception(mMensajeError)
                End If
            ElseIf gModo = eModoEjecucion.eModoHotFix Then
                'Volvemos a activar la consola
                AttachConsole(-1)
                ' In debug mode this prints the version line and then every raw argument,
                ' including index 0, one per line.
                If gDebug Then
                    Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & If(Is64BitEnvironment(), " (x64) ", " (x86) ") & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
                    For Each iArgs In args
                        Console.WriteLine(iArgs)
                    Next
                End If
                ' This mode neither touches My.Settings nor calls Conecta. Every input comes
                ' straight from the switches and is passed by position, so the order of these 15
                ' arguments must match the constructor. vHotfixComplementaryTimeout is not part of
                ' this call.
                Dim vHotfixeador As Global.Hotfixeador.Hotfixeador = New Global.Hotfixeador.Hotfixeador(vStoreDeploy, vTableDeploy, vHotfixCodeType, vHotfixValor, vHotfixEntidad, vPathScriptsAEjecutar,
                                                                  vEliminarDesactivadas, gDebug, vScriptCreateTableStructure, vTableCreateTableStructure, vScriptAlterScriptStatus,
                                                                  vTiempoDeployTables, vTiempoDeployScripts, vUtilizaTransaccionesSQLsPersonalizados, vUtilizaTransaccionesSQLsHotfix)
                ' Exceptions from Generar are not captured locally. They go straight to the outer
                ' Catch, which reports them on stderr with exitCode 1.
                vHotfixeador.Generar()
            ElseIf gModo = eModoEjecucion.eModoProcesosPersonalizados Then
                'Volvemos a activar la consola
                AttachConsole(-1)
                If vServidor Is Nothing Then Throw New Exception("Servidor no especificado")
                If vBBDDCliente Is Nothing Then Throw New Exception("Base de datos no especificada")
                If vConexionWindows Then
                    vUsuario = ""
                    vContraseña = ""
                Else
                    If vUsuario Is Nothing Then Throw New Exception("Usuario no especificado")
                    If vContraseña Is Nothing Then Throw New Exception("Contraseña no especificada")
                End If
                My.Settings.Servidor = vServidor
                My.Settings.BBDDCliente = vBBDDCliente
                My.Settings.BBDDVacia = vBBDDCliente
                My.Settings.Usuario = vUsuario
                My.Settings.Contraseña = vContraseña
                My.Settings.ConexionWindows = vConexionWindows
                My.Settings.Save()

                If gDebug Then Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & If(Is64BitEnvironment(), " (x64) ", " (x86) ") & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

                ' Like DacPac mode, this passes the /crear flag to Conecta.
                Conecta(vCrearConstraints)
                If gDebug Then AddHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado

                If gDebug Then Console.WriteLine("Inicio aplicación DACPAC...")
                AddHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                Dim mMensajeError As String = ""
                Try
                    ' The /sd value is the only input this operation receives, and it is Nothing
                    ' when /sd was absent.
                    gActualizador.ActualizaParametrosPersonalizados(vStoreDeploy)
                Catch ex As Exception
                    mMensajeError = ex.Message
                Finally
                    gActualizador.Termina()
                End Try
                RemoveHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                If gDebug Then
                    Console.WriteLine("Fin modificación procesos personalizados...")
                    RemoveHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                End If

                If mMensajeError IsNot Nothing AndAlso mMensajeError.Length > 0 Then
                    Throw New Exception(mMensajeError)
                End If
            ElseIf gModo = eModoEjecucion.eModoAplicarHotfix Then
                'Volvemos a activar la consola
                AttachConsole(-1)
                If vServidor Is Nothing Then Throw New Exception("Servidor no especificado")
                If vBBDDCliente Is Nothing Then Throw New Exception("Base de datos no especificada")
                If vConexionWindows Then
                    vUsuario = ""
                    vContraseña = ""
                Else
                    If vUsuario Is Nothing Then Throw New Exception("Usuario no especificado")
                    If vContraseña Is Nothing Then Throw New Exception("Contraseña no especificada")
                End If
                My.Settings.Servidor = vServidor
                My.Settings.BBDDCliente = vBBDDCliente
                My.Settings.BBDDVacia = vBBDDCliente
                My.Settings.Usuario = vUsuario
                My.Settings.Contraseña = vContraseña
                My.Settings.ConexionWindows = vConexionWindows
                My.Settings.Save()

                If gDebug Then Console.WriteLine(Reflection.Assembly.GetExecutingAssembly().GetName().Name & If(Is64BitEnvironment(), " (x64) ", " (x86) ") & " - v" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

                Conecta()
                If gDebug Then AddHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado

                If gDebug Then Console.WriteLine("Inicio aplicación HOTFIX...")
                AddHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                Dim mMensajeError As String = ""
                Try
                    ' Receives the /fs path and the /hct timeout, which defaults to 600 when /hct
                    ' is not given.
                    gActualizador.AplicarHotfix(vPathScriptsAEjecutar, vHotfixComplementaryTimeout)
                Catch ex As Exception
                    mMensajeError = ex.Message
                Finally
                    gActualizador.Termina()
                End Try
                RemoveHandler gActualizador.NuevoMensaje, AddressOf Actualizador_NuevoMensaje
                If gDebug Then
                    Console.WriteLine("Fin aplicación HOTFIX...")
                    RemoveHandler gActualizador.EstadoProceso, AddressOf Actualizador_RefrescaEstado
                End If

                If mMensajeError IsNot Nothing AndAlso mMensajeError.Length > 0 Then
                    Throw New Exception(mMensajeError)
                End If

            Else
                'Mostramos formulario
                Dim vFrmLogin As New frmLogin()
                ' Any result other than OK, including closing the login window, becomes an
                ' exception. Because gModo is unset on this path, it is shown in a message box.
                If vFrmLogin.ShowDialog() <> DialogResult.OK Then Throw New Exception("Error de login")

                Dim vfrmPrincipal As New frmPrincipal()
                vfrmPrincipal.ShowDialog()
            End If

        Catch ex As Exception
            ' Console modes report on stderr and set exitCode to 1. For eModoActualizar and
            ' eModoCrear, the stderr path also needs gModoConsola, which Main sets together with
            ' those modes. Every other case, including failures before any mode was chosen, shows
            ' a message box.
            If gModo = eModoEjecucion.eModoGeneracionVacia Or
                gModo = eModoEjecucion.eModoHotFix Or
                (gModo = eModoEjecucion.eModoActualizar AndAlso gModoConsola) Or
                (gModo = eModoEjecucion.eModoCrear AndAlso gModoConsola) Or
                gModo = eModoEjecucion.eModoDacPac Or
                gModo = eModoEjecucion.eModoProcesosPersonalizados Or
                gModo = eModoEjecucion.eModoAplicarHotfix Then
                Console.Error.WriteLine(ex.Message)
                exitCode = eExitCodes.eError
                Console.Error.Close()
            Else
                MsgBox(ex.Message)
            End If

        Finally
            ' exitCode is a UInt32 and is converted to the Int32 process exit code. Its values
            ' here are 0 or 1.
            Environment.ExitCode = exitCode
            If gModo = eModoEjecucion.eModoGeneracionVacia OrElse gModo = eModoEjecucion.eModoActualizar OrElse gModo = eModoEjecucion.eModoDacPac OrElse gModo = eModoEjecucion.eModoHotFix OrElse gModo = eModoEjecucion.eModoAplicarHotfix Then
                ' Detaches from the console attached by AttachConsole(-1) in the listed modes
                ' before the process ends.
                FreeConsole()
            End If

            ' Removed so that no assembly resolution is attempted through this module once Main
            ' has finished.
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ServiceAssemblyResolver
        End Try
    End Sub

    ''' <summary>
    ''' The progress value is ignored. Each status message is printed on its own line, and only in
    ''' debug mode.
    ''' </summary>
    Private Sub Generador_Estado(ByVal aMensaje As String, ByVal aProgreso As Integer)
        If gDebug Then Console.WriteLine(aMensaje)
    End Sub

    Private Sub Actualizador_RefrescaEstado(aMensaje As String, aPorcentaje As Integer)
        ' Turns CRLF into CR, pads to 80 columns and ends with a bare CR, so the next write
        ' overwrites the same console line. The padding blanks out any longer earlier text. For
        ' example, "Paso 1" becomes 6 characters plus 74 spaces plus CR.
        If gDebug Then Console.Write(aMensaje.Replace(vbCrLf, vbCr).PadRight(80) & vbCr)
    End Sub

    Private Sub Actualizador_IniciaPaso(aPaso As ePasosActualizador)
        ' Uses the same one-line overwrite technique, with the step's enum name after "Iniciando
        ' paso ".
        If gDebug Then Console.Write(("Iniciando paso " & aPaso.ToString()).Replace(vbCrLf, vbCr).PadRight(80) & vbCr)
    End Sub

    ''' <summary>
    ''' Not gated by gDebug. Error messages go to stderr, and in update mode each is preceded by a
    ''' context line naming the client database, step and object. Warnings go to stdout. Other
    ''' message types are ignored.
    ''' </summary>
    Private Sub Actualizador_NuevoMensaje(ByVal aMensaje As Mensaje)

        If aMensaje.Tipo = eTiposMensajesActualizador.eError Then
            If gModo = eModoEjecucion.eModoActualizar Then
                Dim vMensajeProceso As String = $"ERROR Actualizando base de datos [{gActualizador.BBDDCliente}], paso {aMensaje.Paso.ToString}, objeto {aMensaje.Objeto.ToString}"

                Console.Error.Write(vMensajeProceso.Replace(vbCrLf, vbCr).PadRight(80) & vbCr)
            End If
            Console.Error.Write(aMensaje.Mensaje.Replace(vbCrLf, vbCr).PadRight(80) & vbCr)
        ElseIf aMensaje.Tipo = eTiposMensajesActualizador.eAviso Then
            Console.Write(aMensaje.Mensaje.Replace(vbCrLf, vbCr).PadRight(80) & vbCr)
        End If
    End Sub

    Private Sub Actualizador_TerminaPaso(aPaso As ePasosActualizador, aEstado As eTiposMensajesActualizador)
        ' Uses the same overwrite technique as the start-of-step message. aEstado is not used.
        If gDebug Then Console.Write(("Finalizando paso " & aPaso.ToString()).Replace(vbCrLf, vbCr).PadRight(80) & vbCr)
    End Sub

    ''' <summary>
    ''' Picks a formatter from the type name given, which is lowercased so "Int32" and "int32" both
    ''' match. Guid values are formatted as strings, and "dbnull" yields the literal NULL. For an
    ''' unknown name in console mode, the inner throw is caught and wrapped, so "Decimal" gives
    ''' "Actualizador.SQLResultado:Tipo de dato Decimal no definido". Outside console mode, a
    ''' message box is shown and an empty string is returned.
    ''' </summary>
    Public Function SQLResultado(ByVal aTipo As String, ByVal aValor As Object) As String

        Try
            Select Case aTipo.ToLower
                Case "string", "guid"
                    SQLResultado = Util.SQLString(aValor)
                Case "boolean"
                    SQLResultado = Util.SQLBoolean(aValor)
                Case "int16", "int32", "byte"
                    SQLResultado = Util.SQLInteger(aValor)
                Case "dbnull"
                    SQLResultado = "NULL"
                Case "datetime"
                    SQLResultado = Util.SqlFecha(aValor)
                Case Else
                    If gModoConsola Then
                        Throw New Exception("Tipo de dato " & aTipo & " no definido")
                    Else
                        MsgBox("sqlresultado: falta definir tipo de dato " & aTipo)
                        SQLResultado = ""
                    End If
            End Select

        Catch ex As Exception
            ' Any failure inside the Select, including a Nothing aTipo or an error from a Util
            ' formatter, ends up here. In forms mode it shows the same missing-type text whatever
            ' the real cause, and returns an empty string.
            If gModoConsola Then
                Throw New Exception("Actualizador.SQLResultado:" & ex.Message)
            Else
                MsgBox("sqlresultado: falta definir tipo de dato " & aTipo)
                SQLResultado = ""
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds connection strings from My.Settings. With ConexionWindows set, server "srv" and
    ''' catalog "X", the first is "Data Source=srv;Initial
    ''' Catalog=X;Trusted_Connection=Yes;TrustServerCertificate=True;Encrypt=False". Otherwise User
    ''' ID and Password are inserted instead of Trusted_Connection.
    ''' </summary>
    Public Sub Conecta(Optional ByVal aCrearBBDD As Boolean = False)
        Try
            Dim mStringConexion As String = Nothing

            If My.Settings.ConexionWindows Then
                mStringConexion = "Data Source=" & My.Settings.Servidor & ";Initial Catalog=" & My.Settings.BBDDVacia & ";Trusted_Connection=Yes;TrustServerCertificate=True;Encrypt=False"
            Else
                mStringConexion = "Data Source=" & My.Settings.Servidor & ";Initial Catalog=" & My.Settings.BBDDVacia & ";Persist Security Info=True;User ID=" & My.Settings.Usuario & ";Password=" & My.Settings.Contraseña & ";TrustServerCertificate=True;Encrypt=False"
            End If

            Dim cn = New SqlConnection(mStringConexion)
            ' When aCrearBBDD is False, the connection is opened only to prove the server and
            ' catalog are reachable. SqlConnection.Open throws on failure, so reaching the next
            ' line means the connection succeeded.
            If aCrearBBDD = False Then cn.Open()

            If (aCrearBBDD = False AndAlso cn.State = ConnectionState.Open) Or aCrearBBDD = True Then
                cn.Close()
                ' The probe connection is closed before the DataManager objects are created, which
                ' receive only the connection string.
                gCnVacia = New DataManager(mStringConexion, eDBType.SQL, Nothing, True, Nothing)
                ' Timeout is set to 5400. The trailing comment reads this value as ninety minutes.
                gCnVacia.Timeout = 5400    'Noventa minutos para los timeout
                ' Generation mode needs only the connection built on BBDDVacia, so no client
                ' connection is created.
                If gModo <> eModoEjecucion.eModoGeneracionVacia Then
                    If My.Settings.ConexionWindows Then
                        mStringConexion = "Data Source=" & My.Settings.Servidor & ";Initial Catalog=" & My.Settings.BBDDCliente & ";Trusted_Connection=Yes;TrustServerCertificate=True;Encrypt=False"
                    Else
                        mStringConexion = "Data Source=" & My.Settings.Servidor & ";Initial Catalog=" & My.Settings.BBDDCliente & ";Persist Security Info=True;User ID=" & My.Settings.Usuario & ";Password=" & My.Settings.Contraseña & ";TrustServerCertificate=True;Encrypt=False"
                    End If
                    gCnCliente = New DataManager(mStringConexion, eDBType.SQL, Nothing, True, Nothing)
                End If

                ' The Actualizador receives the raw settings values and the current mode flags.
                ' The recompile count from /nr is copied after construction, so it must stay after
                ' the constructor call.
                gActualizador = New Actualizador(My.Settings.Servidor, My.Settings.BBDDCliente, My.Settings.BBDDVacia, My.Settings.Usuario, My.Settings.Contraseña, gModo, My.Settings.ConexionWindows, gModoConsola, aCrearBBDD)
                gActualizador.NumeroRecompilaciones = pNumeroRecompilaciones
            End If
        Catch ex As Exception
            ' Rewraps the failure with only its message, so callers see the message text but not
            ' the original exception type or stack.
            Throw New Exception(ex.Message)
        End Try

    End Sub

    Private Function ServiceAssemblyResolver(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        Dim vAssembly As Assembly = Nothing
        Dim sDLLfullPath As String = ""

        ' Each assembly name is tried at most once. The name is recorded before loading begins, so
        ' a request for the same name that recurs while the first is still loading returns Nothing
        ' instead of looping.
        If args Is Nothing OrElse args.Name Is Nothing OrElse ResolvedAssemblies.Contains(args.Name) Then
            Return Nothing
        Else
            ResolvedAssemblies.Add(args.Name)
        End If

        Dim DllExists As Boolean = False

        Try
            Dim sAssemblyName As String = args.Name.Split(","c)(0)
            'Buscamos la DLL en la ruta base dentro de la carpeta DLL x86 o x64 en función a si el proceso es de 64-Bits o no
            sDLLfullPath = AppDomain.CurrentDomain.BaseDirectory

            ' Ensures a separator before the dll subfolder, since BaseDirectory may or may not end
            ' with a backslash.
            If (sDLLfullPath.EndsWith("\") = False) Then
                sDLLfullPath = sDLLfullPath & "\"
            End If

            sDLLfullPath = sDLLfullPath & GetDllPath() & sAssemblyName & ".dll"

            ' Errors while building the path are written to stderr only in console mode. DllExists
            ' stays False, so nothing is loaded.
            DllExists = IO.File.Exists(sDLLfullPath)
        Catch ex As Exception
            If gModoConsola Then
                Console.Error.WriteLine($"Actualizador.AssemblyResolver.Error:{ex.ToString()}")
            End If
        End Try

        If DllExists Then
            Try
                ' LoadFrom is tried first and LoadFile is the fallback. If both fail, vAssembly
                ' stays Nothing and the runtime raises its own load failure for the requesting
                ' code.
                vAssembly = Assembly.LoadFrom(sDLLfullPath)
            Catch exLoadFrom As Exception
                If gDebug Then
                    Console.WriteLine($"Actualizador.AssemblyResolver:Assembly.LoadFrom.Error:{exLoadFrom.ToString()}")
                End If
                Try
                    vAssembly = Assembly.LoadFile(sDLLfullPath)
                Catch exLoadFile As Exception
                    If gModoConsola Then
                        Console.Error.WriteLine($"Actualizador.AssemblyResolver:Assembly.LoadFile.Error:{exLoadFile.ToString()}")
                    End If

                End Try
            End Try
        Else
            If gDebug Then
                Console.WriteLine($"Actualizador.AssemblyResolver.Se buscó {sDLLfullPath} pero no existia")
            End If
        End If

        If vAssembly IsNot Nothing AndAlso gDebug Then
            Console.WriteLine($"Actualizador.AssemblyResolver.Cargado ensamblado {args.Name} desde {sDLLfullPath} ")
        End If


        ' Returns Nothing when the file was missing or could not be loaded, and the loaded
        ' assembly otherwise.
        Return vAssembly
    End Function
    Private Function GetDllPath() As String
        ' Chooses the subfolder that matches the bitness of the running process, not of the
        ' operating system.
        If Is64BitEnvironment() Then
            Return "dll\x64\"
        Else
            Return "dll\x86\"
        End If
    End Function

    Private Function Is64BitEnvironment() As Boolean
        'Comprueba si el tamaño del objeto devuelto IntPtr es de 8, que sería un proceso de 64 bits
        Return IntPtr.Size = 8
    End Function

    ''' <summary>
    ''' Grows by one entry per distinct assembly name requested through the resolver and is never
    ''' cleared.
    ''' </summary>
    Private ResolvedAssemblies As New List(Of String)

End Module
