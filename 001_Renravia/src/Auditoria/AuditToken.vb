' Bundles every setting AuditLog uses: the per-sink settings objects, the user and group matched
' by _FilterUserGroup, the pipe-separated Filter and UserFilter lists, and the event source name.
' The full constructor copies its arguments and substitutes "Renravia.Net" for a missing source
' name. The parameterless constructor leaves every field at its default.
Namespace Auditoria
<Serializable()> Public Class AuditToken
   Inherits System.MarshalByRefObject
   Public LogToFile As AuditFileLog
   Public LogToLogOn As Boolean
   Public LogToDB As AuditDBLog
   Public LogToMail As AuditMailLog
   Public LogUser As String
   Public LogGroup As String
   ''' <summary>
   ''' AuditLog passes this value to LogToEventLog as the event source name, not as an entry type.
   ''' </summary>
   Public LogEventLogType As String
   Public DataManagerLogOn As Boolean
   Public EntityLogOn As Boolean
   Public ProcessLogOn As Boolean
   Public Filter As String
   Public UserFilter As String
   Public DMErrorLogOn As Boolean
   Public FormLoadLogOn As Boolean

   ''' <summary>
   ''' This constructor leaves LogEventLogType as Nothing, skipping the "Renravia.Net" default.
   ''' </summary>
   Public Sub New()
   End Sub

   Public Sub New(ByVal aLogToFile As AuditFileLog, _
                  ByVal aLogToLogOn As Boolean, _
                  ByVal aLogToDB As AuditDBLog, _
                  ByVal aLogToMail As AuditMailLog, _
                  ByVal aLogUser As String, _
                  ByVal aLogGroup As String, _
                  ByVal aDataManagerLogOn As Boolean, _
                  ByVal aEntityLogOn As Boolean, _
                  ByVal aProcessLogOn As Boolean, _
                  ByVal aFilter As String, _
                  ByVal aUserFilter As String, _
                  ByVal aDMErrorLogOn As Boolean, _
                  ByVal aLogEventLogType As String, _
                  ByVal aFormLoadLogOn As Boolean)
      LogToFile = aLogToFile
      LogToLogOn = aLogToLogOn
      LogToDB = aLogToDB
      LogToMail = aLogToMail
      LogUser = aLogUser
      LogGroup = aLogGroup
      UserFilter = aUserFilter

      ' In Visual Basic, comparing Nothing with "" is True, so a Nothing argument already gets the
      ' default on the first test. Or evaluates both sides, and the Is Nothing test changes no
      ' outcome.
      If aLogEventLogType = "" Or aLogEventLogType Is Nothing Then
         LogEventLogType = "Renravia.Net"
      Else
         LogEventLogType = aLogEventLogType
      End If

      DataManagerLogOn = aDataManagerLogOn
      EntityLogOn = aEntityLogOn
      ProcessLogOn = aProcessLogOn
      DMErrorLogOn = aDMErrorLogOn
      FormLoadLogOn = aFormLoadLogOn
      Filter = aFilter

   End Sub
End Class
End Namespace
