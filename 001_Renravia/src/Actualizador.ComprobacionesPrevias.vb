' Prepares and checks a SQL Server update of a client database against a reference database
' (pBBDDVacia). It creates a temporary work database and its connection, snapshots which stored
' procedures call which, with their parameter counts and types, before and after the update so
' changed signatures can be listed, runs preliminary checks, and copies the reference tables into
' the client database. CreaBaseDeDatos must run first, because the snapshot and comparison methods
' use pCnTmp and do nothing, or return Nothing, while it is unset. Every method reports errors the
' same way: in console mode it rethrows with the method name as a prefix, and otherwise it shows a
' message box and returns False or Nothing.
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Imports Renravia.Datos
Imports Renravia.Auditoria

Partial Public Class Actualizador

    ''' <summary>
    ''' Creates the temporary database pBBDDTmp and opens pCnTmp on it. Returns False if the user
    ''' stops at the collation prompt or if any step throws in interactive mode.
    ''' </summary>
    Private Function CreaBaseDeDatos() As Boolean
        Dim intercalacion As String = ""
        ' Names the step in progress for the interactive error message. It is only set just before
        ' the connection is built, so errors raised earlier show empty parentheses.
        Dim Operacion As String = ""
        Try

            Try
                ' Reads the collation of master through SMO. If that lookup throws, the same value
                ' is read with plain T-SQL over the same connection context.
                intercalacion = pSMO.Databases("master").Collation
            Catch ex As Exception
                intercalacion = pSMO.ConnectionContext.ExecuteScalar("SELECT collation_name FROM sys.databases WHERE name='master'")
            End Try

            ' The comparison ignores case because both sides go through UCase, and it is skipped
            ' entirely when EsIC() is true. Console mode only raises a warning event and carries
            ' on. Interactive mode asks, and answering No returns False before anything is
            ' created.
            If Not EsIC() AndAlso Not UCase(intercalacion) = UCase("SQL_Latin1_General_CP1_CI_AS") Then
                If pModoConsola Then
                    RaiseEvent EstadoProceso("ATENCION!!!! La intercalación de la base de datos 'master' es " & intercalacion & ".", 0)
                Else
                    If MsgBox("La intercalación de la base de datos 'master' es " & intercalacion & "." & vbNewLine & "¿Desea continuar ?", vbYesNo + vbQuestion, "CreaBaseDeDatos") = vbNo Then
                        Return False
                    End If
                End If
            End If

            'creamos la bbdd tmp
            Dim dbHelper As New DatabaseHelper()
            ' The temporary database is created on the server reached by pCnVacia's connection
            ' string.
            dbHelper.CreaBaseDeDatos(pBBDDTmp, pCnVacia.ConnectString, True, False, EsIC())


            Operacion = "New DataManager"
            ' The connection string is built by concatenation, so the server, database, user and
            ' password values go in exactly as stored. The choice between Windows and SQL
            ' authentication comes from the application setting.
            If My.Settings.ConexionWindows Then
                pCnTmp = New DataManager("Data Source=" & pServidor & ";Initial Catalog=" & pBBDDTmp & ";Trusted_Connection=Yes;", eDBType.SQL, Nothing, True, Nothing)
            Else
                pCnTmp = New DataManager("Data Source=" & pServidor & ";Initial Catalog=" & pBBDDTmp & ";Persist Security Info=True;User ID=" & pUsuario & ";Password=" & pContraseña, eDBType.SQL, Nothing, True, Nothing)
            End If
            pCnTmp.Timeout = 5400
            Return True


        Catch ex As Exception
            If pModoConsola Then
                ' In console mode the caller receives the error and no False return happens.
                Throw New Exception("Actualizador.CreaBaseDeDatos:" & ex.Message)
            Else
                MsgBox("CreaBaseDeDatos:" & ex.Message & " (" & Operacion & ")")
            End If
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Stores the before-update snapshots as tables in pCnTmp's database. {0} is the client
    ''' database and {1} the reference database. Because of IF NOT EXISTS each snapshot is taken
    ''' once, and a second call keeps the earlier table unchanged.
    ''' </summary>
    Private Sub GuardaLlamadasParametrosAntes()
        Try
            Dim strSQL As String

            ' The first branch lists procedures in the client database that are referenced by
            ' client objects with no same-named object in the reference database. The second
            ' branch lists procedure-to-procedure references whose target is flagged
            ' NoActualizar=1 in Actualizador_Objetos, and it puts the referenced name in hijo and
            ' the caller in padre. numparam comes from a LEFT JOIN, so it is NULL for procedures
            ' without parameters.
            strSQL = "IF NOT EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Antes')" _
                & "SELECT    object_name(sd.object_id,db_id('{0}')) hijo,  " _
                & " object_name(sd.referenced_major_id,db_id('{0}')) padre,  " _
                & " sp.numparam INTO    Tmp_Actualizador_Llamadas_Parametros_Antes FROM    [{0}].[sys].[sql_dependencies] sd   " _
                & " INNER JOIN [{0}].[sys].[objects] so on sd.object_id = so.object_id   " _
                & " INNER JOIN [{0}].[sys].[objects] so2 on sd.referenced_major_id = so2.object_id   " _
                & " LEFT JOIN  [{1}].[sys].[objects] sov on so.name collate SQL_Latin1_General_CP1_CI_AS = sov.name collate SQL_Latin1_General_CP1_CI_AS   " _
                & " LEFT JOIN (      " _
                & " SELECT object_id,count(parameter_id) numparam       " _
                & " FROM [{0}].[sys].[parameters]       " _
                & " GROUP BY object_id   " _
                & ") sp on so2.object_id = sp.object_id WHERE   " _
                & " so2.type ='p' and sov.name is null UNION SELECT   " & vbTab _
                & "object_name(sd.referenced_major_id,db_id('{0}')), " & vbTab _
                & "object_name(sd.object_id,db_id('{0}')), " & vbTab _
                & "sp.numparam FROM " & vbTab & "[{0}].[sys].[sql_dependencies] sd   " & vbTab _
                & "INNER JOIN [{0}].[sys].[objects] so on sd.object_id = so.object_id " & vbTab _
                & "INNER JOIN [{0}].[sys].[objects] so2 on sd.referenced_major_id = so2.object_id " & vbTab _
                & "INNER JOIN [{1}].[sys].[objects] sov on so.name collate SQL_Latin1_General_CP1_CI_AS = sov.name collate SQL_Latin1_General_CP1_CI_AS    " & vbTab _
                & "INNER JOIN [{1}].[sys].[objects] sov2 on so2.name collate SQL_Latin1_General_CP1_CI_AS = sov2.name collate SQL_Latin1_General_CP1_CI_AS    " & vbTab _
                & "INNER JOIN [{1}].[dbo].[Actualizador_Objetos] aov2 on so2.name collate SQL_Latin1_General_CP1_CI_AS = aov2.name collate SQL_Latin1_General_CP1_CI_AS " & vbTab _
                & "LEFT JOIN ( " & vbTab & vbTab _
                & "SELECT object_id,count(parameter_id) numparam " & vbTab & vbTab & "FROM [{0}].[sys].[parameters] " & vbTab & vbTab _
                & "GROUP BY object_id " & vbTab & ") sp on so2.object_id = sp.object_id WHERE " & vbTab _
                & "so.type='p' and so2.type ='p' and aov2.NoActualizar=1 "
            strSQL = String.Format(strSQL, pBBDDCliente, pBBDDVacia)
            ' When CreaBaseDeDatos has not set pCnTmp, the snapshot is silently skipped.
            If Not pCnTmp Is Nothing Then pCnTmp.ExecuteSql(strSQL)

            ' Records every parameter (name, position, type and output flag) of client-database
            ' objects whose name and type match a reference-database entry in actualizador_objetos
            ' with noactualizar = 1.
            strSQL = "IF NOT EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Tipos_Antes')" _
                & "SELECT " & vbTab _
                & "object_name(sp.object_id,db_id('{0}')) stored, " & vbTab _
                & "sp.name,sp.parameter_id,sp.system_type_id,sp.is_output" _
                & " INTO    Tmp_Actualizador_Llamadas_Parametros_Tipos_Antes" _
                & " FROM " & vbTab _
                & "[{0}].[sys].[parameters] sp " & vbTab _
                & "INNER JOIN [{1}].[sys].[objects] sov on object_name(sp.object_id,db_id('{0}')) collate SQL_Latin1_General_CP1_CI_AS = sov.name collate SQL_Latin1_General_CP1_CI_AS  " & vbTab _
                & "INNER JOIN [{1}].[dbo].[actualizador_objetos] sov2 on sov.type collate SQL_Latin1_General_CP1_CI_AS  = sov2.xtype collate SQL_Latin1_General_CP1_CI_AS   and sov.name collate SQL_Latin1_General_CP1_CI_AS  = sov2.name collate SQL_Latin1_General_CP1_CI_AS " _
                & " " & vbTab & "WHERE sov2.noactualizar = 1"
            strSQL = String.Format(strSQL, pBBDDCliente, pBBDDVacia)
            If Not pCnTmp Is Nothing Then pCnTmp.ExecuteSql(strSQL)
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.GuardaLlamadasParametrosAntes:" & ex.Message)
            Else
                MsgBox("GuardaLlamadasParametrosAntes:" & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Takes the after-update snapshots into pCnTmp's database. These mirror the before tables so
    ''' the Dame methods can join them row by row.
    ''' </summary>
    Private Sub GuardaLlamadasParametrosDespues()
        Try
            Dim strSQL As String

            strSQL = "IF NOT EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Despues')" _
                & "SELECT    object_name(sd.object_id,db_id('{0}')) hijo,  " _
                & " object_name(sd.referenced_major_id,db_id('{0}')) padre,  " _
                & " sp.numparam INTO    Tmp_Actualizador_Llamadas_Parametros_Despues FROM    [{0}].[sys].[sql_dependencies] sd   " _
                & " INNER JOIN [{0}].[sys].[objects] so on sd.object_id = so.object_id   " _
                & " INNER JOIN [{0}].[sys].[objects] so2 on sd.referenced_major_id = so2.object_id   " _
                & " LEFT JOIN  [{1}].[sys].[objects] sov on so.name collate SQL_Latin1_General_CP1_CI_AS = sov.name collate SQL_Latin1_General_CP1_CI_AS   " _
                & " LEFT JOIN (      " _
                & " SELECT object_id,count(parameter_id) numparam       " _
                & " FROM [{0}].[sys].[parameters]       " _
                & " GROUP BY object_id   " _
                & ") sp on so2.object_id = sp.object_id WHERE   " _
                & " so2.type ='p' and sov.name is null UNION SELECT   " & vbTab _
                & "object_name(sd.referenced_major_id,db_id('{0}')), " & vbTab _
                & "object_name(sd.object_id,db_id('{0}')), " & vbTab _
                & "sp.numparam FROM " & vbTab & "[{0}].[sys].[sql_dependencies] sd   " & vbTab _
                & "INNER JOIN [{0}].[sys].[objects] so on sd.object_id = so.object_id " & vbTab _
                & "INNER JOIN [{0}].[sys].[objects] so2 on sd.referenced_major_id = so2.object_id " & vbTab _
                & "INNER JOIN [{1}].[sys].[objects] sov on so.name collate SQL_Latin1_General_CP1_CI_AS = sov.name collate SQL_Latin1_General_CP1_CI_AS    " & vbTab _
                & "INNER JOIN [{1}].[sys].[objects] sov2 on so2.name collate SQL_Latin1_General_CP1_CI_AS = sov2.name collate SQL_Latin1_General_CP1_CI_AS    " & vbTab _
                & "INNER JOIN [{1}].[dbo].[Actualizador_Objetos] aov2 on so2.name collate SQL_Latin1_General_CP1_CI_AS = aov2.name collate SQL_Latin1_General_CP1_CI_AS " & vbTab _
                & "LEFT JOIN ( " & vbTab & vbTab _
                & "SELECT object_name(object_id,db_id('{1}')) name,count(parameter_id) numparam " & vbTab & vbTab & "FROM [{1}].[sys].[parameters] " & vbTab & vbTab _
                & "GROUP BY object_id " & vbTab & ") sp on so2.name collate SQL_Latin1_General_CP1_CI_AS = sp.name collate SQL_Latin1_General_CP1_CI_AS " _
                & "WHERE " & vbTab _
                & "so.type='p' and so2.type ='p' and aov2.NoActualizar=1 "
            strSQL = String.Format(strSQL, pBBDDCliente, pBBDDVacia)
            If Not pCnTmp Is Nothing Then pCnTmp.ExecuteSql(strSQL)

            ' This parameter list is read from the reference database ({1}), not from the client
            ' database.
            strSQL = "IF NOT EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Tipos_Despues')" _
                & "SELECT " & vbTab _
                & "object_name(sp.object_id,db_id('{1}')) stored, " & vbTab _
                & "sp.name,sp.parameter_id,sp.system_type_id,sp.is_output" _
                & " INTO    Tmp_Actualizador_Llamadas_Parametros_Tipos_Despues" _
                & " FROM " & vbTab _
                & "[{1}].[sys].[parameters] sp " & vbTab _
                & "INNER JOIN [{1}].[sys].[objects] sov on object_name(sp.object_id,db_id('{1}')) collate SQL_Latin1_General_CP1_CI_AS = sov.name collate SQL_Latin1_General_CP1_CI_AS  " & vbTab _
                & "INNER JOIN [{1}].[dbo].[actualizador_objetos] sov2 on sov.type collate SQL_Latin1_General_CP1_CI_AS  = sov2.xtype collate SQL_Latin1_General_CP1_CI_AS   and sov.name collate SQL_Latin1_General_CP1_CI_AS  = sov2.name collate SQL_Latin1_General_CP1_CI_AS " _
                & " " & vbTab & "WHERE sov2.noactualizar = 1"
            strSQL = String.Format(strSQL, pBBDDCliente, pBBDDVacia)
            If Not pCnTmp Is Nothing Then pCnTmp.ExecuteSql(strSQL)
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.GuardaLlamadasParametrosDespues:" & ex.Message)
            Else
                MsgBox("GuardaLlamadasParametrosDespues:" & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns rows from the before snapshot whose hijo/padre pair also appears after the update
    ''' with a different parameter count. For example, before (X, P, 2) and after (X, P, 3) yields
    ''' the before row with 2. Pairs whose count is NULL on either side compare as unknown and are
    ''' never returned.
    ''' </summary>
    Private Function DameLlamadasParametrosDespues() As DataTable
        Dim strSQL As String
        Try
            If Not pCnTmp Is Nothing Then

                ' Both snapshot tables must exist. Otherwise the IF produces no result set, and
                ' the outcome depends on how DataManager.DataTable treats that case.
                strSQL = "IF EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Antes')" _
                    & " AND EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Despues')" _
                    & " SELECT A.* FROM Tmp_Actualizador_Llamadas_Parametros_Antes A" _
                    & " INNER JOIN Tmp_Actualizador_Llamadas_Parametros_Despues D ON A.Hijo = D.Hijo AND A.Padre = D.Padre" _
                    & " WHERE A.NumParam <> D.NumParam" _
                    & ""
                Return pCnTmp.DataTable(strSQL)

            Else
                Return Nothing
            End If

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DameLlamadasParametrosDespues:" & ex.Message)
            Else
                MsgBox("DameLlamadasParametrosDespues:" & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the before-snapshot parameters whose type or output flag differs from the parameter
    ''' at the same position of the same procedure after the update. Parameters present on only one
    ''' side drop out of the inner join, so added or removed parameters are not listed here.
    ''' </summary>
    Private Function DameLlamadasParametrosTiposDespues() As DataTable
        Dim strSQL As String
        Try
            If Not pCnTmp Is Nothing Then

                strSQL = "IF EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Tipos_Antes')" _
                    & " AND EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Tipos_Despues')" _
                    & " SELECT A.* FROM Tmp_Actualizador_Llamadas_Parametros_Tipos_Antes A" _
                    & " INNER JOIN Tmp_Actualizador_Llamadas_Parametros_Tipos_Despues D ON A.Stored = D.Stored AND A.Parameter_Id = D.Parameter_Id" _
                    & " WHERE NOT (A.system_type_id = D.system_type_id AND A.is_output = D.is_output)" _
                    & ""
                Return pCnTmp.DataTable(strSQL)

            Else
                Return Nothing
            End If

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DameLlamadasParametrosTiposDespues:" & ex.Message)
            Else
                MsgBox("DameLlamadasParametrosTiposDespues:" & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the names of procedures whose number of parameter rows differs between the two type
    ''' snapshots. For example, P with 3 rows before and 4 after is returned. This covers the added
    ''' or removed parameters that the position-by-position comparison misses.
    ''' </summary>
    Private Function DameLlamadasParametrosPersonalizadosDespues() As DataTable
        Dim strSQL As String
        Try
            If Not pCnTmp Is Nothing Then

                strSQL = "IF EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Tipos_Antes')" _
                    & " AND EXISTS(select * from sys.objects WHERE name ='Tmp_Actualizador_Llamadas_Parametros_Tipos_despues')" _
                    & " SELECT A.stored FROM ( select stored, count(stored) numparam from Tmp_Actualizador_Llamadas_Parametros_Tipos_Antes group by stored ) A" _
                    & " INNER JOIN ( select stored, count(stored) numparam from Tmp_Actualizador_Llamadas_Parametros_Tipos_despues group by stored) B ON A.stored=B.stored" _
                    & " And A.numparam <> B.numparam " _
                    & ""
                Return pCnTmp.DataTable(strSQL)

            Else
                Return Nothing
            End If

        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.DameLlamadasParametrosDespues:" & ex.Message)
            Else
                MsgBox("DameLlamadasParametrosDespues:" & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the checks that come before an update. Bookkeeping-table failures and disk-space
    ''' shortages are recorded as messages but do not make the result False. Only error rows
    ''' returned by zActualizador_ComprobacionesPrevias, or an exception, do that.
    ''' </summary>
    Private Function EjecutarComprobacionesPrevias() As Boolean
        ' Set only by rows from the check procedure, so the space check cannot flip the return
        ' value.
        Dim HayError As Boolean
        ' Declared outside the row loop, so a Tipo value other than -1, 0 or 1 keeps the type of
        ' the previous row. On the first row such a value leaves the enum's default value.
        Dim TipoMensaje As eTiposMensajesActualizador
        Try
            Dim script As String
            Dim strSQL As String
            Dim dt As DataTable

            'Tratamiento de actualizaciones a medio realizar
            'I
            'controlar si las tablas actualizador_actualizaciones y actualizador_actualizaciones scripts existen en la bbdd
            script = "IF EXISTS(SELECT * FROM [" & pBBDDVacia & "].sys.objects WHERE name='Actualizador_Actualizaciones') BEGIN " & _
                "   IF Not EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[dbo].[Actualizador_Versiones]')) " & _
                "SELECT * INTO Actualizador_Versiones FROM [" & pBBDDVacia & "]..Actualizador_Versiones  where 1=0 " & vbNewLine & _
                "   If Not EXISTS (Select * FROM sys.columns WHERE object_id = OBJECT_ID(N'[dbo].[Actualizador_Actualizaciones]')) " & _
                "BEGIN SELECT * INTO Actualizador_Actualizaciones FROM [" & pBBDDVacia & "]..Actualizador_Actualizaciones  where 1=0 " & vbNewLine & _
                "   ALTER TABLE [dbo].[Actualizador_Actualizaciones] ADD  CONSTRAINT [DFActualizador_Actualizaciones_InsertUpdate]  DEFAULT ((0)) FOR [InsertUpdate] " & vbNewLine & _
                "   ALTER TABLE [dbo].[Actualizador_Actualizaciones] ADD  CONSTRAINT [DFActualizador_Actualizaciones_Usuario]  DEFAULT (user_name()) FOR [Usuario] " & vbNewLine & _
                "   ALTER TABLE [dbo].[Actualizador_Actualizaciones] ADD  CONSTRAINT [DFActualizador_Actualizaciones_FechaInsertUpdate]  DEFAULT (getdate()) FOR [FechaInsertUpdate] END " & vbNewLine & _
                "END " & _
                "IF EXISTS(SELECT * FROM [" & pBBDDVacia & "].sys.objects WHERE name='Actualizador_Actualizaciones_Scripts') " & _
                "BEGIN    IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[dbo].[Actualizador_Actualizaciones_Scripts]')) " & _
                "BEGIN SELECT * INTO Actualizador_Actualizaciones_Scripts FROM [" & pBBDDVacia & "]..Actualizador_Actualizaciones_Scripts  where 1=0 " & vbNewLine & _
                "   ALTER TABLE [dbo].[Actualizador_Actualizaciones_Scripts] ADD  CONSTRAINT [DFActualizador_Actualizaciones_Scripts_InsertUpdate]  DEFAULT ((0)) FOR [InsertUpdate] " & vbNewLine & _
                "   ALTER TABLE [dbo].[Actualizador_Actualizaciones_Scripts] ADD  CONSTRAINT [DFActualizador_Actualizaciones_Scripts_Usuario]  DEFAULT (user_name()) FOR [Usuario] " & vbNewLine & _
                "   ALTER TABLE [dbo].[Actualizador_Actualizaciones_Scripts] ADD  CONSTRAINT [DFActualizador_Actualizaciones_Scripts_FechaInsertUpdate]  DEFAULT (getdate()) FOR [FechaInsertUpdate] END " & vbNewLine & _
                "END " & _
                "IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[dbo].[Actualizador_EjecutarAntes]')) " & _
                "SELECT * INTO Actualizador_EjecutarAntes FROM [" & pBBDDVacia & "]..Actualizador_EjecutarAntes  where 1=0 " & vbNewLine & _
                "IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'[dbo].[Actualizador_EjecutarDespues]')) " & _
                "SELECT * INTO Actualizador_EjecutarDespues FROM [" & pBBDDVacia & "]..Actualizador_EjecutarDespues  where 1=0 "
            Try
                pCnCliente.ExecuteSqlWithError(script)
            Catch ex As Exception
                ' A failure here is logged as an error message, and the method goes on to the next
                ' check.
                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ComprobacionesPrevias, "ComprobacionesPrevias", ex.ToString, script))
            End Try
            'F

            If gModo <> eModoEjecucion.eModoCliente Then
                Dim tmp As String
                Dim cnSize As DataManager
                Dim dbHelper As New DatabaseHelper
                ' The throwaway database exists only to find out which drives the server places
                ' new data and log files on. Its name is derived from the client database's name.
                tmp = "tmp_" & pBBDDCliente & "_Act_Size"
                dbHelper.CreaBaseDeDatos(tmp, pCnVacia.ConnectString, True, False, EsIC())
                ' Uses the reference connection's string, and the statement switches to master
                ' itself.
                cnSize = New DataManager(pCnVacia.ConnectString, eDBType.SQL, Nothing)
                ' Client file sizes in sys.master_files are 8 KB pages, so SUM(size)*8/1024 gives
                ' MB. Files are grouped by type (data or log) and matched to the drive of the
                ' throwaway database's file of the same type. xp_fixeddrives supplies each drive's
                ' free MB.
                strSQL = " USE MASTER;   " & _
                    " SET NOCOUNT ON;    " & _
                    " DECLARE @TabDrives TABLE (Drive varchar(1), SizeMB int) " & _
                    " INSERT INTO @TabDrives " & _
                    " EXEC xp_fixeddrives   " & _
                    " ;WITH bbddCli AS (    SELECT type, (SUM(size)*8)/1024 SizeMB    FROM sys.master_files     WHERE DB_NAME(database_id) = '" & pBBDDCliente & "'    GROUP BY type  )," & _
                    " bbddTmp AS (    SELECT SUBSTRING(physical_name,1,1) Drive, type    FROM sys.master_files     WHERE DB_NAME(database_id) = '" & tmp & "'    GROUP BY SUBSTRING(physical_name,1,1),type  )  " & _
                    "  SELECT tmp.Drive, SUM(cli.SizeMB) SizeMB_BBDDCli, MAX(T.SizeMB) SizeMB_FreeSpace   " & _
                    "FROM bbddTmp tmp   INNER JOIN bbddCli  cli ON tmp.type=cli.type  INNER JOIN @TabDrives T ON T.Drive =tmp.Drive GROUP BY tmp.Drive   "
                ' The temporary database is dropped in the Finally, even when the query or the
                ' loop fails.
                Try
                    dt = cnSize.DataTable(strSQL)
                    For Each r As DataRow In dt.Rows
                        ' At least twice the client size must be free on each drive. For example,
                        ' 10,000 MB of client data on drive D with 15,000 MB free fails, because
                        ' 20,000 > 15,000, and the message recommends 20,000 MB.
                        If (r("SizeMB_BBDDCli") * 2) > r("SizeMB_FreeSpace") Then
                            Dim mens As String
                            mens = String.Format("Espacio insuficiente en la unidad {0}:. Espacio libre: {1} MB." & vbNewLine & _
                                                 "Se aconseja disponer de {2} MB para una correcta actualización.", r("Drive"), CType(r("SizeMB_FreeSpace"), Long).ToString("#,##0"), (2 * CType(r("SizeMB_BBDDCli"), Long)).ToString("#,##0"))

                            AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ComprobacionesPrevias, "ComprobacionesPrevias", mens, ""))
                        End If
                    Next

                Finally
                    strSQL = "USE MASTER; drop database [" & tmp & "]"
                    cnSize.ExecuteSql(strSQL)
                End Try
            End If

            ' The optional check procedure is looked up through pCnVacia. It runs only when that
            ' lookup returns 1.
            If CType(pCnVacia.Valor("SELECT 1 FROM sys.objects WHERE name='zActualizador_ComprobacionesPrevias'"), Long) = 1 Then
                Dim script1 As String
                script1 = "EXEC [" & pBBDDVacia & "]..zActualizador_ComprobacionesPrevias " & _
                    "'" & pBBDDCliente & "','" & pBBDDVacia & "',0,'',1"
                dt = pCnVacia.DataTable(script1)
                ' A reported error is logged, but any rows that came back are still processed.
                If Not pCnVacia.LastError Is Nothing AndAlso (pCnVacia.LastError.Length > 0) Then
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ComprobacionesPrevias, "zActualizador_ComprobacionesPrevias", pCnVacia.LastError, script1))
                End If
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows()
                        ' Tipo -1, 0 and 1 map to information, warning and error. Only errors make
                        ' the method return False.
                        Select Case CType(row("Tipo"), Integer)
                            Case -1
                                TipoMensaje = eTiposMensajesActualizador.eInformacion
                            Case 0
                                TipoMensaje = eTiposMensajesActualizador.eAviso
                            Case 1
                                TipoMensaje = eTiposMensajesActualizador.eError
                        End Select
                        AñadeMensaje(New Mensaje(TipoMensaje, ePasosActualizador.ComprobacionesPrevias, "ComprobacionesPrevias", row("Descrip").ToString, row("CodigoScript").ToString))
                        If Not HayError AndAlso (TipoMensaje = eTiposMensajesActualizador.eError) Then
                            HayError = True
                        End If
                    Next
                    ' Reached only when the procedure returned rows. With no rows, or with no
                    ' procedure at all, the method returns True.
                    Return Not HayError
                End If
            End If
            Return True
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.EjecutarComprobacionesPrevias:" & ex.Message)
            Else
                MsgBox("EjecutarComprobacionesPrevias:" & ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies every user table of the reference database, with its data, into the client database,
    ''' then writes the configured language into two client tables. SELECT INTO creates each target
    ''' table, so a table that already exists in the client database makes the batch fail and the
    ''' method report an error.
    ''' </summary>
    Private Function CreaTablas() As Boolean
        Try
            ' The collation of master becomes the collation of every character column created in
            ' the client database.
            Dim bbddColl As String = pCnServer.ExecuteScalar("SELECT collation_name FROM sys.databases WHERE name='master'")
            Dim strTabla As String
            ' A cursor walks the reference tables by name. For each one, the column list wraps
            ' every column whose type has a collation in COLLATE {2} AS [name]. For example, Id
            ' int and Nombre varchar give "[Id],[Nombre] COLLATE x AS [Nombre]," and LEFT trims
            ' the trailing comma. The statement is then run through sp_executesql.
            strTabla = "" & vbNewLine & _
                "                        SET NOCOUNT ON" & vbNewLine & _
                "                        DECLARE @Tabla nvarchar(255) " & vbNewLine & _
                "                        DECLARE @Sql nvarchar(MAX) " & vbNewLine & _
                "                        DECLARE @Fields NVARCHAR(MAX)" & vbNewLine & _
                "                        DECLARE LasTablas CURSOR LOCAL FOR  " & vbNewLine & _
                "                            SELECT Name FROM [{0}].sys.objects WHERE type ='u' ORDER BY 1 " & vbNewLine & _
                "                         " & vbNewLine & _
                "                        OPEN LasTablas " & vbNewLine & _
                "                        FETCH NEXT FROM LasTablas INTO @Tabla " & vbNewLine & _
                "                        WHILE @@FETCH_STATUS = 0 BEGIN" & vbNewLine & vbNewLine & _
                "                            SELECT @Fields  = ''" & vbNewLine & _
                "                            SELECT @Fields = @Fields + QUOTENAME(sc.name) + CASE WHEN ST.COLLATION_NAME IS NOT NULL THEN ' COLLATE {2} AS '+QUOTENAME(SC.NAME) ELSE '' END + ','" & vbNewLine & _
                "                            FROM" & vbNewLine & _
                "                                [{0}].sys.columns SC" & vbNewLine & _
                "                                INNER JOIN [{0}].sys.objects SO on SC.object_id = SO.object_id" & vbNewLine & _
                "                                INNER JOIN [{0}].sys.types ST on SC.user_type_id = ST.user_type_id" & vbNewLine & _
                "                            WHERE" & vbNewLine & _
                "                                SO.type='U' and SO.name = @Tabla" & vbNewLine & _
                "                            " & vbNewLine & _
                "                            SELECT @Fields = LEFT(@Fields,LEN(@Fields)-1)" & vbNewLine & _
                "                            SET @sql= 'SELECT '  + @Fields + ' INTO [{1}]..' + @Tabla + ' FROM [{0}]..'+ @Tabla  " & vbNewLine & _
                "                        " & vbTab & "EXEC sp_executesql @sql" & vbNewLine & _
                "                            FETCH NEXT FROM LasTablas INTO @Tabla " & vbNewLine & _
                "                        END" & vbNewLine & _
                "                        CLOSE LasTablas " & vbNewLine & _
                "                        DEALLOCATE LasTablas"
            ' {0} is the reference (source) database, {1} the client (target) database and {2} the
            ' master collation.
            strTabla = String.Format(strTabla, pBBDDVacia, pBBDDCliente, bbddColl)
            pCnServer.ExecuteNonQuery(strTabla)

            'poner el idioma
            strTabla = String.Format("UPDATE [{0}]..LORNEVAN_Configuracion SET valor='{1}' WHERE Parametro='IDIOMA_BBDD'" & vbNewLine & _
                                     "UPDATE [{0}]..perfiles            SET Valor={1} WHERE aplicacion='RenraviaSistema' AND propiedad = 'idioma'", pBBDDCliente, pIdiomaBd)
            pCnServer.ExecuteNonQuery(strTabla)
            Return True
        Catch ex As Exception
            ' In interactive mode the function ends without a Return, so it yields the Boolean
            ' default, False.
            If pModoConsola Then
                Throw New Exception("Actualizador.CreaTablas:" & ex.Message)
            Else
                MsgBox("CreaTablas:" & ex.Message)
            End If
        End Try
    End Function

End Class
