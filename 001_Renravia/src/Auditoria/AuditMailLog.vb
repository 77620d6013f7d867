' Holds the mail sink's settings: LogToMailOn gates the mail step in AuditLog.Log, and
' LogeMailReceiver keeps a receiver address as given.
Namespace Auditoria
<Serializable()> Public Class AuditMailLog
   Inherits System.MarshalByRefObject

   Public LogToMailOn As Boolean
   Public LogeMailReceiver As String

   Public Sub New()
   End Sub
   Public Sub New(ByVal aLogToMailOn As Boolean, ByVal aLogMailReceiver As String)
      LogToMailOn = aLogToMailOn
      LogeMailReceiver = aLogMailReceiver
   End Sub
End Class
End Namespace
