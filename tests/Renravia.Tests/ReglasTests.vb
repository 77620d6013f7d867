Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Renravia.Utilidades
Imports Xunit

''' <summary>
''' The rules the jobs rest on that run without a server.
''' </summary>
Public Class ReglasTests

    ''' <summary>
    ''' Util turns values into SQL literals: strings are quoted with inner quotes doubled, Nothing
    ''' and DBNull become Null, and a value that cannot be converted becomes an empty string.
    ''' </summary>
    <Fact>
    Public Sub Util_LiteralesSql()
        ' Here "it's" becomes 'it''s'. The single quote is doubled and the whole text is wrapped
        ' in quotes, so it stays one literal.
        Assert.Equal("'it''s'", Util.SQLString("it's"))
        Assert.Equal("''", Util.SQLString(""))
        Assert.Equal("Null", Util.SQLString(DBNull.Value))
        Assert.Equal("Null", Util.SQLString(Nothing))

        Assert.Equal("1", Util.SQLBoolean(True))
        Assert.Equal("0", Util.SQLBoolean(False))
        Assert.Equal("Null", Util.SQLBoolean(DBNull.Value))

        ' SQLInteger keeps 2.5 as written rather than rounding it. An empty string gives Null, but
        ' a non-numeric "x" gives an empty string, so callers must tell the two apart.
        Assert.Equal("2.5", Util.SQLInteger(2.5))
        Assert.Equal("Null", Util.SQLInteger(""))
        Assert.Equal("", Util.SQLInteger("x"))

        ' A date with no time part uses the ODBC { d } escape. Any time part, even whole seconds,
        ' switches to { ts } with milliseconds padded to three digits, so 9 seconds gives 09.000.
        Assert.Equal("{ d '2024-03-05' }", Util.SqlFecha(New Date(2024, 3, 5)))
        Assert.Equal("{ ts '2024-03-05 14:07:09.250' }", Util.SqlFecha(New Date(2024, 3, 5, 14, 7, 9, 250)))
        Assert.Equal("{ ts '2024-03-05 14:07:09.000' }", Util.SqlFecha(New Date(2024, 3, 5, 14, 7, 9)))
        Assert.Equal("Null", Util.SqlFecha(DBNull.Value))
        Assert.Equal("Null", Util.SqlFecha(Nothing))
        Assert.Equal("", Util.SqlFecha("no es fecha"))
    End Sub

    <Fact>
    Public Sub SQLResultado_EnConsola()
        ' The shared console flag is set before the calls, and the literals expected below are
        ' checked only with it on.
        modPrincipal.gModoConsola = True
        Assert.Equal("'a''b'", modPrincipal.SQLResultado("String", "a'b"))
        Assert.Equal("'6f9619ff-8b86-d011-b42d-00c04fc964ff'", modPrincipal.SQLResultado("Guid", New Guid("6f9619ff-8b86-d011-b42d-00c04fc964ff")))
        Assert.Equal("1", modPrincipal.SQLResultado("Boolean", True))
        Assert.Equal("7", modPrincipal.SQLResultado("Byte", CByte(7)))
        ' DBNull gives upper-case NULL here, unlike the Null from Util.
        Assert.Equal("NULL", modPrincipal.SQLResultado("DBNull", DBNull.Value))
        Assert.Equal("{ d '2024-03-05' }", modPrincipal.SQLResultado("DateTime", New Date(2024, 3, 5)))

        ' An unhandled type name such as Int64 raises a plain Exception whose message carries the
        ' method prefix and the type name. A Nothing type name fails with the same prefix.
        Dim vError = Assert.Throws(Of Exception)(Function() modPrincipal.SQLResultado("Int64", 1L))
        Assert.Equal("Actualizador.SQLResultado:Tipo de dato Int64 no definido", vError.Message)
        vError = Assert.Throws(Of Exception)(Function() modPrincipal.SQLResultado(Nothing, 1))
        Assert.StartsWith("Actualizador.SQLResultado:", vError.Message)
    End Sub

    ''' <summary>
    ''' The result keeps the standard script's header, with its name and parameters, and takes the
    ''' body from the client's script, turning CREATE into ALTER. The client's object name, p_x, is
    ''' dropped.
    ''' </summary>
    <Fact>
    Public Sub ParseadorScriptPersonalizado_CabeceraEstandarYCuerpoCliente()
        Dim vError As String = Nothing
        Assert.Equal("ALTER PROCEDURE dbo.p @a int AS SELECT 2",
                     ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql130, "dbo.p", "CREATE PROCEDURE dbo.p @a int AS SELECT 1", "CREATE PROCEDURE dbo.p_x @a int AS SELECT 2", vError))
        ' The client's comment between its parameters and AS appears in the output, so the client
        ' text after its parameter list is copied as written.
        Assert.Equal("ALTER PROCEDURE dbo.p @a int /* cliente */ AS SELECT 2",
                     ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql150, "dbo.p", "CREATE PROCEDURE dbo.p @a int AS SELECT 1", "CREATE PROCEDURE dbo.p_x @a int /* cliente */ AS SELECT 2", vError))
        ' For functions the return type also comes from the standard script: the client's bigint
        ' is replaced by the standard's int.
        Assert.Equal("ALTER FUNCTION dbo.f() RETURNS int AS BEGIN RETURN 2 END",
                     ParseadorScriptPersonalizado.ProcesaFuncion(SqlVersion.Sql130, "dbo.f", "CREATE FUNCTION dbo.f() RETURNS int AS BEGIN RETURN 1 END", "CREATE FUNCTION dbo.f_x() RETURNS bigint AS BEGIN RETURN 2 END", vError))
        ' An AS in the header (a parameter's, EXECUTE AS), a comment before the client's CREATE,
        ' and standard syntax newer than SQL Server 2008 (THROW, OFFSET).
        Assert.Equal("ALTER PROCEDURE dbo.p @a AS int WITH EXECUTE AS OWNER AS SELECT @a",
                     ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql150, "dbo.p", "CREATE PROCEDURE dbo.p @a AS int WITH EXECUTE AS OWNER AS THROW 50000, 'x', 1", "/* cliente */" & vbLf & "CREATE PROCEDURE dbo.p_x @a AS int AS SELECT @a", vError))
        ' The standard's OFFSET body only has to parse; what is output is its header followed by
        ' the client's body.
        Assert.Equal("ALTER FUNCTION dbo.f (@a AS int) RETURNS TABLE AS RETURN (SELECT 2 AS x)",
                     ParseadorScriptPersonalizado.ProcesaFuncion(SqlVersion.Sql150, "dbo.f", "CREATE FUNCTION dbo.f (@a AS int) RETURNS TABLE AS RETURN (SELECT @a AS x ORDER BY 1 OFFSET 0 ROWS)", "/* cliente */" & vbLf & "CREATE FUNCTION dbo.f_x (@a AS int) RETURNS TABLE AS RETURN (SELECT 2 AS x)", vError))
        ' One vError is passed to every call, and it stays Nothing only if none of them failed.
        Assert.Null(vError)
    End Sub

    ''' <summary>
    ''' AuditLog writes only the entry types listed in the token's pipe-separated filter.
    ''' ExecuteStoredError is not in the list, so "dos" never reaches the file.
    ''' </summary>
    <Fact>
    Public Sub AuditLog_FiltroDeTipos()
        Dim vFichero As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim vToken As New Auditoria.AuditToken(New Auditoria.AuditFileLog(True, vFichero), False, Nothing, Nothing, "u", "", True, False, False, "DataManagerReadError|DataManagerExecuteSQLError", "", False, "", False)
        Dim vLog As New Auditoria.AuditLog(vToken)
        vLog.Log(Auditoria.eAuditType.DataManagerReadError, "uno")
        vLog.Log(Auditoria.eAuditType.DataManagerExecuteStoredError, "dos")
        ' The file is read and deleted before the asserts, so a failing assert leaves no temporary
        ' file behind.
        Dim vTexto As String = IO.File.ReadAllText(vFichero)
        IO.File.Delete(vFichero)
        Assert.Contains("Error DataManager Read : uno", vTexto)
        Assert.DoesNotContain("dos", vTexto)
    End Sub

    ''' <summary>
    ''' On a failure each call returns Nothing and sets vError to a message that says which script,
    ''' client or standard, was rejected.
    ''' </summary>
    <Fact>
    Public Sub ParseadorScriptPersonalizado_ErroresEnAError()
        Dim vError As String = Nothing
        Const cEstandar As String = "CREATE PROCEDURE dbo.p AS SELECT 1"

        Assert.Null(ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql130, "dbo.p", cEstandar, "CREATE PROCEDURE dbo.p AS SELEC", vError))
        ' Parse errors report the object name and the line in the client's script.
        Assert.StartsWith("Script de cliente no válido. Objeto: dbo.p, Línea: 1", vError)

        ' A GO separator splits the client script into two batches, which is rejected.
        Assert.Null(ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql130, "dbo.p", cEstandar, "CREATE PROCEDURE dbo.p AS SELECT 1" & vbLf & "GO" & vbLf & "SELECT 2", vError))
        Assert.Equal("Script de cliente no válido. Debe contener un único batch", vError)

        ' The standard script must contain a CREATE of the expected kind; a plain SELECT does not.
        Assert.Null(ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql130, "dbo.p", "SELECT 1", "CREATE PROCEDURE dbo.p AS SELECT 2", vError))
        Assert.Equal("Script estándar no válido. No se encontró statement CREATE PROCEDURE", vError)

        Assert.Null(ParseadorScriptPersonalizado.ProcesaFuncion(SqlVersion.Sql130, "dbo.f", "CREATE FUNCTION dbo.f() RETURNS int AS BEGIN RETURN 1 END", "SELECT 2", vError))
        Assert.Equal("Script estándar no válido. No se encontró statement CREATE FUNCTION", vError)

        ' Only the 2008 to 2019 grammars are mapped.
        vError = Nothing
        ' Sql160 is not mapped, so even a valid pair fails. vError is reset first, so NotNull sees
        ' only this call's message.
        Assert.Null(ParseadorScriptPersonalizado.ProcesaStoredProcedure(SqlVersion.Sql160, "dbo.p", cEstandar, cEstandar, vError))
        Assert.NotNull(vError)
    End Sub

End Class
