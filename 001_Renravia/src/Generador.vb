Imports System.Collections.Specialized
Imports Microsoft.Data.SqlClient
Imports Util = Renravia.Utilidades.Util
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports Microsoft.SqlServer.Management.Smo

Public Class Generador
  Dim pDtJMO As DataTable = Nothing
  Shared pTablas As DataTable
  Private pColScriptsTablasFK As Dictionary(Of String, StringCollection) = New Dictionary(Of String, StringCollection)(StringComparer.CurrentCultureIgnoreCase)
  Public ComprobacionesOk As Boolean
  Public ComparacionesOk As Boolean
  Public Event Estado(ByVal aMensaje As String, ByVal aProgreso As Integer)
  Shared pLocker As Object = New Object
  Private pErrorHilos As Exception = Nothing

  ''' <summary>
  ''' Rows go to a caller-supplied table that must have a "Mensaje" column. When no table is passed,
  ''' the message is dropped.
  ''' </summary>
  Private Sub AgregaError(ByVal aDtError As DataTable, ByVal aMensaje As String)
    Try
      If aDtError IsNot Nothing Then
        Dim vDr As DataRow = aDtError.NewRow

        vDr("Mensaje") = aMensaje
        aDtError.Rows.Add(vDr)
      End If


    Catch ex As Exception
      Throw New Exception("Generador.AgregaError:" & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Needs ComprobacionesGenerar and then CompararScripts to have succeeded. In console mode an
  ''' error is written to stderr, exitCode is set to 1 and False is returned. With aVerbose it is
  ''' shown in a box; otherwise it is rethrown with a prefix.
  ''' </summary>
  Public Function GenerarVersion(Optional ByVal aVerbose As Boolean = True, Optional ByVal aDtErrores As DataTable = Nothing, Optional ByVal aVersion As String = Nothing) As Boolean
    Dim vRet As Boolean

    Try
      Dim vError As String = ""
      Dim vDt As DataTable

      If ComprobacionesOk = False Then
        Throw New Exception("Comprobaciones no efectuadas")
      End If

      If ComparacionesOk = False Then
        Throw New Exception("Comparaciones erroneas")
      End If

      vDt = Nothing
      If gActualizador.EsIC() Then
        Dim vVersion As String = "NULL"
        ' An empty or missing version is passed as the SQL literal NULL. Any other version is
        ' quoted through Util.SQLString.
        If aVersion IsNot Nothing AndAlso aVersion.Length > 0 Then
          vVersion = Util.SQLString(aVersion)
        End If

        vDt = gCnVacia.DataTable("EXEC zActualizador_ComprobarGenerarVersion 0,1," & vVersion)

      Else
        vDt = gCnVacia.DataTable("EXEC zActualizador_ComprobarGenerarVersion 0,1")

      End If

      ' A non-empty LastError aborts before any returned rows are read.
      If (gCnVacia.LastError IsNot Nothing) AndAlso (gCnVacia.LastError.Length > 0) Then
        AgregaError(aDtErrores, gCnVacia.LastError)

        Throw New Exception(gCnVacia.LastError)
      End If

      ' Every row the procedure returns is an error message. One row is enough to fail.
      If (vDt IsNot Nothing) AndAlso (vDt.Rows.Count > 0) Then
        For Each vDr As DataRow In vDt.Rows
          vError &= vbCrLf & vDr("Mensaje").ToString()
          AgregaError(aDtErrores, vDr("Mensaje").ToString())
        Next

        Throw New Exception(vError)
      End If

      ' Clearing both flags means the next generation needs a new ComprobacionesGenerar and
      ' CompararScripts pass first, each run again after this one.
      ComprobacionesOk = False 'Volvemos a obligar a efectuar comprobaciones para evitar update pedidos fuera de orden
      ComparacionesOk = False
      vRet = True
    Catch ex As Exception
      If gModoConsola Then
        Console.Error.WriteLine(ex.Message)
        exitCode = eExitCodes.eError
      Else
        If aVerbose Then
          MsgBox("Generador.GenerarVersion:" & ex.Message)
        Else
          Throw New Exception("Generador.GenerarVersion:" & ex.Message)
        End If
      End If
    End Try

    Return vRet

  End Function

  ''' <summary>
  ''' Runs the database's own checks and loads pDtJMO, which holds the stored scripts (xtype, Name,
  ''' Script, Orden) that CompararScripts compares against.
  ''' </summary>
  Public Function ComprobacionesGenerar(Optional ByVal aVerbose As Boolean = True, Optional ByVal aDtErrores As DataTable = Nothing) As Boolean
    Dim vRet As Boolean

    Try
      Dim vDt As DataTable
      Dim vError As String

      ' Reset first so that any failure leaves ComprobacionesOk False and pDtJMO Nothing.
      ' CompararScripts then refuses to run.
      ComprobacionesOk = False
      pDtJMO = Nothing

      vDt = Nothing
      vError = ""
      RaiseEvent Estado("Llamando zActualizador_ComprobarGenerarVersion", 0)

      ' Same procedure as in GenerarVersion but with the first two arguments swapped.
      vDt = gCnVacia.DataTable("EXEC zActualizador_ComprobarGenerarVersion 1,0")

      If (gCnVacia.LastError IsNot Nothing) AndAlso (gCnVacia.LastError.Length > 0) Then
        AgregaError(aDtErrores, gCnVacia.LastError)

        Throw New Exception(gCnVacia.LastError)
      End If

      If (vDt IsNot Nothing) AndAlso (vDt.Rows.Count > 0) Then
        For Each vDr As DataRow In vDt.Rows
          vError &= vbCrLf & vDr("Mensaje").ToString()
          AgregaError(aDtErrores, vDr("Mensaje").ToString())
        Next

        Throw New Exception(vError)
      End If

      'La obtencion del JMO destino tiene que ser aparte,
      'ya que el exec anterior debe crear los objetos
      'que que no se encuentren en la base de datos origen
      RaiseEvent Estado("Obteniendo ##Actualizador_Generar", 0)
      pDtJMO = gCnVacia.DataTable("SELECT * FROM ##Actualizador_Generar")


      If (gActualizador.EsIC()) Then
        ' Both sides of the comparison are the same server and database from settings.
        Dim vComparador As New Comparador(My.Settings.Servidor, My.Settings.BBDDVacia, My.Settings.Usuario, My.Settings.Contraseña, Comparador.eTipoTablasComparar.eTipoTablasActual, My.Settings.Servidor, My.Settings.BBDDVacia, My.Settings.Usuario, My.Settings.Contraseña, Comparador.eTipoTablasComparar.eTipoTablasActual, My.Settings.ConexionWindows)

        AddHandler vComparador.Estado, AddressOf ComparadorCambiaEstado
        vComparador.Compara(vError)
        RemoveHandler vComparador.Estado, AddressOf ComparadorCambiaEstado

        If vError <> "" Then
          AgregaError(aDtErrores, vError)
          Throw New Exception("Error de datos en base de datos vacia:" & vbCrLf & vError)
        ElseIf vComparador.Diferencias IsNot Nothing Then
          If vComparador.Diferencias.Tables("Diferencias").Rows.Count > 0 Then
            For Each vDr As DataRow In vComparador.Diferencias.Tables("Diferencias").Rows
              vError = "Error comparacion IC (" & vDr("Tabla").ToString & "," & vDr("Campo").ToString & "," & vDr("ClaveOrigen").ToString & "," & vDr("ClaveDestino").ToString & "," & vDr("TipoDiferencia").ToString & ")"
              ' In console mode differences go only to stderr, not to aDtErrores.
              If gModoConsola Then
                Console.Error.WriteLine(vError)
              Else
                AgregaError(aDtErrores, vError)
              End If
            Next

            ' All differences are listed before this single exception.
            Throw New Exception("Se encontraron errores de datos en la base de datos vacia. Efectue una comparación para obtenerlos.")

          End If
        End If

      End If

      ComprobacionesOk = True
      vRet = True
    Catch ex As Exception
      If gModoConsola Then
        Console.Error.WriteLine(ex.Message)
        exitCode = eExitCodes.eError
      Else
        If aVerbose Then
          MsgBox("Generador.ComprobacionesGenerar:" & ex.Message)
        Else
          Throw New Exception("Generador.ComprobacionesGenerar:" & ex.Message)
        End If
      End If
    End Try

    Return vRet

  End Function

  Private Sub ComparadorCambiaEstado(aEstado As String, aProgreso As Integer)
    RaiseEvent Estado("ComparadorIC:" & aEstado, aProgreso)
  End Sub

  ''' <summary>
  ''' Compares SMO-generated scripts for defaults, user-defined types, tables and foreign keys with
  ''' the scripts stored in pDtJMO. ComparacionesOk becomes True only when none differ.
  ''' </summary>
  Public Function CompararScripts(Optional ByVal aVerbose As Boolean = True, Optional ByVal aDtErrores As DataTable = Nothing) As Boolean
    Dim vRet As Boolean
    Dim vMensaje As String = ""
    Dim vSMO As ServerConnection
    Dim vSmoServer As Server
    Dim vSmoDb As Database

    Try
      'Para conseguir mas velocidad en SMO nos conectamos sin pasar por el Generador
      ComparacionesOk = False

      RaiseEvent Estado("Obteniendo conexion SMO", 0)
      vSMO = New ServerConnection(New SqlConnection(gCnVacia.ConnectString))
      RaiseEvent Estado("ServerConnection location:" & vSMO.GetType().Assembly.Location, 0)
      vSmoServer = New Server(vSMO)
      RaiseEvent Estado("Obteniendo base de datos SMO", 0)
      RaiseEvent Estado("Server location:" & vSmoServer.GetType().Assembly.Location, 0)

      'Manera de forzar la carga de TODOS los objetos en el servidor SQL 
      'de la base, cuando estaban en la base maestra
      vSmoServer.SetDefaultInitFields(True)

      vSmoDb = New Database(vSmoServer, My.Settings.BBDDVacia)
      RaiseEvent Estado("Precargando objetos SMO", 0)
      RaiseEvent Estado("Database location:" & vSmoDb.GetType().Assembly.Location, 0)
      vSmoDb.PrefetchObjects()
      RaiseEvent Estado("Fin precargado objetos SMO", 0)

      Dim vNumObjeto As Integer = 0
      ' pDtJMO is Nothing until ComprobacionesGenerar has succeeded.
      If pDtJMO Is Nothing Then
        Throw New Exception("No se encontró tabla temporal para generar la base de datos")
      End If

      vMensaje = ""

      'Ticket 29786
      RaiseEvent Estado("Generando Scripts Defaults...", 0)
      'Re-cargamos toda la coleccion de objetos
      vSmoDb.Defaults.Refresh()
      '### Fin ticket 29786
      Dim vDvSrv As New DataView(pDtJMO, "xtype = 'D'", "Orden", DataViewRowState.CurrentRows)

      Dim vScr As New Scripter(vSmoServer)
      vScr.PrefetchObjects = True
      vScr.Options.Bindings = True
      vScr.Options.Default = True

      vNumObjeto = 0
      For Each vDrv As DataRowView In vDvSrv
        ' The progress value for row 3 of 12 is 3*100/12 = 25.
        RaiseEvent Estado("Generando Scripts Defaults..." & vDrv("Name").ToString, CInt((vNumObjeto * 100) / vDvSrv.Count))
        Dim vScrSrv As String = Unir(vSmoDb.Defaults(vDrv("Name").ToString).Script(vScr.Options))

        ' Splitting on the characters of vbCrLf cuts at CR and LF separately. "a" & vbCrLf & "b"
        ' becomes "a", "", "b", so the stored script must use the same line endings to line up.
        Dim vScriptSP() As String = vDrv("Script").ToString.Split(vbCrLf.ToCharArray())
        ' The double Replace collapses blank lines from SMO: "a" CRLF CRLF "b" becomes "a" CRLF
        ' "b". Up to three CRLFs in a row reduce to one.
        Dim vScriptSMO() As String = vScrSrv.Replace(vbCrLf & vbCrLf, vbCrLf).Replace(vbCrLf & vbCrLf, vbCrLf).Split(vbCrLf.ToCharArray())

        ' Only as many lines as SMO produced are walked. Stored lines past that count are not
        ' compared. A shorter stored script is padded with Nothing, so an SMO line past its end is
        ' reported as a mismatch.
        If UBound(vScriptSP) < UBound(vScriptSMO) Then ReDim Preserve vScriptSP(UBound(vScriptSMO))
        For vLin As Integer = LBound(vScriptSMO) To UBound(vScriptSMO)

          ' The comparison ignores case in the current culture but not whitespace. The first
          ' differing line ends the check for this object, so each object adds at most one
          ' message.
          If Not String.Equals(vScriptSP(vLin), vScriptSMO(vLin), StringComparison.CurrentCultureIgnoreCase) Then
            Dim vError As String = "El Script devuelto por SMO del default " & vDrv("Name").ToString & " no coincide con el generado por el proceso zActualizador_ComprobarGenerarVersion" & "(línea script " & CStr(vLin) & ", Script SMO = (" & vScriptSMO(vLin) & "), Script Proceso = (" & vScriptSP(vLin) & ")"
            vMensaje &= vbCrLf & vError
            AgregaError(aDtErrores, vError)
            Exit For
          End If
        Next

        vNumObjeto += 1
      Next


      'Ticket 29786
      RaiseEvent Estado("Generando Scripts Tipos de Dato...", 0)
      Dim vDv As New DataView(pDtJMO, "xtype = 'UD'", "Orden", DataViewRowState.CurrentRows)
      ' Re-cargamos toda la coleccion de objetos
      vSmoDb.UserDefinedTypes.Refresh()
      vSmoDb.UserDefinedDataTypes.Refresh()
      vSmoDb.UserDefinedTableTypes.Refresh()

      '----------------------------- comparaciones  sintéticas -----------------------------
      vNumObjeto = 0
      ' A fresh Scripter with NoCollation keeps collation clauses out of the type scripts.
      vScr = New Scripter(vSmoServer)
      vScr.PrefetchObjects = True
      vScr.Options.Bindings = True
      vScr.Options.Default = True
      vScr.Options.NoCollation = True

      For Each vDrv As DataRowView In vDv
        RaiseEvent Estado("Generando Scripts Tipos de Dato..." & vDrv("Name").ToString, CInt((vNumObjeto * 100) / vDv.Count))
        Dim vScrSrv As String = Nothing

        ' es un tipo de datos
        If (vSmoDb.UserDefinedDataTypes.Contains(vDrv("Name").ToString)) Then
          vScrSrv = Unir(vSmoDb.UserDefinedDataTypes.Item(vDrv("Name").ToString).Script(vScr.Options))

          ' es un tipo de tabla
        Else
          vScrSrv = Unir(vSmoDb.UserDefinedTableTypes.Item(vDrv("Name").ToString).Script(vScr.Options))
        End If

        Dim vScriptSP() As String = vDrv("Script").ToString.Split(vbCrLf.ToCharArray())
        Dim vScriptSMO() As String = vScrSrv.Replace(vbCrLf & vbCrLf, vbCrLf).Replace(vbCrLf & vbCrLf, vbCrLf).Split(vbCrLf.ToCharArray())
        If UBound(vScriptSP) < UBound(vScriptSMO) Then ReDim Preserve vScriptSP(UBound(vScriptSMO))

        For vLin As Integer = LBound(vScriptSMO) To UBound(vScriptSMO)

          If Not String.Equals(vScriptSP(vLin), vScriptSMO(vLin), StringComparison.CurrentCultureIgnoreCase) Then
            Dim vError As String = "El Script devuelto por SMO del tipo de dato " & vDrv("Name").ToString & " no coincide con el generado por el proceso zActualizador_ComprobarGenerarVersion" & " (línea script " & CStr(vLin) & ", Script SMO = (" & vScriptSMO(vLin) & "), Script Proceso = (" & vScriptSP(vLin) & ")"
            vMensaje &= vbCrLf & vError
            AgregaError(aDtErrores, vError)
            Exit For
          End If
        Next

        vNumObjeto += 1
      Next

      '----------------------------- comparaciones  sintéticas -----------------------------

      RaiseEvent Estado("Generando Scripts Tablas...", 0)
      vNumObjeto = 0
      ' Creamos una colección de scripts de FK, llave=nombreTabla,Valor= Coleccion de Scripts 
      ' Esta colección se rellena cuando se generan los scripts de las tablas
      Dim vScriptsTablasFK As Dictionary(Of String, System.Collections.Specialized.StringCollection) = DameScriptsSMO_Tablas_FK(vSmoDb)

      Dim vDvTablas As New DataView(pDtJMO, "xtype = 'U'", "Orden", DataViewRowState.CurrentRows)
      For Each vDrv As DataRowView In vDvTablas
        RaiseEvent Estado("Comprobando Scripts Tablas..." & vDrv("Name").ToString, CInt((vNumObjeto * 100) / vDvTablas.Count))

        'Las tablas solo comparandolas sintéticamente, nos saltamos el resto de comparaciones
        Dim vNumLinea As Integer = 0
        ' The lookup uses the table name and is case-insensitive because of the dictionary's
        ' comparer. A table with no entry throws KeyNotFoundException.
        Dim vScrSrv As String = Unir(vScriptsTablasFK(vDrv("Name").ToString))

        Dim vScriptSP() As String = vDrv("Script").ToString.Split(vbCrLf.ToCharArray())
        Dim vScriptSMO() As String = vScrSrv.Replace(vbCrLf & vbCrLf, vbCrLf).Replace(vbCrLf & vbCrLf, vbCrLf).Split(vbCrLf.ToCharArray())
        If UBound(vScriptSP) < UBound(vScriptSMO) Then ReDim Preserve vScriptSP(UBound(vScriptSMO))
        Dim vDiferentes As Boolean = False

        For vLin As Integer = LBound(vScriptSMO) To UBound(vScriptSMO)
          If Not String.Equals(vScriptSP(vLin), vScriptSMO(vLin), StringComparison.CurrentCultureIgnoreCase) Then
            vDiferentes = True
            Dim vError As String = "El Script devuelto por SMO de la tabla " & vDrv("Name").ToString & " no coincide con el generado por el proceso zActualizador_ComprobarGenerarVersion" & " (línea script " & CStr(vLin) & ", Script SMO = (" & vScriptSMO(vLin) & "), Script Proceso = (" & vScriptSP(vLin) & ")"
            vMensaje &= vbCrLf & vError
            AgregaError(aDtErrores, vError)
            Exit For
          End If
        Next

        ' On a mismatch both complete scripts are sent through Estado at progress 100, one event
        ' per line, so they can be compared by hand.
        If vDiferentes Then
          RaiseEvent Estado("Script SMO", 100)
          For vLin As Integer = LBound(vScriptSMO) To UBound(vScriptSMO)
            RaiseEvent Estado("Línea: " & CStr(vLin) & "." & vScriptSMO(vLin), 100)
          Next

          RaiseEvent Estado("Script JMO", 100)
          For vLin As Integer = LBound(vScriptSP) To UBound(vScriptSP)
            RaiseEvent Estado("Línea: " & CStr(vLin) & "." & vScriptSP(vLin), 100)
          Next

          vDiferentes = False

        End If
        vNumObjeto += 1

      Next

      ' Puesto que los FK existen en tabla, y las tablas han sido comparadas sintéticamente con SMO
      ' nos salatmos el resto de comparaciones
      RaiseEvent Estado("Comparando Scripts Foreign Keys...", 0)
      vNumObjeto = 0
      Dim vDvFK As New DataView(pDtJMO, "xtype = 'F'", "Orden", DataViewRowState.CurrentRows)

      'Ticket 30465
      For Each vDrv As DataRowView In vDvFK
        RaiseEvent Estado("Generando Scripts Foreign Keys..." & vDrv("Name").ToString, CInt((vNumObjeto * 100) / vDvFK.Count))
        Dim vNumLinea As Integer = 0
        Dim vScrSrv As String = Unir(vScriptsTablasFK(vDrv("Name").ToString))

        Dim vScriptSP() As String = vDrv("Script").ToString.Split(vbCrLf.ToCharArray())
        Dim vScriptSMO() As String = vScrSrv.Replace(vbCrLf & vbCrLf, vbCrLf).Replace(vbCrLf & vbCrLf, vbCrLf).Split(vbCrLf.ToCharArray())
        If UBound(vScriptSP) < UBound(vScriptSMO) Then ReDim Preserve vScriptSP(UBound(vScriptSMO))

        For vLin As Integer = LBound(vScriptSMO) To UBound(vScriptSMO)
          If Not String.Equals(vScriptSP(vLin), vScriptSMO(vLin), StringComparison.CurrentCultureIgnoreCase) Then
            Dim vError As String = "El Script devuelto por SMO de la Foreign Key " & vDrv("Name").ToString & " no coincide con el generado por el proceso zActualizador_ComprobarGenerarVersion" & " (línea script " & CStr(vLin) & ", Script SMO = (" & vScriptSMO(vLin) & "), Script Procso = (" & vScriptSP(vLin) & ")"
            vMensaje &= vbCrLf & vError
            AgregaError(aDtErrores, vError)
            Exit For
          End If
        Next

        vNumObjeto += 1
      Next


      ' Messages from all four groups are collected first and thrown once, so one run reports
      ' every mismatching object.
      If vMensaje.Length > 0 Then
        Throw New Exception(vMensaje)
      End If

      'Todas las comparaciones efectuadas, si hemos llegado hasta aquí
      'especificamos que ya no es necesario volver a efectuar comparaciones
      ComparacionesOk = True
      vRet = True
    Catch ex As Exception
      If gModoConsola Then
        Console.Error.WriteLine(ex.Message)
        exitCode = eExitCodes.eError
      Else
        If aVerbose Then
          MsgBox("Generador.CompararScripts:" & ex.Message)
        Else
          Throw New Exception("Generador.CompararScripts:" & ex.Message)
        End If
      End If
    End Try

    Return vRet

  End Function

  ''' <summary>
  ''' Appends CRLF plus the separator after every string, so {"A","B"} gives "A" CRLF "B" CRLF.
  ''' Nothing gives "".
  ''' </summary>
  Private Function Unir(ByVal aStringCol As StringCollection, Optional ByVal aSeparador As String = "") As String
    Dim vStr As String = ""

    If aStringCol IsNot Nothing Then
      Dim vEnum As StringEnumerator = aStringCol.GetEnumerator()

      While vEnum.MoveNext()
        Dim strAct As String = vEnum.Current
        vStr &= strAct & vbCrLf & aSeparador

      End While
    End If

    Return vStr

  End Function

  ' crea y destruye de forma condicionada la conexion a la BBDD y al servidor SMO 
  ' para paralelizar el proceso
  Private Function InitSmoThread() As Server
    Return New Server()
  End Function

  Private Function CloseSmoThread() As Action(Of Server)
    Return Nothing
  End Function

  Private Sub initWorker()
    Try
      ' creamos un servidor SMO propio para cada hilo
      RaiseEvent Estado("Inicializandos servidor SMO...", 0)
      Dim smoOthrSrv As New Server(New ServerConnection(New SqlConnection(gCnVacia.ConnectString)))
      smoOthrSrv.SetDefaultInitFields(True)
      Dim smoOthrDb As New Database(smoOthrSrv, My.Settings.BBDDVacia)

      ' al precargar los objetos, el servidor SMO puede dar un error de bloqueo aleatorio. Hay que reintentarlo
      Dim esrep As Integer = 0
      Dim estaCargado As Boolean = False
      ' Up to 11 attempts with a 5-second pause after each failure. The 11th failure rethrows
      ' after about 55 seconds of waiting.
      While Not estaCargado
        Try
          smoOthrDb.PrefetchObjects()
          smoOthrDb.Tables.Refresh()
          estaCargado = True
        Catch ex As Exception
          System.Threading.Thread.Sleep(5000)
          esrep += 1
          If esrep > 10 Then Throw ex
        End Try
      End While

      While pTablas.Rows.Count > 0
        Dim objid As Integer
        SyncLock pLocker
          ' The count is checked again inside the lock because another worker may take the last
          ' row between the outer test and the lock.
          If pTablas.Rows.Count = 0 Then Exit While
          With pTablas.Rows(0)
            objid = CType(.Item("object_id"), Integer)
            ' Delete followed by AcceptChanges removes the row from Rows, so Rows(0) is the next
            ' unclaimed table for whichever thread locks next.
            .Delete()
            .AcceptChanges()
          End With
        End SyncLock

        ' A table that fails to script is only written to the console. Its name and FK names are
        ' then missing from the dictionary, and the lookup in CompararScripts throws for them.
        Try
          scriptThis(objid, smoOthrSrv, smoOthrDb)
        Catch ex As Exception
          Console.WriteLine(ex.ToString)
        End Try

      End While

    Catch ex As Exception
      Console.WriteLine(ex.ToString)
      ' A throw on the worker thread would end the process, so the exception is kept and
      ' DameScriptsSMO_Tablas_FK throws it after the Join.
      pErrorHilos = ex
    End Try
  End Sub

  ''' <summary>
  ''' Stores the scripts for one table in pColScriptsTablasFK. Under the table name goes a guarded
  ''' drop script followed by the create script, which has checks and indexes but no foreign keys.
  ''' Under its own name goes each foreign key's script. Tables and foreign keys share one
  ''' dictionary, so a name used by both makes Add throw.
  ''' </summary>
  Private Function scriptThis(ByVal aId As Integer, ByVal aSmoSrv As Server, ByVal aSmoDb As Database) As Boolean
    Dim smoTb As Table = aSmoDb.Tables.ItemById(aId)
    Dim smoScr As New Scripter(aSmoSrv)
    smoScr.PrefetchObjects = True

    Dim vCollScriptsTabla As New Dictionary(Of String, System.Collections.Specialized.StringCollection)(StringComparer.CurrentCultureIgnoreCase)
    Dim vCollScriptsTablaSinFk As New Dictionary(Of String, System.Collections.Specialized.StringCollection)(StringComparer.CurrentCultureIgnoreCase)

    RaiseEvent Estado("Solicitando scripts SMO " & smoTb.Name, 0)

    smoScr.Options.ScriptDrops = True
    smoScr.Options.IncludeIfNotExists = True
    smoScr.Options.DriAll = False

    smoScr.Options.Default = True
    smoScr.Options.DriForeignKeys = False
    smoScr.Options.DriChecks = False
    smoScr.Options.DriDefaults = True

    ' ScriptDrops with IncludeIfNotExists gives a drop guarded by an existence test. It is
    ' scripted without FKs or checks.
    vCollScriptsTablaSinFk.Add(smoTb.Name, smoScr.Script(New Urn() {smoTb.Urn}))

    ' Añadimos en la estructura de FK de cada tabla 
    smoScr.Options.IncludeIfNotExists = False
    smoScr.Options.ScriptDrops = False

    smoScr.Options.NoCollation = True 'Ticket 29186
    smoScr.Options.DriAll = False
    smoScr.Options.Bindings = True 'Ticket 28726
    smoScr.Options.ClusteredIndexes = True
    smoScr.Options.DriClustered = True
    smoScr.Options.DriNonClustered = True
    smoScr.Options.DriPrimaryKey = True
    smoScr.Options.DriUniqueKeys = True
    smoScr.Options.DriIndexes = True
    smoScr.Options.NonClusteredIndexes = True
    smoScr.Options.Triggers = False
    smoScr.Options.DriAllConstraints = False
    smoScr.Options.DriWithNoCheck = False
    smoScr.Options.NoFileGroup = True
    'Ticket 28201
    smoScr.Options.DriForeignKeys = False
    smoScr.Options.DriChecks = True
    'Ticket 29786
    'Generamos el script de la tabla la primera vez sin los default y sin la FK y la segunda con ellos
    vCollScriptsTabla.Add(smoTb.Name, smoScr.Script(New Urn() {smoTb.Urn}))

    smoScr.Options.DriForeignKeys = True
    smoScr.Options.Default = False

    For Each fk As ForeignKey In smoTb.ForeignKeys
      ' bug en SMO al seleccionar los nombres, hay que especificar el nombre de la tabla y su collection
      Dim vCollScriptsTablaFK As System.Collections.Specialized.StringCollection = smoScr.Script(New Urn() {smoTb.ForeignKeys(fk.Name).Urn})
      SyncLock pLocker
        ' Every worker writes to the same instance dictionary, so each Add is made under pLocker.
        pColScriptsTablasFK.Add(fk.Name, vCollScriptsTablaFK)
      End SyncLock

    Next

    ' Añadimos la tabla al resto de objetos a comparar
    Dim vColLibre As New Specialized.StringCollection
    Dim vStrEnumLibre As System.Collections.Specialized.StringEnumerator = vCollScriptsTablaSinFk(smoTb.Name).GetEnumerator()
    While vStrEnumLibre.MoveNext()
      Dim strActLibre As String = vStrEnumLibre.Current
      vColLibre.Add(strActLibre)
    End While
    Dim vStrEnumTable As System.Collections.Specialized.StringEnumerator = vCollScriptsTabla(smoTb.Name).GetEnumerator()
    While vStrEnumTable.MoveNext()
      Dim strActTable As String = vStrEnumTable.Current
      'No podemos utilizar SMO para escribir, ya que en la actualizacion tenemos que validar pertenencia a grupos del objeto para conservar los permisos que le hemos dado
      'y si usamos SMO, lo que hace es borrar y crear de nuevo el objeto, y por lo tanto perder los permisos que le hemos dado
      If Not strActTable.ToLower.StartsWith("set ansi_nulls") AndAlso Not strActTable.ToLower.StartsWith("set quoted_identifier") Then
        vColLibre.Add(strActTable)
      End If
    End While
    SyncLock pLocker
      pColScriptsTablasFK.Add(smoTb.Name, vColLibre)
    End SyncLock

    Return True

  End Function

  Private Function DameScriptsSMO_Tablas_FK(ByVal aSMO As Database) As Dictionary(Of String, System.Collections.Specialized.StringCollection)
    Try
      ' One worker thread per logical processor.
      Dim cntth As Integer = Environment.ProcessorCount

      ' Shared work queue of user tables. Shipped system objects are excluded.
      pTablas = gCnVacia.DataTable("SELECT object_id,name FROM sys.objects WHERE type = 'U' AND is_ms_shipped=0")

      Console.WriteLine("Utilizando " & cntth & " hilos")
      ' Each run starts from an empty dictionary, so a second comparison gets its own scripts.
      pColScriptsTablasFK.Clear()
      pErrorHilos = Nothing
      Dim ths(cntth - 1) As Threading.Thread
      ' la parte de IO es la que suponga más coste, incluso en un disco duro rápido. El disco SSD ayudaría mucho más a paralelizar con más hilos
      ' hay que conseguir que el IO sea rápido (E/S asíncrona si es posible, o bastantes hilos para coger bloqueos de E/S)
      For i = 0 To ths.Length - 1
        ths(i) = New System.Threading.Thread(AddressOf initWorker)
        ths(i).Start()
        System.Threading.Thread.Sleep(1)
      Next

      For i = 0 To ths.Length - 1
        If ths(i) IsNot Nothing Then
          ths(i).Join()
        End If
      Next
      If pErrorHilos IsNot Nothing Then Throw pErrorHilos

      ' Join has waited for every worker, so the dictionary holds all tables that scripted without
      ' error.
      Return pColScriptsTablasFK
    Catch ex As Exception
      If gModoConsola Then
        Throw New Exception("Generador.DameScriptsSMO_Tablas_FK:" & ex.Message)
      Else
        MsgBox("Generador.DameScriptsSMO_Tablas_FK:" & ex.Message)
      End If

      ' Reached only outside console mode after the message box. The caller then gets Nothing
      ' instead of a dictionary.
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Only compatibility levels 90 and 100 are mapped. Any other level throws.
  ''' </summary>
  Private Function DameNivelCompatibilidad(ByVal aSmo As Database) As SqlServerVersion

    Dim vRet As SqlServerVersion
    Select Case aSmo.Parent.Databases(aSmo.Name).CompatibilityLevel
      Case CompatibilityLevel.Version90
        vRet = SqlServerVersion.Version90
      Case CompatibilityLevel.Version100
        vRet = SqlServerVersion.Version100
      Case Else
        Throw New Exception("Nivel de compatibilidad de la base de datos no soportado por el actualizador.")
    End Select

    Return vRet

  End Function

End Class
