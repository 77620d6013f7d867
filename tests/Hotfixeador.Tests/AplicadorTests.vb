Imports System.IO
Imports System.IO.Packaging
Imports Xunit

Public Class AplicadorTests

    ''' <summary>
    ''' Port 1 on this machine: nothing listens there. The server switch is joined into the
    ''' connection string, so it also carries a short connect timeout.
    ''' </summary>
    Private Const ServidorAusente As String = "127.0.0.1,1;Connect Timeout=2"

    <Fact>
    Public Sub Dacpac_ConDosVariablesSqlCmd_LlegaAlServidorAusente()
        ' A DACPAC with two SQLCMD variables, written as DacFx writes them: one CustomData in the
        ' model's Header holding a Metadata element per variable. Its extension is in capitals.
        Dim ruta As String = Dacpacs.Construir(Path.Combine(Dacpacs.CarpetaTemporal(), "Dos.DACPAC"), "CREATE TABLE dbo.T (Id int NOT NULL)")
        Using paquete As Package = Package.Open(ruta, FileMode.Open)
            Dim parte As PackagePart = paquete.GetPart(New Uri("/model.xml", UriKind.Relative))
            Dim modelo As String
            Using lector As New StreamReader(parte.GetStream())
                modelo = lector.ReadToEnd()
            End Using
            modelo = modelo.Replace("<Model>", "<Header><CustomData Category=""SqlCmdVariables"" Type=""SqlCmdVariable""><Metadata Name=""Var1"" Value="""" /><Metadata Name=""Var2"" Value="""" /></CustomData></Header><Model>")
            Using escritor As New StreamWriter(parte.GetStream(FileMode.Create))
                escritor.Write(modelo)
            End Using
        End Using

        ' DacFx retries a failed connection for many minutes, so the run is stopped once the
        ' first connection error shows on the console: the package and its variables are behind.
        Using proceso = Programa.Iniciar("/dacpac", "/s", ServidorAusente, "/b", "Prueba", "/u", "sa", "/p", "x", "/o", ruta)
            Dim salida As New Text.StringBuilder
            Dim linea As String = proceso.StandardOutput.ReadLine()
            While linea IsNot Nothing AndAlso Not linea.StartsWith("[Warning]:A network-related")
                salida.AppendLine(linea)
                linea = proceso.StandardOutput.ReadLine()
            End While
            If Not proceso.HasExited Then proceso.Kill(True)
            Assert.True(linea IsNot Nothing, salida.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub Cp_SinServidor_TerminaConElErrorDeConexion()
        Dim r = Programa.Ejecutar("/cp", "/s", ServidorAusente, "/b", "Prueba", "/u", "sa", "/p", "Clave.De.Prueba")

        Assert.Equal(1, r.Codigo)
        Assert.Contains("A network-related or instance-specific error occurred while establishing a connection to SQL Server", r.Salida)
        Assert.DoesNotContain("Clave.De.Prueba", r.Salida)
    End Sub

    <Fact>
    Public Sub Cp_CabeceraEstandarConCuerpoDelCliente()
        ' /cp keeps the customer's body from its AS on, under the package's header made ALTER.
        Dim errorProceso As String = Nothing
        Dim proceso As String = Global.Hotfixeador.ParseadorScriptPersonalizado.ProcesaStoredProcedure(Microsoft.SqlServer.TransactSql.ScriptDom.SqlVersion.Sql150, "P",
            "CREATE PROCEDURE dbo.P @a int, @b int AS SELECT 0", "CREATE PROCEDURE dbo.P @a int AS BEGIN SELECT @a END", errorProceso)
        Assert.Equal("ALTER PROCEDURE dbo.P @a int, @b int AS BEGIN SELECT @a END", proceso)

        Dim errorFuncion As String = Nothing
        Dim funcion As String = Global.Hotfixeador.ParseadorScriptPersonalizado.ProcesaFuncion(Microsoft.SqlServer.TransactSql.ScriptDom.SqlVersion.Sql150, "F",
            "CREATE FUNCTION dbo.F (@a int, @b int) RETURNS int AS BEGIN RETURN 0 END", "CREATE FUNCTION dbo.F (@a int) RETURNS int AS BEGIN RETURN @a END", errorFuncion)
        Assert.Equal("ALTER FUNCTION dbo.F (@a int, @b int) RETURNS int AS BEGIN RETURN @a END", funcion)

        ' An AS in the header (a parameter's, EXECUTE AS), a comment before the customer's CREATE,
        ' and standard syntax newer than SQL Server 2008 (THROW, OFFSET).
        proceso = Global.Hotfixeador.ParseadorScriptPersonalizado.ProcesaStoredProcedure(Microsoft.SqlServer.TransactSql.ScriptDom.SqlVersion.Sql150, "P",
            "CREATE PROCEDURE dbo.P @a AS int WITH EXECUTE AS OWNER AS THROW 50000, 'x', 1", "/* cliente */" & vbLf & "CREATE PROCEDURE dbo.P @a AS int AS SELECT @a", errorProceso)
        Assert.Equal("ALTER PROCEDURE dbo.P @a AS int WITH EXECUTE AS OWNER AS SELECT @a", proceso)
        funcion = Global.Hotfixeador.ParseadorScriptPersonalizado.ProcesaFuncion(Microsoft.SqlServer.TransactSql.ScriptDom.SqlVersion.Sql150, "F",
            "CREATE FUNCTION dbo.F (@a AS int) RETURNS TABLE AS RETURN (SELECT @a AS x ORDER BY 1 OFFSET 0 ROWS)", "/* cliente */" & vbLf & "CREATE FUNCTION dbo.F (@a AS int) RETURNS TABLE AS RETURN (SELECT 2 AS x)", errorFuncion)
        Assert.Equal("ALTER FUNCTION dbo.F (@a AS int) RETURNS TABLE AS RETURN (SELECT 2 AS x)", funcion)
        Assert.Null(errorProceso)
        Assert.Null(errorFuncion)
    End Sub

    <Fact>
    Public Sub SinModo_TerminaConError()
        Dim r = Programa.Ejecutar("/s", ServidorAusente)

        Assert.Equal(1, r.Codigo)
        Assert.Contains("Modo de ejecución no establecido", r.Salida)
    End Sub

End Class
