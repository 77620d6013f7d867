''' <summary>
''' Holds one Boolean switch per updater stage, from the prior checks through the data update. Every
''' switch starts False, and this class neither sets nor checks any of them.
''' </summary>
Public Class ActualizadorOpciones
   Public ComprobacionesPrevias As Boolean
   Public GeneracionScriptsCliente As Boolean
   Public EjecucionScriptsPrevios As Boolean
   Public ActualizacionEstructura As Boolean
   Public EjecucionScriptsPosteriores As Boolean
   Public RestauracionScriptsCliente As Boolean
   Public EjecucionScriptsFinales As Boolean
   Public Recompilacion As Boolean
   Public ComparacionDatos As Boolean
   Public ActualizacionDatos As Boolean
End Class
