' Defines the Integer-backed kinds of audited event, numbered without gaps from 0 to 27; every
' member has an explicit value, so any code that casts or compares these Integers depends on those
' exact numbers.
Namespace Auditoria

  Public Enum eAuditType As Integer
    DataManagerStoredRead = 0
    DataManagerStoredUpdate = 1
    DataManagerStoredInsert = 2
    DataManagerStoredDelete = 3
    DataManagerRead = 4
    DataManagerUpdate = 5
    DataManagerInsert = 6
    DataManagerDelete = 7
    EntityProcessUpdate = 8
    EntityProcessInsert = 9
    EntityProcessDelete = 10
    EntityUpdate = 11
    EntityInsert = 12
    EntityDelete = 13
    ProcessRun = 14
    ''' <summary>
    ''' Values from 15 on sit after ProcessRun instead of beside their data-manager peers, so
    ''' grouping by name does not follow numeric order.
    ''' </summary>
    DataManagerStoredUnknown = 15
    DataManagerSqlUnknown = 16
    DataManagerExecuteStoredError = 17
    DataManagerExecuteSQLError = 18
    DataManagerReadError = 19
    DataManagerConnectError = 20
    DataManagerDatasetError = 21
    DataManagerCommandError = 22
    DataManagerStoredError = 23
    DataManagerReaderError = 24
    DataManagerDataAdapterError = 25
    CatchedError = 26
    ProcessError = 27
  End Enum

End Namespace
