Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Microsoft.SqlServer.Dac.Deployment
Imports Microsoft.SqlServer.Dac.Extensions
Imports System.IO
Imports Renravia.Auditoria

Partial Public Class Actualizador

   Public Delegate Sub EstadoProcesoEventHandler(aMensaje As String, aPorcentaje As Integer)
   Public Delegate Sub IniciaPasoEventHandler(aPaso As ePasosActualizador)
   Public Delegate Sub NuevoMensajeEventHandler(aMensaje As Mensaje)
   Public Delegate Sub TerminaPasoEventHandler(aPaso As ePasosActualizador, aEstado As eTiposMensajesActualizador)

   ''' <summary>
   ''' Runs the whole script file on the customer database over one connection. Server warnings and
   ''' errors become progress messages rather than stopping the run. aHotfixTargetTimeout is in
   ''' seconds, so the default 600 allows ten minutes.
   ''' </summary>
   Public Sub AplicarHotfix(aFicheroHotfix As String, Optional aHotfixTargetTimeout As Integer = 600)
      Try
         ' A missing file name lands in the Catch below, like any other failure, so it follows the
         ' console or message box rule.
         If aFicheroHotfix Is Nothing Then
            Throw New Exception("Actualizador.AplicarHotfix: No se seleccionó fichero de Hotfix para aplicar.")
         End If

         Using vConexion As New SqlConnection(pCnCliente.ConnectString)
            ' The handler and the flag must be set before the script runs, or server messages
            ' raised during execution are lost.
            AddHandler vConexion.InfoMessage, AddressOf OnInfoMessage
            ' With this flag, user errors from the server reach OnInfoMessage instead of throwing
            ' an exception, so they are recorded as eError messages.
            vConexion.FireInfoMessageEventOnUserErrors = True

            Dim vScript As String = File.ReadAllText(aFicheroHotfix)

            Dim svrConnection As New ServerConnection(vConexion)
            Dim server As New Server(svrConnection)
            'https://docs.microsoft.com/es-es/sql/relational-databases/scripting/execute-transact-sql-scripts-using-smo?view=sql-server-2017
            'Since the SQL Server Management Objects (SMO) scripting object model can serialize an object model to a script, the same technique can apply scripts in a file to a database. You do this by using the ExecuteNonQuery method of a ServerConnection object.

            server.ConnectionContext.StatementTimeout = aHotfixTargetTimeout
            ' The SMO ServerConnection accepts GO batch separators, which a plain SqlCommand does
            ' not.
            server.ConnectionContext.ExecuteNonQuery(vScript)
            RemoveHandler vConexion.InfoMessage, AddressOf OnInfoMessage
         End Using

      Catch ex As Exception
         pResult = False
         ' In console mode the full exception text goes to the caller and no dialog is shown.
         If pModoConsola = True Then Throw New Exception("Actualizador.AplicarHotfix:" + ex.ToString())
         MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Actualizador.AplicarHotfix")
      End Try
   End Sub

   Private Sub OnInfoMessage(ByVal sender As Object, ByVal args As SqlInfoMessageEventArgs)
      For Each vError As SqlError In args.Errors
         ' Any nonzero severity counts as an error; only severity 0 is a warning.
         Dim vTipo As eTiposMensajesActualizador = If(vError.Class <> 0, eTiposMensajesActualizador.eError, eTiposMensajesActualizador.eAviso)
         ' Example: Class 16, Number 50000, State 1 gives "(16-50000-1) : " followed by the server
         ' text.
         AñadeMensaje(New Mensaje(vTipo, ePasosActualizador.ActualizacionDatos, "Hotfix", String.Format("({0}-{1}-{2}) : {3}", vError.Class, vError.Number, vError.State, vError.Message), "Hotfix"))
      Next
   End Sub

End Class
