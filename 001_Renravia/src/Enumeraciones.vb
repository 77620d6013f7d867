''' <summary>
''' Declares the program's shared enums: the execution modes; compatibility levels whose values are
''' SQL Server's own level numbers (90 for 2005 up to 150 for 2019); the ten updater steps, numbered
''' 1 to 10 in order; and message severities from 1 to 3. eModoNoEstablecido = 0 is what an
''' unassigned mode variable holds.
''' </summary>
Public Enum eModoEjecucion As Integer
  eModoNoEstablecido = 0
  eModoGeneracionVacia = 1
  eModoCliente = 2
  eModoActualizar = 3
  eModoCrear = 4
  eModoDacPac = 5
  eModoHotFix = 6
  eModoProcesosPersonalizados = 7
  eModoAplicarHotfix = 8
End Enum

Public Enum eNivelCompatibilidad As Integer
  eSqlServer2005 = 90
  eSqlServer2008 = 100
  eSqlServer2012 = 110
  eSqlServer2014 = 120
  eSqlServer2016 = 130
  eSqlServer2017 = 140
  eSqlServer2019 = 150
End Enum

Public Enum ePasosActualizador As Integer
  ComprobacionesPrevias = 1
  GeneracionScriptsCliente = 2
  EjecucionScriptsPrevios = 3
  ActualizacionEstructura = 4
  EjecucionScriptsPosteriores = 5
  RestauracionScriptsCliente = 6
  EjecucionScriptsFinales = 7
  Recompilacion = 8
  ComparacionDatos = 9
  ActualizacionDatos = 10
End Enum

Public Enum eTiposMensajesActualizador As Integer
  eInformacion = 1
  eAviso = 2
  eError = 3
End Enum
