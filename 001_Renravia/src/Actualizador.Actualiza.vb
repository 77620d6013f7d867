' Runs one pass of the update or creation of a client SQL Server database so that it matches a
' reference "empty" database, reading both versions from LORNEVAN_Configuracion and working
' through a fixed sequence of steps. Each step runs only when Opciones enables it and the matching
' flag in pOpciones is not yet set, so pOpciones records progress between calls and a later call
' resumes at the first unfinished step. A step compares CuentaErrores before and after its work.
' If the count grew, the method returns True straight away, leaving the messages added through
' AñadeMensaje for the caller. When every step finishes, it can stamp the new version on the
' client database and clear the progress flags. It returns False only on user cancellation, a
' failed temporary database or an exception.
Imports Renravia.Datos
Imports Renravia.Utilidades
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Security
Imports System.Security.Cryptography

Partial Public Class Actualizador

    Public Function Actualiza() As Boolean
        Try

            ' The count from SMO covers every connection to the client database. A value above 1
            ' means something besides the updater is connected. The warning is skipped when pCnTmp
            ' is already set, the same condition used later to decide whether to create the
            ' temporary database.
            Dim vConexionesActivas As Integer = pSMO.GetActiveDBConnectionCount(pBBDDCliente)

            If vConexionesActivas > 1 AndAlso pCnTmp Is Nothing Then 'Indica que estan conectados más usuarios al acceso directo que el actualizador

                If pModoConsola Then
                    RaiseEvent EstadoProceso("ATENCION! Existen procesos ajenos al actualizador ejecutandose en la base de datos actual", 0)
                Else
                    ' The message subtracts one connection for the updater itself, so 3 active
                    ' connections are reported as 2 other processes. Answering No returns False
                    ' before anything is changed.
                    Dim vResp As MsgBoxResult = MsgBox("Existen " & vConexionesActivas - 1 & " procesos ajenos al actualizador ejecutandose en la base de datos actual.¿Desea continuar?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Actualizar")
                    If vResp = MsgBoxResult.No Then Return False
                End If

            End If

            Dim vVersionCliente As String = Nothing

            ' Both values come from the empty reference database. In update mode the client
            ' version is read from the client database with the same query, and in create mode it
            ' is the empty version.
            Dim vVersionVacia As String = Util.VGetString(pCnVacia.Valor("SELECT Valor FROM LORNEVAN_Configuracion WHERE Parametro = 'VERSION'"))
            Dim vProductoVersion As String = Util.VGetString(pCnVacia.Valor("SELECT Valor FROM LORNEVAN_Configuracion WHERE Parametro = 'PRODUCTO_VERSION'"))

            ' In any mode other than updating or creating, vVersionCliente stays Nothing and the
            ' version check below throws.
            If gModo = eModoEjecucion.eModoActualizar Then
                vVersionCliente = Util.VGetString(pCnCliente.Valor("SELECT Valor FROM LORNEVAN_Configuracion WHERE Parametro = 'VERSION'"))
            Else
                If gModo = eModoEjecucion.eModoCrear Then
                    vVersionCliente = vVersionVacia
                End If
            End If

            ' Stored in fields so other methods of the class can use the two versions.
            pVersionCliente = vVersionCliente
            pVersionVacia = vVersionVacia

            ' The collation of the empty database is used later to compare type names across
            ' databases. If the SMO lookup throws, the fallback queries sys.databases directly,
            ' doubling any single quote in the name (a'b becomes a''b).
            Try
                pCollateBD = pSMO.Databases.Item(pBBDDVacia).Collation
            Catch ex As Exception
                pCollateBD = CStr(pSMO.ConnectionContext.ExecuteScalar(String.Format("SELECT collation_name FROM sys.databases WHERE name='{0}'", Replace(pBBDDVacia, "'", "''"))))
            End Try

            ScripterBD = New Scripter(pSMO)
            If gModo = eModoEjecucion.eModoActualizar AndAlso EsIC() = False Then
                ' Builds a comma-separated list of the Nombre values in empresa. Each name is
                ' appended with a leading ", ", and STUFF removes the first two characters, so
                ' rows A and B give ", A, B" and then "A, B". This only runs when updating a
                ' non-IC database.
                Dim Consulta As String = " declare @Empresas varchar(max) set @Empresas = '' select @Empresas = @Empresas + ', ' + Nombre  from empresa select STUFF(@Empresas,1,2,'')"
                pEmpresas = Util.VGetString(pCnCliente.Valor(Consulta))
            End If

            ' Len of Nothing is 0, so a missing or empty version both throw here, and the outer
            ' handler turns that into a False result.
            If Len(vVersionCliente) = 0 Then
                Throw New Exception("No es posible identificar la versión de la Base de Datos del cliente")
            End If

            If Len(vVersionVacia) = 0 Then
                Throw New Exception("No es posible identificar la versión de la Base de Datos Vacia")
            End If

            Dim vNumeroErrores As Long
            Dim vNumeroErroresFinal As Long

            ' Standard step pattern. Opciones says the step is requested and pOpciones says it
            ' already completed. Here the flag is set only when no new errors appeared, so a
            ' failed check is repeated on the next call. The check itself runs only when updating
            ' a non-IC database.
            If Opciones.ComprobacionesPrevias AndAlso pOpciones.ComprobacionesPrevias = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.ComprobacionesPrevias)

                vNumeroErrores = CuentaErrores()

                If gModo = eModoEjecucion.eModoActualizar AndAlso gActualizador.EsIC = False Then EjecutarComprobacionesPrevias()

                ActualizaEstado("", 0)

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.ComprobacionesPrevias, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.ComprobacionesPrevias, eTiposMensajesActualizador.eInformacion)
                    pOpciones.ComprobacionesPrevias = True
                End If

                ' A failed step returns True, not False. The failure is reported through
                ' TerminaPaso and the stored messages.
                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            ' The temporary database is created only once, when none exists yet and the structure
            ' update is still pending. If CreaBaseDeDatos fails, the method ends with False.
            If pCnTmp Is Nothing AndAlso Opciones.ActualizacionEstructura AndAlso pOpciones.ActualizacionEstructura = False Then

                ActualizaEstado("Generando base de datos temporal", 0)

                If CreaBaseDeDatos() = False Then
                    ActualizaEstado("", 0)
                    Return False
                End If

                ActualizaEstado("", 0)

            End If

            If gModo = eModoEjecucion.eModoCrear Then

                ' An IdiomaBBDD of -1 means no language has been chosen, so the selection form is
                ' shown. A result of -1 from the form aborts creation with False. Any other value
                ' becomes pIdiomaBd before the tables are created.
                If Me.IdiomaBBDD = -1 Then
                    Dim vRet As Integer = -1
                    Dim frmSelIdioma As New frmSeleccionarIdioma
                    vRet = frmSelIdioma.Carga(pCnVacia.ConnectString)
                    If vRet = -1 Then
                        Return False
                    Else
                        pIdiomaBd = vRet
                    End If
                End If

                ActualizaEstado("Creando tablas", 0)

                If CreaTablas() = False Then
                    Return False
                End If

            End If

            'Recompilar todos los objetos
            If pRecompilaTodo.HasValue = False Then

                ' Counts user-defined types in the empty database (the unqualified sys.types on
                ' pCnVacia) with no counterpart in the client database, matched on name, base
                ' system type name and max_length only. Precision and scale are selected but not
                ' compared. The client name has "]" doubled to fit inside the brackets, and both
                ' sides are forced to the empty database collation so the cross-database
                ' comparison works.
                Dim vConsulta As String
                vConsulta = String.Format("Select ISNULL(COUNT(A.Name),0) FROM ( " & _
                "  Select T.Name, P.Name Padre, T.Max_Length, T.Precision, T.Scale  " & _
                "  FROM sys.types T INNER JOIN sys.types P On T.System_type_id = P.System_type_id And T.Is_user_defined = 1 And P.is_user_defined = 0  " & _
                "  ) A LEFT JOIN (" & _
                "   Select T.Name, P.Name Padre, T.Max_Length, T.Precision, T.Scale  " & _
                "  FROM [{0}].sys.types T INNER JOIN [{0}].sys.types P On T.System_type_id = P.System_type_id And T.Is_user_defined = 1 And P.is_user_defined = 0  " & _
                "  ) B On A.name COLLATE {1} = B.name COLLATE {1} And A.padre COLLATE {1} = B.padre COLLATE {1} And A.max_length = B.max_length  " & _
                "  WHERE B.Name Is NULL", Replace(pBBDDCliente, "]", "]]"), pCollateBD)

                ' pRecompilaTodo is nullable and evaluated only once. Any missing or changed type
                ' makes it True.
                pRecompilaTodo = pCnVacia.Valor(vConsulta) > 0

            End If

            If Opciones.GeneracionScriptsCliente AndAlso pOpciones.GeneracionScriptsCliente = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.GeneracionScriptsCliente)

                vNumeroErrores = CuentaErrores()

                ' Custom scripts are generated only when updating a non-IC database. The restore
                ' step further down runs them back after the structure changes.
                If gModo = eModoEjecucion.eModoActualizar AndAlso gActualizador.EsIC = False Then CrearScriptsPersonalizados()

                ActualizaEstado("", 0)

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.GeneracionScriptsCliente, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.GeneracionScriptsCliente, eTiposMensajesActualizador.eInformacion)
                    pOpciones.GeneracionScriptsCliente = True
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            ' Takes the "before" snapshot of procedure parameter calls. It has to run ahead of the
            ' script and structure steps, because GuardaLlamadasParametrosDespues in the
            ' recompilation step compares against it.
            If Opciones.ActualizacionEstructura AndAlso pOpciones.ActualizacionEstructura = False Then
                GuardaLlamadasParametrosAntes()
            End If

            If Opciones.EjecucionScriptsPrevios AndAlso pOpciones.EjecucionScriptsPrevios = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.EjecucionScriptsPrevios)

                vNumeroErrores = CuentaErrores()

                ' True runs the earlier scripts for the span from the client version to the
                ' empty-database version, and False in the later-scripts step runs the later ones.
                If gModo = eModoEjecucion.eModoActualizar Then EjecutaScripts(vVersionCliente, vVersionVacia, True)

                ActualizaEstado("", 0)

                ' Unlike the prior checks, this flag is set before the error count is compared. A
                ' later call skips these scripts even if they logged errors.
                pOpciones.EjecucionScriptsPrevios = True

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.EjecucionScriptsPrevios, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.EjecucionScriptsPrevios, eTiposMensajesActualizador.eInformacion)
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            If Opciones.ActualizacionEstructura AndAlso pOpciones.ActualizacionEstructura = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.ActualizacionEstructura)

                vNumeroErrores = CuentaErrores()

                ' The structure update is not limited to update mode. It also runs in create mode,
                ' after the tables were created above.
                ActualizaEstructura()

                ActualizaEstado("", 0)

                ' Set before the error comparison, so a failed structure update is not repeated on
                ' a later call. It also enables the parameter-change warnings in the recompilation
                ' step.
                pOpciones.ActualizacionEstructura = True

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.ActualizacionEstructura, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.ActualizacionEstructura, eTiposMensajesActualizador.eInformacion)
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            If Opciones.EjecucionScriptsPosteriores AndAlso pOpciones.EjecucionScriptsPosteriores = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.EjecucionScriptsPosteriores)

                vNumeroErrores = CuentaErrores()

                ' The same version span as the earlier scripts, with False selecting the later
                ' set.
                If gModo = eModoEjecucion.eModoActualizar Then EjecutaScripts(vVersionCliente, vVersionVacia, False)

                ActualizaEstado("", 0)

                pOpciones.EjecucionScriptsPosteriores = True

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.EjecucionScriptsPosteriores, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.EjecucionScriptsPosteriores, eTiposMensajesActualizador.eInformacion)
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            If Opciones.RestauracionScriptsCliente AndAlso pOpciones.RestauracionScriptsCliente = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.RestauracionScriptsCliente)

                vNumeroErrores = CuentaErrores()

                ' Runs the custom scripts generated in the GeneracionScriptsCliente step. The flag
                ' is set only on success, so on failure the restore is attempted again next time.
                If gModo = eModoEjecucion.eModoActualizar Then EjecutaScriptsCliente()

                ActualizaEstado("", 0)

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.RestauracionScriptsCliente, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.RestauracionScriptsCliente, eTiposMensajesActualizador.eInformacion)
                    pOpciones.RestauracionScriptsCliente = True
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            If Opciones.EjecucionScriptsFinales AndAlso pOpciones.EjecucionScriptsFinales = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.EjecucionScriptsFinales)

                ActualizaEstado("Ejecutando Scripts Post Actualización", 0)

                vNumeroErrores = CuentaErrores()

                ' Runs only in update mode. The flag is set whatever the outcome.
                If gModo = eModoEjecucion.eModoActualizar Then EjecutaScriptsActualizador()

                ActualizaEstado("", 0)

                pOpciones.EjecucionScriptsFinales = True

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.EjecucionScriptsFinales, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.EjecucionScriptsFinales, eTiposMensajesActualizador.eInformacion)
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            If Opciones.Recompilacion AndAlso pOpciones.Recompilacion = False Then

                RaiseEvent IniciaPaso(ePasosActualizador.Recompilacion)

                vNumeroErrores = CuentaErrores()

                ActualizaEstado("Ejecutando Recompilación Objetos", 0)

                Try
                    ' IC databases recompile once, and any error propagates to the catch below.
                    If gActualizador.EsIC Then
                        pCnCliente.ExecuteSqlWithError("EXEC zRecompilaTodo") 'Recompila una sola vez
                    Else

                        ' Runs NumeroRecompilaciones - 1 passes with the argument 1, followed by
                        ' one final pass. For example, NumeroRecompilaciones = 3 gives two passes
                        ' with 1 and then one plain call, three in total. A value of 1 or less
                        ' skips the loop.
                        For i As Integer = 1 To NumeroRecompilaciones - 1
                            pCnCliente.ExecuteSql("EXEC zRecompilaTodo 1") 'Recompila todos los objetos que tengan la marca de recompilar todos, para evitar errores de dependencia
                        Next

                        ' An error in the final recompilation is recorded as a message rather than
                        ' thrown, so permissions and constraint checks still run.
                        Try
                            pCnCliente.ExecuteSqlWithError("EXEC zRecompilaTodo")
                        Catch ex As Exception
                            AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.Recompilacion, "Recompilando objetos", ex.Message, "EXEC zRecompilaTodo"))
                        End Try
                    End If

                    ' Exceptions from these two calls reach the outer catch, which skips the rest
                    ' of the step, including the mail and the completion flag.
                    pCnCliente.ExecuteSqlWithError("EXEC Zasignapermisosatodo")

                    pCnCliente.ExecuteSqlWithError("EXEC zComprobarConstraints")

                    'mirar comprobar config colecciones
                    Dim vMsg As String = ""
                    Dim vHayError As Boolean = False
                    If EsIC() = False Then
                        ' Each row returned is a collection whose view or table lacks some
                        ' columns, and each becomes its own error message. The listed collections
                        ' are excluded from the check. Note the placeholder order: {1} is the view
                        ' and {2} the columns.
                        Dim tbConsulta As DataTable = pCnCliente.DataTable("Select * FROM dbo.funComprobarIntegridadColecciones() WHERE Coleccion Not In ('Articulos_Maquinas','Efectos','Fase_Operaciones','Listas_Precios_Cli_Hist','Efectos_Cli_Operaciones','Efectos_Prov_Operaciones')")

                        If tbConsulta IsNot Nothing Then
                            For Each vFila As DataRow In tbConsulta.Rows
                                vHayError = True
                                vMsg = String.Format("A la colección '{0}' le faltan los campos '{2}' en la Vista/Tabla '{1}' especificada en el campo [Sql] de la tabla [Objetos].", vFila.Item("Coleccion"), vFila.Item("Vista"), vFila.Item("Columnas"))
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.Recompilacion, "Configuración Colección", vMsg, ""))
                            Next
                        End If

                    End If


                    ' The parameter comparison is done only when the structure update has
                    ' completed, because only then is a "before" snapshot available from
                    ' GuardaLlamadasParametrosAntes.
                    If pOpciones.ActualizacionEstructura Then

                        GuardaLlamadasParametrosDespues()

                        ' Three kinds of result are reported as warnings (eAviso): custom
                        ' procedures calling one whose parameter count changed, parameters whose
                        ' type or return changed, and customizable procedures whose parameter
                        ' count changed.
                        Dim vLlamadas As DataTable = DameLlamadasParametrosDespues()
                        If vLlamadas IsNot Nothing AndAlso vLlamadas.Rows.Count > 0 Then
                            For Each vFila In vLlamadas.Rows
                                Dim vMensajeLlamada As String = "El proceso personalizado " & vFila("Hijo").ToString() & " depende del proceso " & vFila("Padre") & " el cual ha modificado su número de parámetros. Revise la llamada para evitar errores."
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eAviso, ePasosActualizador.Recompilacion, "Revisión llamadas ", vMensajeLlamada, ""))
                            Next
                        End If

                        Dim vTipos As DataTable = DameLlamadasParametrosTiposDespues()
                        If vTipos IsNot Nothing AndAlso vTipos.Rows.Count > 0 Then
                            For Each vFila In vTipos.Rows
                                Dim vMensajeTipos As String = "El parámetro " & vFila("name") & " del proceso " & vFila("stored").ToString() & " ha sido modificado en su tipo o retorno. Revise la declaración para evitar errores."
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eAviso, ePasosActualizador.Recompilacion, "Revisión llamadas ", vMensajeTipos, ""))
                            Next
                        End If

                        Dim vLlamadasPersonalizadas As DataTable = DameLlamadasParametrosPersonalizadosDespues()
                        If vLlamadasPersonalizadas IsNot Nothing AndAlso vLlamadasPersonalizadas.Rows.Count > 0 Then
                            For Each vFila In vLlamadasPersonalizadas.Rows
                                Dim vMensajeLlamada As String = "El proceso personalizable " & vFila("Stored").ToString() & " ha modificado su número de parámetros. Revise en caso de ser necesario para evitar errores."
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eAviso, ePasosActualizador.Recompilacion, "Revisión llamadas ", vMensajeLlamada, ""))
                            Next
                        End If
                    End If


                    ' Only the collection integrity check sets vHayError. An error from the final
                    ' zRecompilaTodo above still marks the step done and sends the mail.
                    If vHayError = False Then
                        pOpciones.Recompilacion = True
                        ' The mail is sent only alongside marking recompilation complete.
                        EnviaCorreo()
                    End If

                Catch ex As Exception
                    AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.Recompilacion, "", ex.Message, ""))
                End Try

                vNumeroErroresFinal = CuentaErrores()

                If vNumeroErrores <> vNumeroErroresFinal Then
                    RaiseEvent TerminaPaso(ePasosActualizador.Recompilacion, eTiposMensajesActualizador.eError)
                Else
                    RaiseEvent TerminaPaso(ePasosActualizador.Recompilacion, eTiposMensajesActualizador.eInformacion)
                End If

                If vNumeroErrores <> vNumeroErroresFinal Then
                    Return True
                End If

            End If

            ' In automatic mode the temporary database is dropped here through Termina, as the
            ' status text announces.
            If Me.ModoAutomatico Then

                ActualizaEstado("Borrando base de datos temporal", 0)

                Termina()

            End If

            ActualizaEstado("", 0)

            ' Data comparison applies only to IC databases. For any other database the step is
            ' marked done and the method returns True here, without reaching the version change
            ' below.
            If Opciones.ComparacionDatos Then

                If EsIC() Then

                    If pOpciones.ComparacionDatos = False Then

                        vNumeroErrores = CuentaErrores()
                        If EsIC() Then

                            RaiseEvent IniciaPaso(ePasosActualizador.ComparacionDatos)

                            ActualizaEstado("Ejecutando Comparación Datos", 0)
                            Try
                                ' An exception from ComparaDatos is stored as an error, and the
                                ' step still gets marked done.
                                ComparaDatos()
                            Catch ex As Exception
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ComparacionDatos, "", ex.Message, ""))
                            End Try

                            ActualizaEstado("", 0)

                            pOpciones.ComparacionDatos = True

                        End If

                        vNumeroErroresFinal = CuentaErrores()

                        If vNumeroErrores <> vNumeroErroresFinal Then
                            RaiseEvent TerminaPaso(ePasosActualizador.ComparacionDatos, eTiposMensajesActualizador.eError)
                        Else
                            RaiseEvent TerminaPaso(ePasosActualizador.ComparacionDatos, eTiposMensajesActualizador.eInformacion)
                        End If

                        ' The method also returns before the data update while
                        ' DiferenciasConflicto holds rows, even when no new errors were logged.
                        If vNumeroErrores <> vNumeroErroresFinal Or DiferenciasConflicto.Rows.Count > 0 Then
                            Return True
                        End If

                    End If

                Else
                    pOpciones.ComparacionDatos = True
                    Return True
                End If

            End If

            If Opciones.ActualizacionDatos Then

                If EsIC() Then

                    If pOpciones.ActualizacionDatos = False Then

                        vNumeroErrores = CuentaErrores()
                        If EsIC() Then

                            RaiseEvent IniciaPaso(ePasosActualizador.ActualizacionDatos)

                            ActualizaEstado("Ejecutando Actualización Datos", 0)

                            Try
                                ' A False result from AplicaDiferencias ends the step as an error
                                ' without setting its flag, so the next call tries again. An
                                ' exception is logged instead and then caught by the error count
                                ' below.
                                If AplicaDiferencias() Then
                                    pOpciones.ActualizacionDatos = True
                                Else
                                    RaiseEvent TerminaPaso(ePasosActualizador.ActualizacionDatos, eTiposMensajesActualizador.eError)
                                    Return True
                                End If
                            Catch ex As Exception
                                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eError, ePasosActualizador.ActualizacionDatos, "", ex.Message, ""))
                            End Try

                            ActualizaEstado("", 0)

                        End If

                        vNumeroErroresFinal = CuentaErrores()

                        If vNumeroErrores <> vNumeroErroresFinal Then
                            RaiseEvent TerminaPaso(ePasosActualizador.ActualizacionDatos, eTiposMensajesActualizador.eError)
                            Return True
                        Else
                            RaiseEvent TerminaPaso(ePasosActualizador.ActualizacionDatos, eTiposMensajesActualizador.eInformacion)
                        End If

                    End If

                Else
                    ' As with the comparison step, a non-IC database marks this done and returns
                    ' at once.
                    pOpciones.ActualizacionDatos = True
                    Return True
                End If

            End If

            ' Starts as False, so the version changes only through one of the branches below.
            Dim vCambiarVersion As Boolean     'Pide confirmación para ello

            If Me.ModoAutomatico Then
                vCambiarVersion = True
            Else
                ' And binds tighter than Or, so this reads as (recompilation done on a non-IC
                ' database) or (data update done on an IC database), and only outside console
                ' mode. A console run that is not automatic never changes the version. When the
                ' versions already match, no confirmation is asked.
                If (pOpciones.Recompilacion And EsIC() = False Or pOpciones.ActualizacionDatos And EsIC()) AndAlso pModoConsola = False Then
                    If vVersionCliente = vVersionVacia Then
                        vCambiarVersion = True
                    Else
                        Dim vResp As MsgBoxResult = MsgBox("¿Desea cambiar el número de versión a " & vVersionVacia & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Actualizar")
                        vCambiarVersion = vResp = MsgBoxResult.Yes
                    End If
                End If
            End If

            If vCambiarVersion Then
                ' Stamps the empty database version on the client through zVersion, with single
                ' quotes doubled. PRODUCTO_VERSION is copied only when the reference database had
                ' a non-empty value.
                pCnCliente.ExecuteSqlWithError("EXEC zVersion '" & Replace(vVersionVacia, "'", "''") & "'")
                If vProductoVersion.Length > 0 Then
                    pCnCliente.ExecuteSql(String.Format("UPDATE LORNEVAN_Configuracion SET Valor='{0}' WHERE Parametro = 'PRODUCTO_VERSION'", Replace(vProductoVersion, "'", "''")))
                End If
                AñadeMensaje(New Mensaje(eTiposMensajesActualizador.eInformacion, ePasosActualizador.Recompilacion, pBBDDCliente, "Actualización a versión " & vVersionVacia & " finalizada", ""))

                'Una vez actualizada la versión,paso a false los flags de las transacciones realizadas. Así si pulsan el botón de Actualizar una vez justo al cambiar de versión, no vuelve a realizar todas las comprobaciones
                With pOpciones
                    .ActualizacionEstructura = False
                    .EjecucionScriptsFinales = False
                    .EjecucionScriptsPosteriores = False
                    .EjecucionScriptsPrevios = False
                    .GeneracionScriptsCliente = False
                    .Recompilacion = False
                    .RestauracionScriptsCliente = False
                    .ComparacionDatos = False
                    .ActualizacionDatos = False
                End With

                If pModoConsola = False Then
                    MsgBox("Actualización a versión " & vVersionVacia & " finalizada.", MsgBoxStyle.Information)
                End If
            End If
            Return True

        Catch ex As Exception
            ' Any exception ends the pass with False. A console run writes the message to standard
            ' error and sets the error exit code, while an interactive run shows a message box.
            If pModoConsola Then
                Console.Error.WriteLine(ex.Message)
                modPrincipal.exitCode = eExitCodes.eError
            Else
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Actualizador.Actualiza")
            End If
            Return False
        End Try
    End Function

End Class
