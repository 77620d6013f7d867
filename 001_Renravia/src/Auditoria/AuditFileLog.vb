' Carries the file audit settings: AuditLog appends a timestamped line to LogFilename only when
' LogToFileOn is True.
Namespace Auditoria
<Serializable()> Public Class AuditFileLog
   Inherits System.MarshalByRefObject

   Public LogToFileOn As Boolean
   Public LogFilename As String
   Public Sub New()
   End Sub
   Public Sub New(ByVal aLogTofileOn As Boolean, ByVal aLogFileName As String)
      LogToFileOn = aLogTofileOn
      LogFilename = aLogFileName
   End Sub
End Class
End Namespace
