' Carries the database audit settings that AuditLog._LogToDB reads: an on switch, a connection
' string and a database type code.
Namespace Auditoria
<Serializable()> Public Class AuditDBLog
   Inherits System.MarshalByRefObject

   Public LogToDBOn As Boolean
   Public DBConstr As String
   ''' <summary>
   ''' Compared with Datos.eDBType.SQL in AuditLog._LogToDB; any other value makes the database sink
   ''' write nothing.
   ''' </summary>
   Public DbType As Integer
   Public Sub New()
   End Sub
   Public Sub New( _
                  ByVal aLogToDBOn As Boolean, _
                  ByVal aDBConstr As String, _
                  ByVal aDbtype As Integer)
      LogToDBOn = aLogToDBOn
      DBConstr = aDBConstr
      DbType = aDbtype
   End Sub
End Class
End Namespace
