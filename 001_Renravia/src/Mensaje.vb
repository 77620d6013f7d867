''' <summary>
''' Holds one updater message: its severity, the step it came from, the affected object, the text
''' and the related script. Actualizador.OnInfoMessage fills it with "Hotfix" in both Objeto and
''' Script.
''' </summary>
Public Class Mensaje
   Public Tipo As eTiposMensajesActualizador
   Public Paso As ePasosActualizador
   Public Objeto As String
   Public MENSAJE As String
   Public Script As String

   Public Sub New(aTipo As eTiposMensajesActualizador, aPaso As ePasosActualizador, aObjeto As String, aMensaje As String, aScript As String)
      Tipo = aTipo
      Paso = aPaso
      Objeto = aObjeto
      MENSAJE = aMensaje
      Script = aScript
   End Sub

End Class
