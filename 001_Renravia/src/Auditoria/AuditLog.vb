' Routes audit messages to the sinks named in an AuditToken: the Windows event log, a text file, a
' SQL Server stored procedure and a mail step. Log first applies two filters, one on the event
' type and one on the user or group, and returns silently if either rejects the message. Each sink
' then runs in its own Try block, so a failure in one does not stop the others. An outer Try
' catches anything left, so Log itself never throws to its caller. The private sink helpers
' rethrow their errors, and Log then discards them.
Imports System.IO
Imports System.Text

Namespace Auditoria
<Serializable()> Public Class AuditLog
   Inherits System.MarshalByRefObject
   ''' <summary>
   ''' Holds the settings for every sink and filter. It is Nothing after the parameterless
   ''' constructor, and then _FilterObjType rejects every message, so Log writes nothing.
   ''' </summary>
   Private _AuditToken As AuditToken

   Public Sub New()
   End Sub

   Public Sub New(aAuditToken As AuditToken)
      _AuditToken = aAuditToken
   End Sub

   Public Sub Log(aAuditType As eAuditType, aAuditMsg As String)
      Try
         ' The order matters. _FilterObjType tests _AuditToken for Nothing, but _FilterUserGroup
         ' dereferences it without a check, so the type filter must run first.
         If _FilterObjType(aAuditType) = False Then Exit Sub 'Si el evento no coincide con ningun Filtro se sale
         If _FilterUserGroup() = False Then Exit Sub 'Si el EventLog no coincide con el Filtro deUsuarioGrupo se sale

         With _AuditToken
            Try 'EventLog
               If .LogToLogOn Then
                  ' LogEventLogType is passed as the event source name, and _LogType chooses Error
                  ' or Information as the entry type.
                  LogToEventLog(.LogEventLogType, _Header(aAuditType, aAuditMsg), _LogType(aAuditType))
               End If
            Catch
            End Try
            Try 'File
               ' A sink's settings object may be Nothing, and that sink is then skipped, like one
               ' whose on flag is False.
               If Not .LogToFile Is Nothing Then
                  If .LogToFile.LogToFileOn Then
                     _LogToFile(_Header(aAuditType, aAuditMsg))
                  End If
               End If
            Catch
            End Try
            Try 'Base de Datos
               If Not .LogToDB Is Nothing Then
                  If .LogToDB.LogToDBOn Then
                     ' The database sink gets the raw message instead of _Header's text, because
                     ' the audit type goes into its own parameter.
                     _LogToDB(aAuditType, aAuditMsg)
                  End If
               End If
            Catch
            End Try
            Try 'Mail
               If Not .LogToMail Is Nothing Then
                  If .LogToMail.LogToMailOn Then
                     _LogToMail(_Header(aAuditType, aAuditMsg))
                  End If
               End If
            Catch
            End Try
         End With
      Catch
      End Try

   End Sub
   ''' <summary>
   ''' With no Filter every type passes, ProcessRun included, because the empty check returns before
   ''' the Select. With a Filter, which is pipe-separated and compared in lower case, the three
   ''' read/execute error types pass only if their enum name is listed, ProcessRun is always
   ''' rejected, and all other types pass whatever the list says. For example, Filter
   ''' "DataManagerReadError|X" admits DataManagerReadError but rejects DataManagerExecuteSQLError.
   ''' </summary>
   Private Function _FilterObjType(aAuditType As eAuditType) As Boolean
      If _AuditToken Is Nothing Then Return False
      If _AuditToken.Filter Is Nothing OrElse _AuditToken.Filter = "" Then Return True
      Dim vFiltrosLog() = _AuditToken.Filter.ToLower.Split("|"c)

      Select Case aAuditType
         Case eAuditType.DataManagerExecuteSQLError, eAuditType.DataManagerReadError, eAuditType.DataManagerExecuteStoredError  'Los errores los tratamos de forma especial
            If Array.IndexOf(vFiltrosLog, aAuditType.ToString.ToLower) >= 0 Then Return True Else Return False
         Case eAuditType.ProcessRun
            Return False
         Case Else
            Return True
      End Select

   End Function
   ''' <summary>
   ''' With no UserFilter every message passes. Otherwise the lowercased, pipe-separated list must
   ''' contain LogUser or LogGroup exactly, also lowercased, with no trimming. For example,
   ''' "Admins|Ventas" admits group "ADMINS" but not " ventas". If LogUser or LogGroup is Nothing,
   ''' ToLower throws and Log's outer Catch drops the message.
   ''' </summary>
   Private Function _FilterUserGroup() As Boolean
      If _AuditToken.UserFilter Is Nothing OrElse _AuditToken.UserFilter = "" Then Return True

      Dim vFiltrosLog() = _AuditToken.UserFilter.ToLower.Split("|"c)

      'Comprobamos que el grupo o usuario este en el filtro
      If Array.IndexOf(vFiltrosLog, _AuditToken.LogUser.ToLower) >= 0 OrElse Array.IndexOf(vFiltrosLog, _AuditToken.LogGroup.ToLower) >= 0 Then
         Return True
      Else
         Return False
      End If

   End Function
   ''' <summary>
   ''' Maps the ten error types listed here to EventLogEntryType.Error and every other type,
   ''' CatchedError included, to Information. Only the event log sink uses it.
   ''' </summary>
   Private Function _LogType(aAudittype As eAuditType) As System.Diagnostics.EventLogEntryType
      Select Case aAudittype
         Case eAuditType.ProcessError, eAuditType.DataManagerReadError, eAuditType.DataManagerReaderError, eAuditType.DataManagerConnectError, _
              eAuditType.DataManagerStoredError, eAuditType.DataManagerCommandError, eAuditType.DataManagerDatasetError, _
              eAuditType.DataManagerDataAdapterError, eAuditType.DataManagerExecuteSQLError, eAuditType.DataManagerExecuteStoredError
            Return EventLogEntryType.Error
         Case Else
            Return EventLogEntryType.Information
      End Select
   End Function
   ''' <summary>
   ''' Prefixes the message with the user in parentheses and a label for the type. For example, user
   ''' "u1", DataManagerRead and "x" give "(u1) DataManager Read : x". A type with no case here,
   ''' such as ProcessError, returns just "Error", without the message text.
   ''' </summary>
   Private Function _Header(aAuditType As eAuditType, msg As String) As String
      Select Case aAuditType
         Case eAuditType.DataManagerDelete
            Return String.Format("({0}) DataManager Delete : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerInsert
            Return String.Format("({0}) DataManager Isert : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerRead
            Return String.Format("({0}) DataManager Read : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerUpdate
            Return String.Format("({0}) DataManager Update : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerSqlUnknown
            Return String.Format("({0}) DataManager Execute : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.EntityProcessDelete
            Return String.Format("({0}) Entity Process Delete : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.EntityProcessInsert
            Return String.Format("({0}) Entity Process Isert : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.EntityProcessUpdate
            Return String.Format("({0}) Entity Process Update : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerStoredDelete
            Return String.Format("({0}) DataManager Stored Delete : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerStoredInsert
            Return String.Format("({0}) DataManager Stored Isert : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerStoredUpdate
            Return String.Format("({0}) DataManager Stored Update : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerStoredRead
            Return String.Format("({0}) DataManager Stored Read : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.EntityDelete
            Return String.Format("({0}) Entyty  Delete : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.EntityInsert
            Return String.Format("({0}) Entity Isert : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.EntityUpdate
            Return String.Format("({0}) Entity Update : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.ProcessRun
            Return String.Format("({0}) Process Run : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerReadError
            Return String.Format("({0}) Error DataManager Read : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerExecuteSQLError
            Return String.Format("({0}) Error DataManager ExecuteSQL : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerExecuteStoredError
            Return String.Format("({0}) Error DataManager ExecuteStored : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerConnectError
            Return String.Format("({0}) Error Conectando : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerStoredError
            Return String.Format("({0}) Error DataManager Stored : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerReaderError
            Return String.Format("({0}) Error DataManager Reader : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerCommandError
            Return String.Format("({0}) Error DataManager Command : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerDatasetError
            Return String.Format("({0}) Error DataManager Dataset : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.DataManagerDataAdapterError
            Return String.Format("({0}) Error DataManager DataAdapter : {1}", _AuditToken.LogUser, msg)
         Case eAuditType.CatchedError
            Return String.Format("({0}) Catched Error : {1}", _AuditToken.LogUser, msg)
         Case Else
            Return "Error"
      End Select
   End Function
   ''' <summary>
   ''' Uses pstrEventLogName as the event source and registers it under the Application log when it
   ''' does not exist. If checking or registering the source throws, it falls back to the source
   ''' name "Application" so the entry can still be written. A failure in WriteEntry propagates to
   ''' the caller.
   ''' </summary>
   Public Sub LogToEventLog(pstrEventLogName As String, aMsg As String, Optional elogType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)

      Try
         If EventLog.SourceExists(pstrEventLogName) = False Then
            EventLog.CreateEventSource(pstrEventLogName, "Application")
         End If

      Catch ex As Exception
         pstrEventLogName = "Application"
      End Try
      Try
         EventLog.WriteEntry(pstrEventLogName, aMsg, elogType)
      Catch ex As Exception
         Throw ex
      End Try

   End Sub
   ''' <summary>
   ''' Opens a new connection for each entry and passes pAuditEntry the user, the current local
   ''' time, the type and the message.
   ''' </summary>
   Private Sub _LogToDB(aAuditType As eAuditType, aMsg As String)
      ' Only DbType SQL (0) writes, through the pAuditEntry stored procedure. Any other value
      ' writes nothing.
      If _AuditToken.LogToDB.DbType = Datos.eDBType.SQL Then
         Dim vStrConx As String = _AuditToken.LogToDB.DBConstr
         Dim vConx As SqlClient.SqlConnection = New SqlClient.SqlConnection(vStrConx)
         Dim cmdInsert As New SqlClient.SqlCommand("pAuditEntry", vConx)

         cmdInsert.CommandType = CommandType.StoredProcedure
         cmdInsert.Parameters.Add("@Usuario", SqlDbType.VarChar, 50).Value = _AuditToken.LogUser
         cmdInsert.Parameters.Add("@Fecha", SqlDbType.DateTime, 8).Value = Now
         ' Convert.ChangeType on an enum yields the member's name, for example "DataManagerRead",
         ' so @Tipo stores names rather than numbers.
         cmdInsert.Parameters.Add("@Tipo", SqlDbType.VarChar, 50).Value = Convert.ChangeType(aAuditType, TypeCode.String)
         cmdInsert.Parameters.Add("@Mensaje", SqlDbType.VarChar, 500).Value = aMsg

         Try
            cmdInsert.Connection.Open()
            Dim ID As Integer = CInt(cmdInsert.ExecuteScalar())
         Catch ex As Exception
            Throw ex
         End Try
         cmdInsert.Connection.Close()

      End If

   End Sub
   ''' <summary>
   ''' Opens LogFilename in append mode, creating it if missing, and writes one line per call
   ''' prefixed with the local time, for example "&lt;Now&gt;: (u1) DataManager Read : x".
   ''' </summary>
   Private Sub _LogToFile(aMsg As String)
      Try
         Dim objWriter As New StreamWriter(_AuditToken.LogToFile.LogFilename, True)
         objWriter.Write(Now & ": " & aMsg & vbNewLine)
         objWriter.Close()
      Catch ex As Exception
         Throw ex
      End Try
   End Sub
   Private Sub _LogToMail(aMsg As String)
      Dim vSB As New StringBuilder

      Try
         Throw New Exception("AuditLog._LogToMail: Metodo no soportado")
      Catch ex As Exception
         Throw ex
      End Try

   End Sub

End Class
End Namespace
