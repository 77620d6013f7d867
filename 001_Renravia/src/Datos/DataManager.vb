Option Compare Text

Imports System.Data.Common
Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Renravia.Auditoria

Namespace Datos

''' <summary>
''' Facade over an IData instance, which is always a DataManager_SQL here. aDBType is stored but
''' takes no part in which implementation is built. Failures are kept in _LastError and, only when
''' an audit token was given, written to the audit log.
''' </summary>
Public Class DataManager : Inherits MarshalByRefObject

    Private _Data As IData
    Private _DBType As eDBType
    Private _ConnectString As String
    Private _DataAdapter As IDbDataAdapter
    Private _Auditor As AuditLog
    Private _AuditToken As AuditToken
    Private _FillSchema As Boolean
    Friend _LastError As String
    Public Shared ErrorMessage As String

    ''' <summary>
    ''' aInstruccionesSQL runs on every Closed to Open change of a connection, in list order. A
    ''' Nothing audit token means no auditing at all for this instance.
    ''' </summary>
    Public Sub New(ByVal aConnectString As String, ByVal aDBType As Integer, _
                   ByVal aAuditToken As AuditToken, _
                   ByVal aKeepOpen As Boolean, ByVal aInstruccionesSQL As ArrayList)
        _ConnectString = aConnectString
        _DBType = aDBType
        If Not aAuditToken Is Nothing Then
            _AuditToken = aAuditToken
            _Auditor = New AuditLog(aAuditToken)
        End If
        _conectar(aKeepOpen, aInstruccionesSQL)
    End Sub

    Public Sub New(ByVal aConnectString As String, ByVal aDBType As Integer, ByVal aAuditToken As AuditToken)
        _ConnectString = aConnectString
        _DBType = aDBType
        If Not aAuditToken Is Nothing Then
            _AuditToken = aAuditToken
            _Auditor = New AuditLog(aAuditToken)
        End If
        _conectar()
    End Sub


    Public Sub New(ByVal aConnectString As String, ByVal aDBType As Integer, ByVal aAuditToken As AuditToken, ByVal aTimeout As Integer)
        _ConnectString = aConnectString
        _DBType = aDBType
        If Not aAuditToken Is Nothing Then
            _AuditToken = aAuditToken
            _Auditor = New AuditLog(aAuditToken)
        End If
        _conectar(aTimeout)
    End Sub

    ''' <summary>
    ''' Uses the current ConnectString. On failure the message goes to LastError and the function
    ''' returns the Boolean default, False.
    ''' </summary>
    Public Function ChangePassword(ByVal newpass As String) As Boolean
        Try
            Return _Data.ChangePass(ConnectString, newpass)
        Catch ex As Exception
            _LastError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The auditor and token are dropped here, so later calls on this instance are not logged.
    ''' </summary>
    Public Sub Close()
        Try
            _Data.CloseConn()
            _Auditor = Nothing
            _AuditToken = Nothing
        Catch ex As Exception
            _LastError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Any exception, including a bad connection string, is reported as False.
    ''' </summary>
    Public Function canConnect() As Boolean
        Try
            Return _Data.canConnect()
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Setting this builds a new DataManager_SQL with default settings. KeepOpen, Timeout,
    ''' InstruccionesSQL and any open transaction state from before are lost.
    ''' </summary>
    Public Property ConnectString() As String
        Get
            Return _ConnectString
        End Get
        Set(ByVal aValue As String)
            _ConnectString = aValue
            _conectar()
        End Set
    End Property

    Public Property KeepOpen() As Boolean
        Get
            Return _Data.KeepOpen
        End Get
        Set(ByVal Value As Boolean)
            _Data.KeepOpen = Value
        End Set
    End Property

    ''' <summary>
    ''' 0 leaves the provider's command timeout in place. DataManager_SQL only assigns
    ''' CommandTimeout when the value is nonzero.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return _Data.Timeout
        End Get
        Set(ByVal Value As Integer)
            _Data.Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the adapter from the last DataAdapter call. DataSet and DataTable go through that call
    ''' and dispose the adapter after filling, so after them this refers to a disposed object.
    ''' </summary>
    Public ReadOnly Property CurrentDataAdapter() As IDbDataAdapter
        Get
            Return _DataAdapter
        End Get
    End Property

    Public ReadOnly Property LastError() As String
        Get
            Return _LastError
        End Get
    End Property

    ''' <summary>
    ''' When True, _dataset also loads the source schema after Fill. A schema failure is logged and
    ''' the data is still returned.
    ''' </summary>
    Public Property FillSchema() As Boolean
        Get
            Return _FillSchema
        End Get
        Set(ByVal aValue As Boolean)
            _FillSchema = aValue
        End Set
    End Property

    Public Property InstruccionesSQL() As ArrayList
        Get
            Return _Data.InstruccionesSQL
        End Get
        Set(ByVal Value As ArrayList)
            _Data.InstruccionesSQL = Value
        End Set
    End Property
    Public ReadOnly Property AdtToken() As AuditToken
        Get
            Return _AuditToken
        End Get
    End Property
    ''' <summary>
    ''' While True, commands share the transaction's connection, and this class neither opens nor
    ''' disposes it per statement.
    ''' </summary>
    Public ReadOnly Property InTrans() As Boolean
        Get
            Return _Data.InTrans
        End Get
    End Property

    Public ReadOnly Property Trans() As IDbTransaction
        Get
            Return _Data.Trans
        End Get
    End Property

    Public Sub BeginTrans()
        _Data.BeginTrans()
    End Sub

    Public Sub RollbackTrans()
        _Data.RollbackTrans()
    End Sub

    Public Sub CommitTrans()
        _Data.CommitTrans()
    End Sub

    ''' <summary>
    ''' Errors are logged and rethrown with the translated text as message and the original as inner
    ''' exception.
    ''' </summary>
    Public Function DataAdapter(ByVal aSql As String) As DbDataAdapter
        Try
            _DataAdapter = _Data.DataAdapter(aSql)
            Return _DataAdapter
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then
                _Auditor.Log(eAuditType.DataManagerDataAdapterError, String.Format(_LastError & "" & vbNewLine & "_Function DataAdapter_ aSql={0} ", aSql))
            End If
            Throw New Exception(_LastError, ex)
        End Try
    End Function

    ''' <summary>Crea un DataReader a partir de una instrucción SQL.</summary>
    ''' <param name="aSql">Instrucción SQL.</param>
    ''' <returns>Devuelve un DataReader con los datos especificados en aSql.</returns>
    ''' <remarks>Si los parametros del dataReader se rellenan mediante el método Stored_GetParams hay que especificar el CommandBehavior a CloseConnection.</remarks>
    Public Function DataReader(ByVal aSql As String) As IDataReader
        ' The caller must close the reader. Closing it also releases the connection only when
        ' neither KeepOpen nor a transaction is active.
        Try
            Return _Data.DataReader(aSql)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerReaderError, String.Format(_LastError & "" & vbNewLine & "_Function Datareader_ sql={0} ", aSql))
            Throw New Exception(_LastError, ex)
        End Try
    End Function

    ''' <summary>Devuelve un dataset a partir de una instrucción Sql.</summary>
    ''' <param name="aSql">Instrucción sql.</param>
    ''' <returns>Devuelve el Dataset con los datos leidos de aSql.</returns>
    ''' <remarks>Al DataSet se le asigna el nombre "DataSet".<br />De forma predeterminada el nombre de la tabla es Table.</remarks>
    Public Function DataSet(ByVal aSql As String) As DataSet
        Return _dataset(Nothing, aSql, "")
    End Function

    ''' <summary>Devuelve un dataset a partir de una instrucción Sql</summary>
    ''' <param name="aSql">Instrucción sql.</param>
    ''' <param name="aNombreTabla">Nombre de la tabla.</param>
    ''' <returns>Devuelve el Dataset con los datos leidos de aSql.</returns>
    ''' <remarks>Al DataSet se le asigna el nombre "DataSet".</remarks>
    Public Function DataSet(ByVal aSql As String, ByVal aNombreTabla As String) As DataSet
        Return _dataset(Nothing, aSql, aNombreTabla)
    End Function

    ''' <summary>Devuelve un dataset a partir de una instruccion Sql.</summary>
    ''' <param name="aDataSet">Dataset a cargar.</param>
    ''' <param name="aSql">Instruccion sql.</param>
    ''' <returns>Devuelve el Dataset con los datos leidos de aSql.</returns>
    Public Function DataSet(ByVal aDataSet As DataSet, ByVal aSql As String) As DataSet
        Return _dataset(aDataSet, aSql, "")
    End Function

    ''' <summary>Devuelve un dataset a partir de una instruccion Sql.</summary>
    ''' <param name="aDataSet">Dataset a cargar.</param>
    ''' <param name="aSql">Instruccion sql.</param>
    ''' <param name="aNombreTabla">Nombre de la tabla a leer.</param>
    ''' <returns>Devuelve el Dataset con los datos leidos de aSql.</returns>
    Public Function DataSet(ByVal aDataSet As DataSet, ByVal aSql As String, ByVal aNombreTabla As String) As DataSet
        Return _dataset(aDataSet, aSql, aNombreTabla)
    End Function

    ''' <summary>Devuelve un DataTable a partir de una instrucción SQL.</summary>
    ''' <param name="aSql">Instrucción SQL.</param>
    ''' <returns>Devuelve el DataTable con los datos leidos de aSql.</returns>
    ''' <remarks>De forma predeterminada el nombre de la tabla es Table.</remarks>
    Public Function DataTable(ByVal aSql As String) As DataTable
        Return _datatable(aSql, "")
    End Function

    ''' <summary>Devuelve un DataTable a partir de una instrucción SQL.</summary>
    ''' <param name="aSql">Instrucción SQL.</param>
    ''' <param name="aNombreTabla">Nombre de la tabla.</param>
    ''' <returns>Devuelve el DataTable con los datos leidos de aSql.</returns>
    Public Function DataTable(ByVal aSql As String, ByVal aNombreTabla As String) As DataTable
        Return (_datatable(aSql, aNombreTabla))
    End Function

    ''' <summary>Crea un command a partir del nombre de una Stored.</summary>
    ''' <param name="aStored">Nombre de la Stored que se ejecutará.</param>
    ''' <returns>Devuelve un Command con los parámetros de la Stored.</returns>
    ''' <remarks>Si hay parametros de salida hay que definir el command behaviour como CloseConnection.</remarks>
    Public Function Stored(ByVal aStored As String) As IDbCommand
        Try
            Return _Data.Stored(aStored, True)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerStoredError, String.Format(_LastError & "" & vbNewLine & "_Function Stored_ aStored={0} ", aStored))
            Throw New Exception(_LastError, ex)
        End Try
    End Function

    ''' <summary>Crea un command a partir del nombre de una Stored.</summary>
    ''' <param name="aStored">Nombre de la Stored que se ejecutará.</param>
    ''' <param name="aExists">Resultado de la búsqueda. Verdadero si existe aStored.</param>
    ''' <returns>Devuelve un Command con los parámetros de la Stored o nothing en caso de error o si aStored no existe.</returns>
    ''' <remarks>Si hay parametros de salida hay que definir el command behaviour como CloseConnection.</remarks>
    Public Function Stored(ByVal aStored As String, ByRef aExists As Boolean) As IDbCommand
        Try
            Return _Data.Stored(aStored, aExists)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerDatasetError, String.Format(_LastError & "" & vbNewLine & "_Function Stored_ aStored={0} aExists={1} ", aStored, aExists))
            Throw New Exception(_LastError, ex)
        End Try
    End Function

    ''' <summary>Devuelve el valor de una columna según una instrucción SQL.</summary>
    ''' <param name="aSql">Instrucción que devuelve el valor a leer.</param>
    ''' <param name="aCampo">Nombre del campo del que se leerá el valor.</param>
    ''' <returns>Devulve el valor de un campo. En caso de error, o si no hay ningún registro aSql, devuelve Nothing.</returns>
    Public Function Valor(ByVal aSql As String, ByVal aCampo As String) As Object
        ' DataReader is called before the Try, so a failure executing aSql throws. Only errors
        ' while reading, such as an unknown aCampo, return Nothing.
        Dim oDataReader As IDataReader = DataReader(aSql)
        Try
            If oDataReader Is Nothing Then Return Nothing
            If oDataReader.Read() Then
                Dim lvalor As Object = oDataReader(aCampo)
                oDataReader.Close()
                Return lvalor
            End If
            oDataReader.Close()
            Return Nothing
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerReadError, String.Format(_LastError & "" & vbNewLine & "_Function Valor_ sql={0} acampo={1}", aSql, aCampo))
            Return Nothing
        Finally
            ' The success paths have already closed the reader, so this branch only runs after an
            ' exception.
            If Not oDataReader Is Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
                oDataReader.Dispose()
            End If
        End Try
    End Function

    ''' <summary>Devuelve el valor de una columna según una instrucción SQL.</summary>
    ''' <param name="aSql">Instrucción que devuelve el valor a leer.</param>
    ''' <param name="aOrdenCampo">Ordinal del campo del que se leerá el valor.</param>
    ''' <returns>Devulve el valor de un campo. En caso de error, o si no hay ningún registro aSql, devuelve Nothing.</returns>
    ''' <remarks>El primer campo es 0.</remarks>
    Public Function Valor(ByVal aSql As String, ByVal aOrdenCampo As Integer) As Object
        ' Same rules as the aCampo overload. An ordinal outside the column range is caught and
        ' returns Nothing.
        Dim oDataReader As IDataReader = DataReader(aSql)
        Try
            If oDataReader Is Nothing Then Return Nothing
            If oDataReader.Read() Then
                Dim lvalor As Object = oDataReader(aOrdenCampo)
                oDataReader.Close()
                Return lvalor
            End If
            oDataReader.Close()
            Return Nothing
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerReadError, String.Format(_LastError & "" & vbNewLine & "_Function Valor_ sql={0} acampo={1}", aSql, aOrdenCampo))
            Return Nothing
        Finally
            If Not oDataReader Is Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
                oDataReader.Dispose()
            End If
        End Try
    End Function
    ''' <summary>Devuelve el valor de la primera columna del primer registro devuelto por aSql.</summary>
    ''' <param name="aSql">Instrucción sql que devuelve el valor a leer.</param>
    ''' <returns>Devuelve el valor de una columna. En caso de error, o si no hay ningún registro aSql, devuelve Nothing.</returns>
    ''' <remarks>El primer Campo es 0.</remarks>
    Public Function Valor(ByVal aSql As String) As Object
        Return Valor(aSql, 0)
    End Function

    ''' <summary>
    ''' Exceptions are discarded without updating LastError or the audit log.
    ''' </summary>
    Public Sub ExecuteSQLInstruction(ByVal aSql As String)
        Try
            Dim cm As IDbCommand = _Data.Command(aSql)
            If Not InTrans AndAlso cm.Connection.State = ConnectionState.Closed Then cm.Connection.Open()
            cm.ExecuteNonQuery()
            If Not InTrans And Not KeepOpen Then cm.Connection.Dispose()
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Returns rows affected. On error it returns 0 with LastError set. Because LastError is
    ''' cleared first, it tells a failure apart from a statement that changed no rows.
    ''' </summary>
    Public Function ExecuteSql(ByVal aSql As String) As Integer
        Dim cm As IDbCommand = Nothing

        Try
            _LastError = ""
            cm = _Data.Command(aSql)


            ' Inside a transaction the connection was opened by BeginTrans, so opening is only
            ' needed for standalone connections.
            If Not InTrans AndAlso cm.Connection.State = ConnectionState.Closed Then cm.Connection.Open()

            Dim fret As Integer = cm.ExecuteNonQuery

            ' A standalone connection is released after each statement unless KeepOpen is set.
            If Not InTrans And Not KeepOpen Then
                cm.Connection.Dispose()
            End If

            ' The audit type comes from the statement's leading keyword; see _getSqlType.
            If Not _Auditor Is Nothing Then _Auditor.Log(_getSqlType(aSql), aSql)

            Return fret

        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerExecuteSQLError, String.Format(ex.Message.ToString & "" & vbNewLine & "_Function ExecuteSql_ sql={0} ", aSql))
            Return 0
        Finally
            If Not cm Is Nothing AndAlso (Not InTrans And Not KeepOpen) Then
                cm.Connection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ExecuteSql, but failures throw with the SQL text in the message instead of
    ''' returning 0.
    ''' </summary>
    Public Function ExecuteSqlWithError(ByVal aSql As String) As Integer
        Dim cm As IDbCommand = Nothing

        Try
            _LastError = ""
            cm = _Data.Command(aSql)


            If Not InTrans AndAlso cm.Connection.State = ConnectionState.Closed Then cm.Connection.Open()

            Dim fret As Integer = cm.ExecuteNonQuery

            If Not InTrans And Not KeepOpen Then
                cm.Connection.Dispose()
            End If

            If Not _Auditor Is Nothing Then _Auditor.Log(_getSqlType(aSql), aSql)

            Return fret

        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerExecuteSQLError, String.Format(ex.Message.ToString & "" & vbNewLine & "_Function ExecuteSql_ sql={0} ", aSql))
            Throw New Exception(String.Format("ExecuteSql:{0} SQL:{1}", ex.Message, aSql), ex)
        Finally
            If Not cm Is Nothing AndAlso (Not InTrans And Not KeepOpen) Then
                cm.Connection.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs the statements in collection order and stops at the first failure. Earlier statements
    ''' are only undone if the caller wrapped the call in a transaction. fSql keeps the failing
    ''' statement for the log.
    ''' </summary>
    Public Function ExecuteSqlWithError(ByVal aSqlCol As System.Collections.Specialized.StringCollection) As Integer

        Dim fSql As String = ""

        Try

            For Each sql As String In aSqlCol
                fSql = sql
                ExecuteSqlWithError(sql)
            Next
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerExecuteSQLError, String.Format(ex.Message.ToString & "" & vbNewLine & "_Function ExecuteSql_ sql={0} ", fSql))
            Throw New Exception("ExecuteSql:" & ex.Message, ex)
        End Try
    End Function

    ''' <summary>Ejecuta una stored.</summary>
    ''' <param name="aStored">Nombre de la stored.</param>
    ''' <param name="aList">Array con el valor de los parámetros. No hace falta definir un parámetro para el return value.</param>
    ''' <returns>Devuelve True si la stored se ejecuta correctamente y False en caso de error. Los valores de los parámetros de salida se devuelven en aList.</returns>
    Public Function ExecuteStored(ByVal aStored As String, ByVal aList As ArrayList) As Boolean
        ' aList holds values in procedure parameter order, excluding the return value. aList(0)
        ' feeds the first declared parameter.
        Return _execute_stored(aStored, aList)
    End Function

    ''' <summary>Ejecuta una stored.</summary>
    ''' <param name="aStored">Nombre de la stored.</param>
    ''' <param name="aList">Array con el valor de los parámetros. No hace falta definir un valor para el return value.</param>
    ''' <param name="aExists">Resultado de la búsqueda. Verdadero si existe aStored.</param>
    ''' <returns>Devuelve True si la stored se ejecuta correctamente y False en caso de error. Los valores de los parámetros de salida se devuelven en aList.</returns>
    Public Function ExecuteStored(ByVal aStored As String, ByVal aList As ArrayList, ByRef aExists As Boolean) As Boolean
        Return _execute_stored(aStored, aList, aExists)
    End Function

    ''' <summary>Ejecuta una stored.</summary>
    ''' <param name="aStored">Nombre de la stored.</param>
    ''' <param name="aList">Array con el valor de los parámetros. No hace falta definir un valor para el return value.</param>
    ''' <returns>Devuelve el valor de retorno de la Stored o False en caso de error. El resultado se devuelve en aResult y los parámetros de salida en aList.</returns>
    Public Function ExecuteStoredResult(ByVal aStored As String, ByVal aList As ArrayList, ByRef aResult As DataTable) As Boolean
        Return _execute_stored_result(aStored, aList, aResult)
    End Function

    ''' <summary>Trata el mensaje del error.</summary>
    ''' <param name="e">Error que se tratará.</param>
    ''' <returns>Devuelve el mensaje tratado del error.</returns>
    Public Function TrataError(ByVal e As Exception) As String
        Return _Data.TrataError(e)
    End Function

    Public Function CuentaRegistros(ByVal aSql As String) As Integer
        Return _Data.CuentaRegistros(aSql)
    End Function

    Private Sub _conectar()
        Try
            _Data = New DataManager_SQL(_ConnectString)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then
                _Auditor.Log(eAuditType.DataManagerConnectError, String.Format(_LastError & "" & vbNewLine & "_Function _conectar_ _ConnectString", _ConnectString.ToString))
                Throw New Exception("Error conectando. " & _LastError)
            End If
        End Try
    End Sub

    Private Sub _conectar(ByVal aKeepOpen As Boolean, ByVal aInstruccionesSQL As ArrayList)
        Try
            _Data = New DataManager_SQL(_ConnectString, aKeepOpen, aInstruccionesSQL)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then
                _Auditor.Log(eAuditType.DataManagerConnectError, String.Format(_LastError & "" & vbNewLine & "_Function _conectar_ _ConnectString", _ConnectString.ToString))
                Throw New Exception("Error conectando. " & _LastError)
            End If
        End Try
    End Sub

    Private Sub _conectar(ByVal aTimeout As Integer)
        Try
            _Data = New DataManager_SQL(_ConnectString, aTimeout)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then
                _Auditor.Log(eAuditType.DataManagerConnectError, String.Format(_LastError & "" & vbNewLine & "_Function _conectar_ _ConnectString", _ConnectString.ToString))
                Throw New Exception("Error conectando. " & _LastError)
            End If
        End Try
    End Sub

    Private Function _datatable(ByVal aSql As String, ByVal aNombreTabla As String) As DataTable
        Try
            Dim ds As DataSet = _dataset(Nothing, aSql, aNombreTabla)
            If ds Is Nothing Then Return Nothing
            If ds.Tables.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerDatasetError, String.Format(_LastError & "" & vbNewLine & "_Function _datatable sql={0} , NombreTabla={1}", aSql, aNombreTabla))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Used by every DataSet and DataTable overload. Errors are logged and give Nothing instead of
    ''' an exception.
    ''' </summary>
    Private Function _dataset(ByVal aDataSet As DataSet, ByVal aSql As String, ByVal aNombreTabla As String) As DataSet
        Try
            Dim lDataAdapter As DbDataAdapter
            _LastError = ""

            ' An empty statement returns Nothing without touching the database. Under Option
            ' Compare Text, Nothing also equals "".
            If aSql Is Nothing OrElse aSql = "" Then
                _LastError = "SQL en blanco"
                Return Nothing
            End If

            lDataAdapter = Me.DataAdapter(aSql)

            Dim ds As DataSet
            Dim numTablas As Integer
            If aDataSet Is Nothing Then
                ds = New DataSet
            Else
                ds = aDataSet
                numTablas = ds.Tables.Count
            End If

            Dim nombre As String

            If aNombreTabla = "" Then
                ' Default name when none is given: a new dataset gets "Table". A passed dataset
                ' with numTablas tables gets "Table" & (numTablas - 1). For example, with 2 existing
                ' tables it fills "Table1".
                nombre = IIf(numTablas = 0, "Table", "Table" & (numTablas - 1))
            Else
                nombre = aNombreTabla
            End If


            lDataAdapter.Fill(ds, nombre)

            ' Kept in its own Try so a schema failure does not discard rows already filled.
            ' LastError then holds a note even though data is returned.
            Try
                If _FillSchema Then
                    lDataAdapter.FillSchema(ds, SchemaType.Source, nombre)
                End If
            Catch ex2 As Exception
                _LastError = "Dataset cargado sin Esquema"
                If Not _Auditor Is Nothing Then
                    _Auditor.Log(eAuditType.DataManagerDatasetError, String.Format("Tabla cargada sin esquema" & vbNewLine & "_Function _Dataset_ sql={0} , NombreTabla={1} ", aSql, aNombreTabla))
                End If
            End Try

            ' Only reached on success; the catch path does not dispose the adapter.
            If Not lDataAdapter Is Nothing Then
                lDataAdapter.Dispose()
            End If

            Return ds
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerDatasetError, String.Format(ex.Message.ToString & "" & vbNewLine & "_Function _Dataset_ sql={0} , NombreTabla={1} ", aSql, aNombreTabla))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ErrorMessage is Shared. The InfoMessage handler of any connection in the process writes it,
    ''' so it is reset here before execution.
    ''' </summary>
    Private Function _execute_stored(ByVal aStored As String, ByVal aList As ArrayList, Optional ByRef aExists As Boolean = True) As Boolean
        Try
            Dim lCommand As IDbCommand = Stored(aStored, aExists)
            ErrorMessage = Nothing

            If lCommand Is Nothing Then
                _LastError = "_execute_stored. Parametros incorrectos"
                Return False
            End If

            ' A value list longer than the procedure's parameters makes Stored_SetParams fail, and
            ' nothing is executed.
            If Not _Data.Stored_SetParams(lCommand, aList) Then
                Return False
            End If

            ' A message another connection stored since the reset is not this call's.
            Do While ErrorMessage <> Nothing
                ErrorMessage = Nothing
            Loop

            If Not InTrans AndAlso lCommand.Connection.State = ConnectionState.Closed Then lCommand.Connection.Open()
            Dim ret As Integer = lCommand.ExecuteNonQuery
            If Not InTrans And Not KeepOpen Then lCommand.Connection.Dispose()

            ' Errors reported through InfoMessage during execution become LastError; ErrorMessage
            ' is then reset for the next call.
            _LastError = ErrorMessage
            ErrorMessage = Nothing

            'Si el procesamiento es correcto
            If ret > 0 OrElse _LastError = "" Then
                If Not _Auditor Is Nothing Then _Auditor.Log(_getStoredType(aStored), aStored)
                ' Output values are copied back into aList. The result is True only when the
                ' procedure's return value is nonzero.
                Return _Data.Stored_GetParams(lCommand, aList)
            Else
                'Si hay error
                Return False
            End If
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerExecuteStoredError, String.Format(ex.Message.ToString & "" & vbNewLine & "_Function _execute_sored_ astored={0}", aStored))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' aExists is ByVal here, so the existence result never reaches the caller.
    ''' </summary>
    Private Function _execute_stored_result(ByVal aStored As String, ByVal aList As ArrayList, ByRef aResult As DataTable, Optional aExists As Boolean = True) As Boolean
        Try
            Dim lCommand As IDbCommand = Stored(aStored, aExists)
            ErrorMessage = Nothing

            If lCommand Is Nothing Then
                _LastError = "_execute_stored. Parametros incorrectos"
                Return False
            End If

            If Not _Data.Stored_SetParams(lCommand, aList) Then
                Return False
            End If

            ' A message another connection stored since the reset is not this call's.
            Do While ErrorMessage <> Nothing
                ErrorMessage = Nothing
            Loop

            If Not InTrans AndAlso lCommand.Connection.State = ConnectionState.Closed Then lCommand.Connection.Open()
            ' The reader is loaded to the end before output parameters are read, because SqlClient
            ' only fills output values once the results are consumed.
            aResult = _Data.StoredResult(lCommand)


            If Not InTrans And Not KeepOpen Then lCommand.Connection.Dispose()

            _LastError = ErrorMessage
            ErrorMessage = Nothing

            'Si el procesamiento es correcto
            If _LastError = "" Then
                ' Parameters(0) is the return value that DeriveParameters places first. A zero
                ' return only sets LastError; outputs are still copied and the audit still logged.
                If Not CBool(CType(lCommand.Parameters(0), System.Data.SqlClient.SqlParameter).Value) Then
                    _LastError = "La ejecución de la stored devolvió False"
                End If

                If Not _Auditor Is Nothing Then _Auditor.Log(_getStoredType(aStored), aStored)
                _Data.Stored_GetParams(lCommand, aList)

                ' Converted to the Boolean return type: 0 gives False and any other value gives
                ' True.
                Return CType(lCommand.Parameters(0), System.Data.SqlClient.SqlParameter).Value
            Else
                'Si hay error
                Return False
            End If
        Catch ex As Exception
            _LastError = _Data.TrataError(ex)
            If Not _Auditor Is Nothing Then _Auditor.Log(eAuditType.DataManagerExecuteStoredError, String.Format(ex.Message.ToString & "" & vbNewLine & "_Function _execute_sored_ astored={0}", aStored))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Audit type by naming convention on the procedure name's suffix. String.EndsWith is
    ''' case-sensitive regardless of Option Compare, so "_u" is Unknown.
    ''' </summary>
    Private Function _getStoredType(ByVal aStored As String) As eAuditType
        If aStored.EndsWith("_U") Then
            Return eAuditType.DataManagerStoredUpdate
        ElseIf aStored.EndsWith("_I") Then
            Return eAuditType.DataManagerStoredInsert
        ElseIf aStored.EndsWith("_D") Then
            Return eAuditType.DataManagerStoredDelete
        Else
            Return eAuditType.DataManagerStoredUnknown
        End If
    End Function

    ''' <summary>
    ''' Only the first word counts. Leading spaces, comments or a WITH clause give
    ''' DataManagerSqlUnknown.
    ''' </summary>
    Private Function _getSqlType(ByVal aSql As String) As eAuditType
        If aSql.ToLower.StartsWith("delete") Then
            Return eAuditType.DataManagerDelete
        ElseIf aSql.ToLower.StartsWith("insert") Then
            Return eAuditType.DataManagerInsert
        ElseIf aSql.ToLower.StartsWith("update") Then
            Return eAuditType.DataManagerUpdate
        ElseIf aSql.ToLower.StartsWith("select") Then
            Return eAuditType.DataManagerRead
        Else
            Return eAuditType.DataManagerSqlUnknown
        End If
    End Function

    Public Sub New()
    End Sub

End Class

End Namespace
