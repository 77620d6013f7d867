' Implements the IData operations of the enclosing data manager over SqlClient, for SQL Server.
' Connection lifetime depends on two flags: while a transaction is open or KeepOpen is set, one
' SqlConnection in _Con is reused by every call; otherwise Connection builds a fresh one per call
' and the caller disposes it after use. Every connection made by _connection carries two handlers:
' OnInfoMessage writes the enclosing class's shared ErrorMessage, and OnStateChange runs
' InstruccionesSQL each time the connection opens. Stored derives a procedure's parameters on a
' throwaway connection and copies them to a command on the working connection, whose parameter 0
' is the return value; Stored_SetParams and Stored_GetParams map list position i to parameter i +
' 1. BeginTrans must come before any command meant to join a transaction, because only commands
' created while _InTrans is True get _Trans.
Option Compare Text

Imports System.Data.Common
Imports System.Data.SqlClient
Imports Renravia.Utilidades
Imports Renravia.Utilidades.Util
Imports Renravia.Datos


Namespace Datos

Partial Public Class DataManager
    ''' <summary>
    ''' Nested inside DataManager, so the unqualified ErrorMessage used in this class is that
    ''' class's Shared field: one value for every instance and every thread.
    ''' </summary>
    Public Class DataManager_SQL : Implements IData

        Private _ConnectString As String
        Private _InTrans As Boolean
        Private _Trans As SqlClient.SqlTransaction
        ''' <summary>
        ''' Holds the connection last returned by Connection; outside a transaction and without
        ''' KeepOpen it is replaced on every call, so it only identifies the most recent one.
        ''' </summary>
        Private _Con As SqlClient.SqlConnection
        ''' <summary>
        ''' Zero keeps the provider's default command timeout: each "If _Timeout Then" treats 0 as
        ''' False and any other value as True.
        ''' </summary>
        Private _Timeout As Int32
        Private _KeepOpen As Boolean
        ''' <summary>
        ''' Statements that OnStateChange runs on every connection right after it opens; Nothing
        ''' means none.
        ''' </summary>
        Private _InstruccionesSQL As ArrayList


        Public Sub New(ByVal aConnectString As String)
            _ConnectString = aConnectString
        End Sub

        Public Sub New(ByVal aConnectString As String, ByVal aTimeout As Integer)
            _ConnectString = aConnectString
            _Timeout = aTimeout
        End Sub

        ''' <summary>
        ''' Sets KeepOpen from the start, so the first call to Connection creates _Con and later
        ''' calls reuse it.
        ''' </summary>
        Public Sub New(ByVal aConnectString As String, ByVal aKeepOpen As Boolean)
            _ConnectString = aConnectString
            _KeepOpen = aKeepOpen
        End Sub

        'Inicializamos InstruccionesSQL para que se ejecuten al abrir la conexion
        Public Sub New(ByVal aConnectString As String, ByVal aKeepOpen As Boolean, ByVal aInstruccionesSQL As ArrayList)
            _ConnectString = aConnectString
            _KeepOpen = aKeepOpen
            _InstruccionesSQL = aInstruccionesSQL
        End Sub

        ''' <summary>
        ''' Closes only the connection currently held in _Con and ignores any failure; the
        ''' transaction flags are left as they are.
        ''' </summary>
        Public Sub CloseConn() Implements IData.CloseConn
            Try
                If Not _Con Is Nothing Then
                    _Con.Close()

                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Builds the text from every SqlError in a SqlException, one per line; for example, errors
        ''' "A" and "B" give "A", a line break, then "B". Other exceptions give their Message,
        ''' Nothing gives "Error desconocido", and a failure while reading the errors falls back to
        ''' e.Message.
        ''' </summary>
        Public Function TrataError(ByVal e As Exception) As String Implements IData.TrataError
            If e Is Nothing Then
                Return "Error desconocido"
            End If

            Try
                Dim ex As SqlException = TryCast(e, System.Data.SqlClient.SqlException)
                If ex Is Nothing Then
                    Return e.Message
                End If
                Dim ret As String = ""
                Dim txt As String = ""

                For Each er As SqlError In ex.Errors
                    txt = er.Message
                    If ret = "" Then
                        ret = txt
                    Else
                        ret = ret & vbNewLine & txt
                    End If
                Next

                Return ret
            Catch ex As Exception
                Return e.Message
            End Try

        End Function

        Public ReadOnly Property InTrans() As Boolean Implements IData.InTrans
            Get
                Return _InTrans
            End Get
        End Property

        Public ReadOnly Property Trans() As IDbTransaction Implements IData.Trans
            Get
                Return _Trans
            End Get
        End Property

        Public Property KeepOpen() As Boolean Implements IData.KeepOpen
            Get
                Return _KeepOpen
            End Get
            Set(ByVal aValue As Boolean)
                _KeepOpen = aValue
            End Set
        End Property

        Public Property Timeout() As Integer Implements IData.Timeout
            Get
                Return _Timeout
            End Get
            Set(ByVal aValue As Integer)
                _Timeout = aValue
            End Set
        End Property

        Public Property InstruccionesSQL() As ArrayList Implements IData.InstruccionesSQL
            Get
                Return _InstruccionesSQL
            End Get
            Set(ByVal Value As ArrayList)
                _InstruccionesSQL = Value
            End Set
        End Property

        Public Function ChangePass(ByVal cnstring As String, ByVal newpass As String) As Boolean Implements IData.ChangePass
            Try
                SqlConnection.ChangePassword(cnstring, newpass)
                Return True
            Catch ex As Exception
                Throw New Exception("Error cambiando contraseña. " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' With _InTrans or _KeepOpen set, the held _Con is created only if missing and opened only
        ''' when aOpen is True and it is closed, so all commands share it. Otherwise a new
        ''' connection is made on each call, opened only if aOpen, and stored in _Con; whoever opens
        ''' it must dispose it, as the outer ExecuteSql and CuentaRegistros do.
        ''' </summary>
        Public Function Connection(Optional ByVal aOpen As Boolean = False) As IDbConnection Implements IData.Connection
            If _InTrans Or _KeepOpen Then

                If _Con Is Nothing Then _Con = _connection(aOpen)

                If aOpen AndAlso _Con.State = ConnectionState.Closed Then
                    _Con.Open()
                End If
                Return _Con
            Else
                _Con = _connection(aOpen)
            End If

            Return _Con
        End Function
        Public Sub BeginTrans() Implements IData.BeginTrans
            Try
                If _InTrans Then
                    Throw New Exception("Error ya existe una transacción abierta.")
                End If

                ' BeginTransaction needs an open connection, so Connection(True) runs first; in
                ' standalone mode it builds and opens a new _Con, which every later call then
                ' reuses until commit or rollback.
                Connection(True)
                _Trans = _Con.BeginTransaction
                _InTrans = True

            Catch ex As Exception
                ' A failure to open leaves InTrans False, so a retry is allowed; a transaction
                ' already open stays open.
                If _Trans Is Nothing Then _InTrans = False
                Throw New Exception("Error abriendo transacción. " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The Finally clears _Trans and _InTrans even when the rollback itself fails, and disposes
        ''' _Con unless KeepOpen, so BeginTrans is allowed again afterwards.
        ''' </summary>
        Public Sub RollbackTrans() Implements IData.RollbackTrans
            Try
                If Not _InTrans Then Throw New Exception("Error no existe ninguna transacción abierta.")
                _Trans.Rollback()
            Catch ex As Exception
                Throw New Exception("Error abortando transacción. " & ex.Message)
            Finally
                _Trans = Nothing
                _InTrans = False
                If Not KeepOpen Then _Con.Dispose()
            End Try
        End Sub

        Public Sub CommitTrans() Implements IData.CommitTrans
            Try
                If Not _InTrans Then Throw New Exception("Error no existe ninguna transacción abierta.")
                ' Unlike RollbackTrans, the state is cleared only after Commit succeeds; if Commit
                ' throws, _InTrans stays True and _Trans is kept, so RollbackTrans can still be
                ' called.
                _Trans.Commit()
                _Trans = Nothing
                _InTrans = False
                If Not KeepOpen Then _Con.Dispose()
            Catch ex As Exception
                Throw New Exception("Error terminando transacción. " & ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' The adapter's SelectCommand runs aSql on the connection from Connection(); Fill opens a
        ''' closed connection itself and closes it afterwards, so no explicit open is needed here.
        ''' </summary>
        Public Function DataAdapter(ByVal aSql As String) As DbDataAdapter Implements IData.DataAdapter
            Try
                Dim cn As SqlClient.SqlConnection = CType(Connection(), SqlClient.SqlConnection)

                Dim lDataAdapter As New SqlDataAdapter(aSql, cn)

                If _Timeout Then
                    With lDataAdapter
                        ' The SqlDataAdapter(String, SqlConnection) constructor sets only
                        ' SelectCommand, so the other three are Nothing here and these checks skip
                        ' them.
                        If Not .InsertCommand Is Nothing Then .InsertCommand.CommandTimeout = _Timeout
                        If Not .SelectCommand Is Nothing Then .SelectCommand.CommandTimeout = _Timeout
                        If Not .UpdateCommand Is Nothing Then .UpdateCommand.CommandTimeout = _Timeout
                        If Not .DeleteCommand Is Nothing Then .DeleteCommand.CommandTimeout = _Timeout
                    End With
                End If

                ' Attaching a SqlCommandBuilder lets a later Update on this adapter generate
                ' insert, update and delete commands from the select.
                Dim sqlb As New SqlCommandBuilder(lDataAdapter)
                If _InTrans Then
                    With lDataAdapter
                        If Not .InsertCommand Is Nothing Then .InsertCommand.Transaction = _Trans
                        ' Inside a transaction, SqlClient rejects a command on that connection
                        ' whose Transaction is unset, so the select command gets _Trans.
                        If Not .SelectCommand Is Nothing Then .SelectCommand.Transaction = _Trans
                        If Not .UpdateCommand Is Nothing Then .UpdateCommand.Transaction = _Trans
                        If Not .DeleteCommand Is Nothing Then .DeleteCommand.Transaction = _Trans
                    End With
                End If

                Return lDataAdapter
            Catch ex As Exception
                Throw New Exception("Error creando DataAdapter. " & ex.Message)
            End Try
        End Function

        Public Function XmlReader(ByVal aSql As String) As System.Xml.XmlReader Implements IData.XmlReader
            Dim lCommand As SqlCommand
            Try
                lCommand = New SqlCommand(aSql, CType(Connection(), SqlClient.SqlConnection))
                If _Timeout Then lCommand.CommandTimeout = _Timeout
                If _InTrans Then
                    lCommand.Transaction = _Trans
                Else
                    If lCommand.Connection.State = ConnectionState.Closed Then lCommand.Connection.Open()
                End If
                ' ExecuteXmlReader takes no CommandBehavior, so the XML is copied out and a
                ' standalone connection released before the copy is returned.
                Dim lXml As New System.IO.StringWriter
                Dim lFragmento As System.Xml.ConformanceLevel = System.Xml.ConformanceLevel.Fragment
                Using lReader As System.Xml.XmlReader = lCommand.ExecuteXmlReader, lWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(lXml, New System.Xml.XmlWriterSettings With {.ConformanceLevel = lFragmento})
                    lWriter.WriteNode(lReader, True)
                End Using
                If Not _InTrans And Not _KeepOpen Then lCommand.Connection.Dispose()
                ' The returned reader reads the copied text with Fragment conformance, so a result
                ' holding several top-level elements is accepted.
                Return System.Xml.XmlReader.Create(New System.IO.StringReader(lXml.ToString), New System.Xml.XmlReaderSettings With {.ConformanceLevel = lFragmento})
            Catch ex As Exception
                Throw New Exception("Error creando DataReader. " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Reports whether a connection can be opened: any failure while creating or opening it
        ''' returns False. A standalone connection is disposed right away, while a shared one stays
        ''' open.
        ''' </summary>
        Public Function canConnect() As Boolean Implements IData.canConnect
            Dim lCommand As SqlCommand
            Try

                lCommand = New SqlCommand() With {.Connection = CType(Connection(), SqlClient.SqlConnection)}
                If lCommand.Connection.State = ConnectionState.Closed Then lCommand.Connection.Open()
                If Not _InTrans And Not _KeepOpen Then lCommand.Connection.Dispose()

                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Clears the shared ErrorMessage first, so a message raised by OnInfoMessage during this
        ''' execution can replace the generic exception text below. Standalone readers use
        ''' CloseConnection, so closing the reader also closes the fresh connection; with KeepOpen
        ''' the shared connection must outlive the reader, and in a transaction the connection
        ''' BeginTrans opened is used as it is.
        ''' </summary>
        Public Function DataReader(ByVal aSql As String) As IDataReader Implements IData.DataReader
            Dim lCommand As SqlCommand
            Dim lDataReader As IDataReader


            Try
                lCommand = New SqlCommand(aSql, CType(Connection(), SqlClient.SqlConnection))
                ErrorMessage = Nothing

                If _Timeout Then lCommand.CommandTimeout = _Timeout

                If _InTrans Then
                    lCommand.Transaction = _Trans
                    lDataReader = lCommand.ExecuteReader()
                Else
                    If lCommand.Connection.State = ConnectionState.Closed Then lCommand.Connection.Open()
                    If _KeepOpen Then
                        lDataReader = lCommand.ExecuteReader(CommandBehavior.Default)
                    Else
                        lDataReader = lCommand.ExecuteReader(CommandBehavior.CloseConnection)

                    End If
                End If

                Return lDataReader

            Catch ex As Exception
                If Not IsBlank(ErrorMessage) Then
                    Throw New Exception(ErrorMessage)
                Else
                    Throw New Exception(ex.Message)
                End If
            End Try


        End Function

        ''' <summary>
        ''' Shared and attached to every connection, so the last error-bearing message from any
        ''' instance wins; the stored-procedure executors in DataManager read ErrorMessage right
        ''' after executing to decide success.
        ''' </summary>
        Private Shared Sub OnInfoMessage(ByVal sender As Object, _
            ByVal args As SqlInfoMessageEventArgs)

            If args.Errors.Count > 0 Then
                ErrorMessage = args.Message
            End If

        End Sub

        ''' <summary>
        ''' Fires on every state change, but only a Closed-to-Open transition runs the statements,
        ''' in list order, on the connection that just opened. A standalone connection made per call
        ''' therefore reruns them on each open, including the derivation connection in Stored.
        ''' </summary>
        Private Sub OnStateChange(ByVal sender As Object, _
            ByVal args As StateChangeEventArgs)

            'Buscamos las instrucciones SQL para que se ejecuten al abrir la conexion.
            If Not Me.InstruccionesSQL Is Nothing And args.OriginalState = ConnectionState.Closed And args.CurrentState = ConnectionState.Open Then
                For ii As Integer = 0 To Me.InstruccionesSQL.Count - 1
                    ' These commands carry no transaction and use the provider's default timeout;
                    ' an exception from a statement reaches the caller of Open.
                    Dim lCommand As New SqlCommand(Me.InstruccionesSQL(ii).ToString, CType(sender, SqlClient.SqlConnection))
                    lCommand.ExecuteNonQuery()
                Next ii
            End If
        End Sub
        ''' <summary>
        ''' The caller chooses the behavior: a standalone connection opened here closes with the
        ''' reader only when aBehavior includes CloseConnection.
        ''' </summary>
        Public Function DataReader(ByVal aSql As String, ByVal aBehavior As CommandBehavior) As IDataReader Implements IData.DataReader
            Dim lCommand As SqlCommand

            Try
                lCommand = New SqlCommand(aSql, CType(Connection(), SqlClient.SqlConnection))
                If _Timeout Then lCommand.CommandTimeout = _Timeout

                If _InTrans Then
                    lCommand.Transaction = _Trans
                Else
                    If lCommand.Connection.State = ConnectionState.Closed Then lCommand.Connection.Open()
                End If

                Return lCommand.ExecuteReader(aBehavior)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Returns an unexecuted command on the connection from Connection() without opening it;
        ''' DataManager's ExecuteSql opens it when it is closed and outside a transaction, then
        ''' disposes it unless InTrans or KeepOpen.
        ''' </summary>
        Public Function Command(ByVal aSql As String) As IDbCommand Implements IData.Command
            Try
                Dim lCommand As New SqlCommand(aSql, CType(Connection(), SqlClient.SqlConnection))

                If _Timeout Then lCommand.CommandTimeout = _Timeout

                If _InTrans Then lCommand.Transaction = _Trans
                Return lCommand
            Catch ex As Exception
                Throw New Exception("Error creando Command. " & ex.Message)
            End Try
        End Function

        Public Function Stored(ByVal aSql As String, Optional ByRef aExists As Boolean = True) As IDbCommand Implements IData.Stored
            Dim lCommand As SqlCommand = Nothing
            Dim lCmd As SqlCommand = Nothing
            Try
                ' aExists starts True and only a missing procedure sets it False, so callers can
                ' tell that case apart from other failures.
                aExists = True

                lCommand = New SqlCommand(aSql, CType(Connection(), SqlClient.SqlConnection))
                ' DeriveParameters runs on a separate connection, never tied to _Trans or _Con;
                ' opening it fires OnStateChange, so InstruccionesSQL run on it too.
                lCmd = New SqlCommand(aSql, _connection(False))

                If _InTrans Then
                    lCommand.Transaction = _Trans
                End If

                lCommand.CommandType = CommandType.StoredProcedure

                With lCmd
                    .CommandType = CommandType.StoredProcedure

                    If .Connection.State = ConnectionState.Closed Then .Connection.Open()

                    ' Control de errores
                    Try
                        SqlCommandBuilder.DeriveParameters(lCmd) 'Esta instruccion crea una conexion con la BD para ver que estructura tienen los parametros.
                    Catch ex As InvalidOperationException
                        aExists = False
                        ' DeriveParameters raises InvalidOperationException when the procedure is
                        ' not found; it is rethrown as a plain Exception, which the outer
                        ' InvalidOperationException handler does not catch, so aExists is set
                        ' here.
                        Throw New Exception("No existe la stored. " & ex.Message)
                    Catch ex As Exception
                        Throw New Exception("Error ejecutando stored. " & ex.Message)
                    Finally
                        If Not _KeepOpen Then lCmd.Connection.Dispose()
                    End Try
                End With

                If _Timeout Then lCommand.CommandTimeout = _Timeout

                Dim lParam As SqlParameter

                ' A SqlParameter can belong to only one parameter collection, so each derived
                ' parameter is copied to lCommand rather than moved.
                For Each lParam In lCmd.Parameters
                    lCommand.Parameters.Add(_parameter_copy(lParam))
                Next

                ' Parameter 0 is the return-value parameter that DeriveParameters puts first; the
                ' procedure's own parameters follow in declared order.
                Return lCommand

            Catch ex As InvalidOperationException
                aExists = False
                Throw New Exception("No existe la stored. " & ex.Message)
            Catch ex As Exception
                Throw New Exception("Error ejecutando stored. " & ex.Message)
            Finally
                ' Runs on success and on failure, closing and disposing the derivation connection
                ' even under KeepOpen, so it never outlives this call.
                If Not lCmd Is Nothing Then
                    If Not lCmd.Connection Is Nothing Then
                        If lCmd.Connection.State <> ConnectionState.Closed Then
                            lCmd.Connection.Close()
                        End If
                        lCmd.Connection.Dispose()
                        lCmd.Connection = Nothing
                    End If
                    lCmd.Dispose()
                    lCmd = Nothing
                End If
            End Try


        End Function
        Public Function Stored_GetParams(ByVal aStored As IDbCommand, ByVal aList As ArrayList) As Boolean Implements IData.Stored_GetParams
            Try
                For ii As Integer = 0 To aList.Count - 1
                    Dim lParam As SqlParameter = aStored.Parameters(ii + 1)
                    If lParam.Direction = ParameterDirection.InputOutput Or lParam.Direction = ParameterDirection.Output Then
                        If TypeOf aList(ii) Is Propiedad Then
                            Dim lProp As Propiedad = CType(aList(ii), Propiedad)
                            lProp.Valor = lParam.Value
                            aList(ii) = lProp
                        Else
                            aList(ii) = lParam.Value
                        End If
                    End If
                Next
                Dim lRetorno As SqlParameter = aStored.Parameters(0)
                Return (CInt(lRetorno.Value))
            Catch
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Fills input values by the same mapping, item i into parameter i + 1. Parameters past the
        ''' end of aList keep the value copied during derivation, and a list longer than the
        ''' parameters makes the method return False.
        ''' </summary>
        Public Function Stored_SetParams(ByVal aStored As IDbCommand, ByVal aList As ArrayList) As Boolean Implements IData.Stored_SetParams
            Try
                Dim lParam As SqlParameter
                For ii As Integer = 0 To aList.Count - 1
                    lParam = aStored.Parameters(ii + 1)
                    If TypeOf aList(ii) Is Propiedad Then
                        Dim lProp As Propiedad = CType(aList(ii), Propiedad)
                        lParam.Value = lProp.Valor
                    Else
                        lParam.Value = aList(ii)
                    End If
                Next

                Return (True)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Both handlers are attached before the optional Open, so even the first opening runs
        ''' InstruccionesSQL; OnStateChange is bound to this instance, so this instance's list is
        ''' the one used.
        ''' </summary>
        Private Function _connection(ByVal aOpen As Boolean) As SqlClient.SqlConnection
            Dim lCon As SqlClient.SqlConnection

            Try
                lCon = New SqlClient.SqlConnection(_ConnectString)

                AddHandler lCon.InfoMessage, New System.Data.SqlClient.SqlInfoMessageEventHandler(AddressOf OnInfoMessage)


                AddHandler lCon.StateChange, New System.Data.StateChangeEventHandler(AddressOf Me.OnStateChange)


                ' Open the connection.
                If aOpen Then
                    lCon.Open()
                End If


                Return lCon
            Catch ex As Exception
                Throw New Exception("Se ha producido un error creando la conexion. " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Copies the derived shape property by property; SqlDbType is set after DbType, so the SQL
        ''' Server type from derivation is the one that stands.
        ''' </summary>
        Private Function _parameter_copy(ByVal aParam As SqlParameter) As SqlParameter

            Dim lParam As New SqlParameter()

            With lParam
                .DbType = aParam.DbType
                .Direction = aParam.Direction
                .IsNullable = aParam.IsNullable
                .ParameterName = aParam.ParameterName
                .Precision = aParam.Precision
                .Scale = aParam.Scale
                .Size = aParam.Size
                .SourceColumn = aParam.SourceColumn
                .SourceVersion = aParam.SourceVersion
                .SqlDbType = aParam.SqlDbType
                .Value = aParam.Value
            End With

            Return lParam

        End Function

        ''' <summary>Crea una nueva intancia de la clase DataManager_SQL</summary>
        Public Sub New()
        End Sub


        ''' <summary>Crea un DataTable a partir de un comando</summary>
        ''' <param name="aCommand">Comando que se ejecutara</param>
        Public Function StoredResult(ByVal aCommand As IDbCommand) As DataTable Implements IData.StoredResult
            ' Runs aCommand with default behavior on the connection it already has, so the caller
            ' must open that connection first, as _execute_stored_result does; DataTable.Load
            ' reads the rows of the result into a new table.
            Try
                Dim oSqlComand As SqlCommand = aCommand

                Dim oReader As SqlDataReader = oSqlComand.ExecuteReader

                Dim oTableResult As New DataTable
                oTableResult.Load(oReader)
                Return oTableResult


            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Function

        ''' <summary>Devulve el numero de registros a partir de una SQL</summary>
        ''' <param name="aSql">Instruccion SQL</param>
        Public Function CuentaRegistros(ByVal aSql As String) As Integer Implements IData.CuentaRegistros
            Dim lCommand As SqlCommand = Nothing
            Try
                ' Wraps aSql as a derived table: "SELECT id FROM T" becomes "SELECT COUNT(*) NUM
                ' FROM (SELECT id FROM T) NUM", so aSql must be valid as a SQL Server derived
                ' table, for instance with every column named.
                Dim strSql As String = String.Format("SELECT COUNT(*) NUM FROM ({0}) NUM", aSql)
                lCommand = New SqlCommand(strSql, CType(Connection(True), SqlClient.SqlConnection))
                If _InTrans Then lCommand.Transaction = _Trans
                ' ExecuteScalar returns the count as an Object, which is converted to Integer on
                ' return.
                Return lCommand.ExecuteScalar()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                ' Releases a standalone connection on both success and failure; shared connections
                ' stay open.
                If Not lCommand Is Nothing AndAlso (Not _InTrans And Not _KeepOpen) Then lCommand.Connection.Dispose()
            End Try
        End Function
    End Class
End Class

End Namespace
