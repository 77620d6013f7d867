' Creates a new SQL Server database and sets its options to match the database named in the given
' connection string. One SMO ServerConnection runs every statement in sequence: an optional drop,
' the CREATE, then ALTER statements whose values are either fixed or read from that source
' database. The name goes into each statement as text, so it is escaped once up front in two
' forms. Any failure is rethrown with the last statement attached, so success always returns True
' and failure never returns False.
Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Public Class DatabaseHelper
    Public Function CreaBaseDeDatos(aDBName As String, aConnectStringVacia As String, aDropBBDD As Boolean, Optional aEsNuevaBBDD_ERP As Boolean = False, Optional aEsIc As Boolean = False) As Boolean
        Dim executor As ServerConnection
        Dim servidor As Server
        Dim dbOrigen As Database
        Dim consulta As String
        ' Closing brackets are doubled so the name stays inside a [ ] identifier, for example a]b
        ' becomes [a]]b]. A Nothing name becomes an empty string.
        Dim nombreId As String = If(aDBName, "").Replace("]", "]]")
        ' Single quotes are doubled for use inside string literals, for example O'Hara becomes
        ' 'O''Hara'. This form is used in the sysdatabases lookup and the sp_dbcmptlevel calls.
        Dim nombreTexto As String = If(aDBName, "").Replace("'", "''")

        consulta = ""

        Try
            executor = New Microsoft.SqlServer.Management.Common.ServerConnection(New SqlConnection(aConnectStringVacia))
            servidor = New Microsoft.SqlServer.Management.Smo.Server(executor)

            With executor
                ' The source database is the one named by the connection string's database. Its
                ' properties supply the compatibility level and the ANSI, ARITHABORT, AUTO_CLOSE,
                ' AUTO_SHRINK and similar settings copied below.
                dbOrigen = servidor.Databases(.DatabaseName)
                ' The drop must come before CREATE. Otherwise CREATE fails when a database with
                ' that name already exists.
                If aDropBBDD Then
                    consulta = "IF EXISTS (SELECT Name FROM master..sysdatabases WHERE name='" & nombreTexto & "') DROP DATABASE [" & nombreId & "]"
                    .ExecuteNonQuery(consulta)
                End If

                consulta = "CREATE DATABASE [" & nombreId & "]"
                .ExecuteNonQuery(consulta)

                ''COPIADO DE OPTIONS AL SCRIPT DE COMO LO HACE EL DBCOMPARE

                consulta = "ALTER DATABASE [" & nombreId & "] SET AUTO_CREATE_STATISTICS OFF"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET AUTO_UPDATE_STATISTICS OFF"
                .ExecuteNonQuery(consulta)

                ' The level is forced to 100 when aEsIc is set or the source is at 100. In any
                ' other case the source's enum value is cast to an integer and passed as the
                ' level.
                If aEsIc Then
                    consulta = "EXEC dbo.sp_dbcmptlevel @dbname=N'" & nombreTexto & "', @new_cmptlevel=100"
                ElseIf dbOrigen.CompatibilityLevel.Equals(CompatibilityLevel.Version100) Then
                    consulta = "EXEC dbo.sp_dbcmptlevel @dbname=N'" & nombreTexto & "', @new_cmptlevel=100"
                Else
                    consulta = "EXEC dbo.sp_dbcmptlevel @dbname=N'" & nombreTexto & "', @new_cmptlevel=" & CInt(dbOrigen.CompatibilityLevel)
                End If
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET PAGE_VERIFY TORN_PAGE_DETECTION WITH NO_WAIT"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET ANSI_NULL_DEFAULT " & If(dbOrigen.AnsiNullDefault, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET ANSI_NULLS " & If(dbOrigen.AnsiNullsEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET ANSI_PADDING " & If(dbOrigen.AnsiPaddingEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET ANSI_WARNINGS " & If(dbOrigen.AnsiWarningsEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET ARITHABORT " & If(dbOrigen.ArithmeticAbortEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET AUTO_CLOSE " & If(dbOrigen.AutoClose, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET AUTO_SHRINK " & If(dbOrigen.AutoShrink, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET CURSOR_CLOSE_ON_COMMIT OFF"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET CURSOR_DEFAULT " & " GLOBAL"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET CONCAT_NULL_YIELDS_NULL " & If(dbOrigen.ConcatenateNullYieldsNull, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET NUMERIC_ROUNDABORT " & If(dbOrigen.NumericRoundAbortEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET QUOTED_IDENTIFIER " & If(dbOrigen.QuotedIdentifiersEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET RECURSIVE_TRIGGERS " & If(dbOrigen.RecursiveTriggersEnabled, "ON", "OFF")
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET DISABLE_BROKER"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET AUTO_UPDATE_STATISTICS_ASYNC OFF"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET DATE_CORRELATION_OPTIMIZATION OFF"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET TRUSTWORTHY OFF"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET ALLOW_SNAPSHOT_ISOLATION OFF"
                .ExecuteNonQuery(consulta)
                consulta = "ALTER DATABASE [" & nombreId & "] SET PARAMETERIZATION SIMPLE"
                .ExecuteNonQuery(consulta)
                ' The guard makes sure sp_fulltext_database runs only when the instance reports
                ' that full-text is installed.
                consulta = "IF (1 = FULLTEXTSERVICEPROPERTY('IsFullTextInstalled')) BEGIN EXEC [" & nombreId & "].[dbo].[sp_fulltext_database] @action = 'disable' END"
                .ExecuteNonQuery(consulta)

                ' The user is added only when the named server login exists. USE switches the
                ' batch to the new database so that sp_adduser creates the user there and not in
                ' the connection's own database.
                If aEsNuevaBBDD_ERP Then
                    consulta = "IF EXISTS(SELECT * FROM master.sys.sql_logins WHERE name = 'Renravia')" &
                               " BEGIN  " &
                               " USE [" & nombreId & "] " &
                               " EXEC sp_adduser 'renravia','renravia'" &
                               "END"
                    .ExecuteNonQuery(consulta)
                End If

                ' Disconnect runs only after every statement has succeeded.
                .Disconnect()
                executor = Nothing
            End With

            Return True

        Catch ex As Exception
            ' No rollback happens here. A failure part way leaves the new database in place with
            ' only the earlier options applied. The message gets the failing statement (consulta)
            ' appended, and the original exception is kept as the inner exception.
            Throw New Exception(ex.Message & vbCrLf & consulta, ex)
        End Try
    End Function

End Class
