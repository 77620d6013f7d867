' Declares the contract for database access: connections, commands, readers, adapters, stored
' procedures with their parameter lists, transactions and error text, beside an enum of database
' kinds.
Namespace Datos

  ''' <summary>
  ''' Friend, so only code inside this assembly can use or implement this contract.
  ''' </summary>
  Friend Interface IData
    Function Connection(Optional aOpen As Boolean = False) As IDbConnection
    Function canConnect() As Boolean
    Function DataAdapter(aSql As String) As Common.DbDataAdapter
    Function DataReader(aSql As String) As IDataReader
    ''' <summary>
    ''' This overload takes a CommandBehavior, which the other overload cannot be given.
    ''' </summary>
    Function DataReader(aSql As String, aBehavior As CommandBehavior) As IDataReader
    Function XmlReader(aSql As String) As System.Xml.XmlReader
    Function Command(aSql As String) As IDbCommand
    ''' <summary>
    ''' aExists is ByRef, so an implementation can report back whether the procedure was found; if
    ''' the caller omits it, the default is True.
    ''' </summary>
    Function Stored(aStored As String, Optional ByRef aExists As Boolean = True) As IDbCommand
    ''' <summary>
    ''' Parameter lists are untyped ArrayLists, so item types are not checked at compile time.
    ''' </summary>
    Function Stored_GetParams(aCommand As IDbCommand, aList As ArrayList) As Boolean
    Function Stored_SetParams(aCommand As IDbCommand, aList As ArrayList) As Boolean
    ReadOnly Property Trans As IDbTransaction
    ReadOnly Property InTrans As Boolean
    Property KeepOpen As Boolean
    Property Timeout As Integer
    Property InstruccionesSQL As ArrayList
    Sub BeginTrans()
    Sub RollbackTrans()
    Sub CommitTrans()
    Sub CloseConn()
    Function TrataError(e As Exception) As String
    Function ChangePass(cnstring As String, newpass As String) As Boolean
    Function StoredResult(aCommand As IDbCommand) As DataTable
    Function CuentaRegistros(aSql As String) As Integer
  End Interface

  ''' <summary>
  ''' Explicit values, starting at SQL = 0, the default for an unset variable.
  ''' </summary>
  Public Enum eDBType As Integer
    SQL = 0
    ACCESS = 1
    OLEDB = 2
    XML = 3
  End Enum

End Namespace
