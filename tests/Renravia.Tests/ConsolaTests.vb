Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Runs the program itself (Main reads Environment.GetCommandLineArgs) under Mono with
''' MONO_IOMAP=all. Connections go to 127.0.0.1 on a port nothing listens on and wait out the
''' connection timeout, so each switch has its own test class and the classes run in parallel.
''' </summary>
Module Programa

    Class Resultado
        Public Codigo As Integer
        Public Errores As String
        ''' <summary>The user settings the run saved.</summary>
        Public Ajustes As String
    End Class

    Function Ejecuta(ParamArray aArgumentos() As String) As Resultado
        Dim vPrograma As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Renravia.exe")
        Dim vInfo As New ProcessStartInfo("mono", """" & vPrograma & """ " & String.Join(" ", aArgumentos.Select(Function(a) """" & a & """")))
        vInfo.UseShellExecute = False
        vInfo.RedirectStandardOutput = True
        vInfo.RedirectStandardError = True
        vInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        ' My.Settings.Save writes user.config under XDG_DATA_HOME: one folder per run, so runs in
        ' parallel don't share the file and the user's own settings stay untouched.
        Dim vDatos As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        vInfo.EnvironmentVariables("XDG_DATA_HOME") = vDatos
        Try
            Using vProceso As Process = Process.Start(vInfo)
                Dim vSalida = vProceso.StandardOutput.ReadToEndAsync()
                Dim vErrores = vProceso.StandardError.ReadToEndAsync()
                If Not vProceso.WaitForExit(120000) Then
                    vProceso.Kill()
                    Throw New TimeoutException("Renravia.exe " & String.Join(" ", aArgumentos) & " no terminó")
                End If
                vProceso.WaitForExit()
                Dim vAjustes As String = String.Concat(If(Directory.Exists(vDatos), Directory.GetFiles(vDatos, "user.config", SearchOption.AllDirectories), {}).Select(AddressOf File.ReadAllText))
                Return New Resultado With {.Codigo = vProceso.ExitCode, .Errores = vErrores.Result.Trim(), .Ajustes = vAjustes}
            End Using
        Finally
            If Directory.Exists(vDatos) Then Directory.Delete(vDatos, True)
        End Try
    End Function

    ''' <summary>A server address where nothing listens.</summary>
    Function ServidorSinEscucha() As String
        Dim vEscucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        vEscucha.Start()
        Dim vPuerto As Integer = CType(vEscucha.LocalEndpoint, Net.IPEndPoint).Port
        vEscucha.Stop()
        Return "127.0.0.1," & vPuerto
    End Function

    Sub ErrorEsperado(aEsperado As String, ParamArray aArgumentos() As String)
        Dim vResultado = Ejecuta(aArgumentos)
        Assert.Equal(aEsperado, vResultado.Errores)
        Assert.Equal(1, vResultado.Codigo)
    End Sub

    ''' <summary>
    ''' Past every argument check, the program stops at the connection to the server, having saved
    ''' the connection's settings but the password.
    ''' </summary>
    Sub ErrorDeConexion(ParamArray aArgumentos() As String)
        Dim vResultado = Ejecuta(aArgumentos.Concat({"/s", ServidorSinEscucha(), "/b", "x", "/u", "Usuario.De.Prueba", "/p", "Clave.De.Prueba"}).ToArray())
        Assert.StartsWith("Snix_Connect", vResultado.Errores)
        Assert.Equal(1, vResultado.Codigo)
        Assert.Contains("Usuario.De.Prueba", vResultado.Ajustes)
        Assert.DoesNotContain("Clave.De.Prueba", vResultado.Ajustes)
    End Sub

End Module

Public Class ConsolaG
    <Fact>
    Public Sub G_GeneraVersionVacia()
        ErrorEsperado("Servidor no especificado", "/g")
        ErrorEsperado("Usuario no especificado", "/g", "/s", "srv", "/b", "x")
        ErrorDeConexion("/g")
    End Sub
End Class

Public Class ConsolaA
    <Fact>
    Public Sub A_ActualizaBaseDeDatosCliente()
        ErrorEsperado("Servidor no especificado", "/a")
        ErrorEsperado("Base de datos vacia no especificada", "/a", "/s", "srv", "/b", "x")
        ErrorEsperado("Contraseña no especificada", "/a", "/s", "srv", "/b", "x", "/v", "y", "/u", "u")
        ErrorDeConexion("/a", "/v", "y")
    End Sub
End Class

Public Class ConsolaC
    <Fact>
    Public Sub C_CreaBaseDeDatosCliente()
        ErrorEsperado("Base de datos no especificada", "/c", "/s", "srv")
        ErrorEsperado("Idioma de base de datos a crear no especificado", "/c", "/s", "srv", "/b", "x", "/v", "y", "/u", "u", "/p", "p")
        ErrorDeConexion("/c", "/v", "y", "/i", "1")
    End Sub
End Class

Public Class ConsolaDacpac
    <Fact>
    Public Sub Dacpac_AplicaDacpac()
        ErrorEsperado("Servidor no especificado", "/dacpac", "/o", "x.dacpac")
        ErrorDeConexion("/dacpac", "/o", "x.dacpac")
    End Sub
End Class

Public Class ConsolaCp
    <Fact>
    Public Sub Cp_ActualizaProcesosPersonalizados()
        ErrorEsperado("Usuario no especificado", "/cp", "/s", "srv", "/b", "x")
        ErrorDeConexion("/cp", "/sd", "x.dacpac")
    End Sub
End Class

Public Class ConsolaAh
    <Fact>
    Public Sub Ah_AplicaHotfix()
        ErrorEsperado("Servidor no especificado", "/ah", "/fs", "hotfix.sql")
        ErrorDeConexion("/ah", "/fs", "hotfix.sql")
    End Sub
End Class

''' <summary>/hotfix needs no server: its arguments reach 004's Hotfixeador, which checks them.</summary>
Public Class ConsolaHotfix
    <Fact>
    Public Sub Hotfix_GeneraScriptHotfix()
        ErrorEsperado("No se informó DACPAC o cadena de conexión origen", "/hotfix")
        Dim vDacpac As String = Path.GetTempFileName()
        Try
            ErrorEsperado("Número de version incorrecto (1.2.3)", "/hotfix", "/sd", vDacpac, "/td", vDacpac, "/hv", "1.2.3", "/gv4")
        Finally
            File.Delete(vDacpac)
        End Try
    End Sub
End Class
