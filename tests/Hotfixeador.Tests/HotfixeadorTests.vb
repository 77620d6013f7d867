Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Runs 004's program (Hotfixeador.dll, copied beside the tests) as the user does: dotnet, the
''' switches, the console output and the exit code.
''' </summary>
Public Module Programa

    Public Function Iniciar(ParamArray argumentos As String()) As Process
        Dim inicio As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        inicio.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "Hotfixeador.dll"))
        For Each argumento As String In argumentos
            inicio.ArgumentList.Add(argumento)
        Next
        Return Process.Start(inicio)
    End Function

    Public Function Ejecutar(ParamArray argumentos As String()) As (Salida As String, Codigo As Integer)
        Using proceso As Process = Iniciar(argumentos)
            Dim errores = proceso.StandardError.ReadToEndAsync()
            Dim salida As String = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return (salida & errores.Result, proceso.ExitCode)
        End Using
    End Function

End Module

<Collection("HotfixScriptContributor")>
Public Class HotfixeadorTests

    ''' <summary>
    ''' Source: a new table flagged RENRAVIA_DATO 'H' and a procedure. Target: a table the source
    ''' lacks (a drop, KO). Scripts folder: hotfixes/1.2.3.sql, 1.2.3.pre.sql, staticdata/Pais.sql.
    ''' </summary>
    Private Function Preparar(ByRef origen As String, ByRef destino As String) As String
        Dim carpeta As String = Dacpacs.CarpetaTemporal()
        origen = Dacpacs.Construir(Path.Combine(carpeta, "origen.dacpac"),
            "CREATE TABLE dbo.Pais (Codigo char(2) NOT NULL, Nombre nvarchar(50) NOT NULL, CONSTRAINT PK_Pais PRIMARY KEY (Codigo))",
            "EXEC sys.sp_addextendedproperty @name=N'RENRAVIA_DATO', @value=N'H', @level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'TABLE', @level1name=N'Pais'",
            "CREATE PROCEDURE dbo.Saluda AS SELECT 1")
        destino = Dacpacs.Construir(Path.Combine(carpeta, "destino.dacpac"), "CREATE TABLE dbo.Viejo (Id int NOT NULL)")
        Dim scripts As String = Path.Combine(carpeta, "scripts")
        Directory.CreateDirectory(Path.Combine(scripts, "hotfixes"))
        Directory.CreateDirectory(Path.Combine(scripts, "staticdata"))
        File.WriteAllText(Path.Combine(scripts, "hotfixes", "1.2.3.sql"), "PRINT 'post 1.2.3'")
        File.WriteAllText(Path.Combine(scripts, "hotfixes", "1.2.3.pre.sql"), "PRINT 'pre 1.2.3'")
        File.WriteAllText(Path.Combine(scripts, "staticdata", "Pais.sql"), "INSERT INTO dbo.Pais VALUES ('ES', N'España')")
        Return scripts
    End Function

    <Fact>
    Public Sub Hotfix_EscribeElScriptConSusSeccionesEnOrden()
        Dim origen As String = Nothing, destino As String = Nothing
        Dim scripts As String = Preparar(origen, destino)
        Dim fichero As String = Path.Combine(Path.GetDirectoryName(scripts), "hotfix.sql")

        Dim r = Programa.Ejecutar("/hotfix", "/sd", origen, "/td", destino, "/dd", scripts, "/hv", "1.2.3.4", "/fs", fichero, "/gv4", "/gv5")

        Assert.True(r.Codigo = 0, r.Salida)
        Assert.Contains("Hotfix generado con éxito", r.Salida)
        Dim texto As String = File.ReadAllText(fichero)
        Dim secciones As String() = {"-- Hotfix 1.2.3.4 - generado el", "PRINT 'pre 1.2.3'", "--Diferencias KO detectadas",
            "[KO]:Delete Table [dbo].[Viejo]", "IF NOT EXISTS(SELECT 1 FROM sys.objects WHERE type=N'U' AND name=N'Pais') BEGIN",
            "PRINT 'post 1.2.3'", "-- Datos estáticos", "INSERT INTO dbo.Pais VALUES ('ES', N'España')",
            "-- Fin de datos estáticos", "-- Fin del hotfix 1.2.3.4"}
        Dim anterior As Integer = -1
        For Each seccion As String In secciones
            Dim posicion As Integer = texto.IndexOf(seccion, anterior + 1, StringComparison.Ordinal)
            Assert.True(posicion > anterior, "Falta o fuera de orden: " & seccion)
            anterior = posicion
        Next
        ' The drop is KO and not forced, so it stays out of the script; SQLCMD lines are gone.
        Assert.DoesNotContain("DROP TABLE", texto)
        Assert.DoesNotContain(":setvar", texto)
        ' Version 5 goes beside it, without the differences and the structure script.
        Dim texto5 As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(fichero), "hotfix_5.sql"))
        Assert.StartsWith("-- Hotfix 1.2.3.4 (versión 5)", texto5)
        Assert.Contains("INSERT INTO dbo.Pais VALUES ('ES', N'España')", texto5)
        Assert.DoesNotContain("CREATE TABLE", texto5)

        ' Version 5 alone, with only the data file of the split pre-script pair.
        File.Delete(Path.Combine(scripts, "hotfixes", "1.2.3.pre.sql"))
        File.WriteAllText(Path.Combine(scripts, "hotfixes", "1.2.3.pre.datos.sql"), "PRINT 'pre datos 1.2.3'")
        r = Programa.Ejecutar("/hotfix", "/sd", origen, "/dd", scripts, "/hv", "1.2.3", "/fs", fichero, "/gv5")
        Assert.True(r.Codigo = 0, r.Salida)
        Assert.Contains("PRINT 'pre datos 1.2.3'", File.ReadAllText(fichero))
    End Sub

    <Fact>
    Public Sub Hotfix_ErroresDeEntradaYDeDiferencias()
        Dim origen As String = Nothing, destino As String = Nothing
        Dim scripts As String = Preparar(origen, destino)
        Dim fichero As String = Path.Combine(Path.GetDirectoryName(scripts), "hotfix.sql")
        Dim nuevo = Function(version As String, errorEnDiferencia As Boolean) New Global.Hotfixeador.Hotfixeador(origen, destino, scripts, version, False, fichero, errorEnDiferencia, False, Nothing, Nothing, Nothing, 60, 60, True, False)

        ' No hotfixes/<M.m.b>.sql for the version.
        Assert.Contains("No se encontró el archivo de scripts de hotfixes", Assert.Throws(Of InvalidOperationException)(Function() nuevo("1.2.4.1", False)).Message)
        ' Version 4 needs a revision above zero.
        Assert.Contains("Número de version incorrecto (1.2.3)", Assert.Throws(Of InvalidOperationException)(Function() nuevo("1.2.3", False)).Message)

        ' /ed: a KO difference (the drop) stops the run, listing it, and nothing is written.
        Dim conError = nuevo("1.2.3.4", True)
        Dim ex As Exception = Assert.Throws(Of InvalidOperationException)(Sub() conError.Generar())
        Assert.Contains("[KO]:Delete Table [dbo].[Viejo]", ex.Message)
        Assert.False(File.Exists(fichero))

        ' A table flagged 'H' whose staticdata file is missing.
        File.Delete(Path.Combine(scripts, "staticdata", "Pais.sql"))
        ex = Assert.Throws(Of InvalidOperationException)(Sub() nuevo("1.2.3.4", False).Generar())
        Assert.Contains("No se encontró archivo Pais.sql", ex.Message)
    End Sub

End Class
