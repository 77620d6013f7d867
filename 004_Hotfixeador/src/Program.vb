' Command-line entry point that reads switch-style arguments into local settings, echoes the
' program name, bitness, version and arguments, and then runs exactly one of three operations
' chosen by a mode switch: generating a hotfix, applying a dacpac, or updating custom process
' parameters. Parsing fills locals that go straight to the constructor of the chosen worker class,
' whose single action is then called. Any exception from parsing or from the work is printed and
' gives exit code 1, and a normal finish gives exit code 0.
Imports Microsoft.SqlServer.Dac
Imports System.IO.Compression
Imports System.Reflection

Module Program

    ''' <summary>
    ''' Holds the value from eExitCodes that the Finally block copies into Environment.ExitCode; by
    ''' default enum numbering eExito is 0 and eError is 1.
    ''' </summary>
    Public exitCode As UInteger

    ''' <summary>
    ''' Set during parsing by /hotfix, /dacpac or /cp. If several appear the last one wins, and if
    ''' none appears Main throws before doing any work.
    ''' </summary>
    Public gModo As eModoEjecucion = eModoEjecucion.eModoNoEstablecido

    Enum eModoEjecucion
        eModoNoEstablecido = 0
        eModoDacPac
        eModoHotFix
        eModoProcesosPersonalizados
    End Enum

    Enum eExitCodes
        eExito
        eError
    End Enum

    ''' <summary>
    ''' Reports the bitness of the running process, not of the operating system: pointers are 8
    ''' bytes only in a 64-bit process, so a 32-bit process on a 64-bit machine prints x86.
    ''' </summary>
    Private Function Is64BitEnvironment() As Boolean
        Return IntPtr.Size = 8
    End Function

    <STAThread>
    Sub Main(args As String())

        Try

            Dim strRutaSrcHF As String = Nothing
            Dim strRutaDstHF As String = Nothing
            Dim strRutaScripts As String = Nothing
            Dim strFicheroScriptHF As String = Nothing
            Dim bHotFixForzado As Boolean = False
            Dim strFicheroDacpac As String = Nothing
            Dim bErrorEnDiferencia As Boolean = False
            Dim strHotfixVersion As String = Nothing
            Dim strConexionOrigen As String = Nothing
            Dim strConexionDestino As String = Nothing
            Dim strStaticDataActualizadorObjetos As String = Nothing
            ' Both timeouts default to 60 and are overwritten by /sdt and /tdt; a non-numeric
            ' value makes CInt throw, which lands in the outer Catch and yields exit code 1.
            Dim iTimeoutDacpac As Integer = 60
            Dim iTimeoutDatos As Integer = 60
            Dim bGV4 As Boolean = False
            Dim bGV5 As Boolean = False

            Dim bGeneraScript As Boolean = False
            Dim strServidor As String = Nothing
            Dim strBasedatos As String = Nothing
            Dim strUsuario As String = Nothing
            Dim strPassword As String = Nothing
            Dim bConexionWindows As Boolean = False
            Dim bCrear As Boolean = False

            ' Procedimiento Global de Tratamiento de Entrada de Parametros
            ' Bucle generico que hace el tratamiento de los posibles distintos parametros
            Dim nContador As Integer
            Dim strParametro As String
            If (args.Length > 0) Then
                ' Switches are matched case-insensitively. A switch that takes a value reads the
                ' next argument and advances nContador, so the loop's own increment skips past
                ' that value; if the switch is the last argument nothing is read and the setting
                ' keeps its default. For example, /s SRV /b DB sets strServidor and strBasedatos,
                ' and the loop body runs only for indexes 0 and 2. Unrecognised arguments are
                ' ignored.
                For nContador = 0 To args.Length - 1
                    strParametro = args(nContador)

                    ' /gv4 and /gv5 are tested first, so every other switch is handled in the Else
                    ' branch.
                    If (String.Compare(strParametro, "/gv4", True) = 0) Then
                        bGV4 = True
                    ElseIf (String.Compare(strParametro, "/gv5", True) = 0) Then
                        bGV5 = True

                    Else
                        ' Parametros para el Paso de Generacion de Hotfixeador 

                        If (String.Compare(strParametro, "/sd", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strRutaSrcHF = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/td", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strRutaDstHF = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/sdt", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                iTimeoutDacpac = CInt(args(nContador + 1))
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/hct", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                Dim iTimeoutComprimirHotfix As Integer = CInt(args(nContador + 1))
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/tdt", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                iTimeoutDatos = CInt(args(nContador + 1))
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/dd", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strRutaScripts = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/hv", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strHotfixVersion = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/fs", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strFicheroScriptHF = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/hf", True) = 0) Then
                            ' The flag is reset before reading, so a later /hf overrides an
                            ' earlier one. Only the exact text 1 turns it on; any other following
                            ' value, such as true, is still consumed and leaves it off.
                            bHotFixForzado = False
                            If args.Length - 1 >= nContador + 1 Then
                                bHotFixForzado = args(nContador + 1).Equals("1")
                                nContador = nContador + 1
                            End If
                        End If

                        ' /ed takes no value, so the counter is not advanced.
                        If (String.Compare(strParametro, "/ed", True) = 0) Then
                            bErrorEnDiferencia = True
                        End If

                        If (String.Compare(strParametro, "/scs", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strConexionOrigen = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/tcs", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strConexionDestino = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        If (String.Compare(strParametro, "/sdao", True) = 0) Then
                            If args.Length - 1 >= nContador + 1 Then
                                strStaticDataActualizadorObjetos = args(nContador + 1)
                                nContador = nContador + 1
                            End If
                        End If

                        ' Parametros para el Paso de Aplicacion del Hotfixeador por web
                        ' Añadido parametro para Gestion Procesos Personalizados

                        If (String.Compare(strParametro, "/ncs", True) <> 0) Then
                            ' Within this chain the first match wins. An argument equal to /ncs
                            ' skips the whole chain and matches nothing else, so it is ignored and
                            ' whatever follows it is read as a separate argument.
                            If (String.Compare(strParametro, "/o", True) = 0) Then
                                If args.Length - 1 >= nContador + 1 Then
                                    strFicheroDacpac = args(nContador + 1)
                                    nContador = nContador + 1
                                End If
                            ElseIf (String.Compare(strParametro, "/script", True) = 0) Then
                                bGeneraScript = True
                            ElseIf (String.Compare(strParametro, "/s", True) = 0) Then
                                If args.Length - 1 >= nContador + 1 Then
                                    strServidor = args(nContador + 1)
                                    nContador = nContador + 1
                                End If
                            ElseIf (String.Compare(strParametro, "/b", True) = 0) Then
                                If args.Length - 1 >= nContador + 1 Then
                                    strBasedatos = args(nContador + 1)
                                    nContador = nContador + 1
                                End If
                            ElseIf (String.Compare(strParametro, "/u", True) = 0) Then
                                If args.Length - 1 >= nContador + 1 Then
                                    strUsuario = args(nContador + 1)
                                    nContador = nContador + 1
                                End If
                            ElseIf (String.Compare(strParametro, "/p", True) = 0) Then
                                If args.Length - 1 >= nContador + 1 Then
                                    strPassword = args(nContador + 1)
                                    nContador = nContador + 1
                                End If
                            ElseIf (String.Compare(strParametro, "/d", True) = 0) Then
                                ' /d takes no value; /u and /p are still collected and passed on
                                ' alongside it.
                                bConexionWindows = True
                            ElseIf (String.Compare(strParametro, "/hotfix", True) = 0) Then
                                ' Mode switches only record the choice. Nothing runs until parsing
                                ' ends, so they may appear anywhere in the argument list.
                                gModo = eModoEjecucion.eModoHotFix

                            ElseIf (String.Compare(strParametro, "/dacpac", True) = 0) Then
                                gModo = eModoEjecucion.eModoDacPac

                            ElseIf (String.Compare(strParametro, "/cp", True) = 0) Then
                                gModo = eModoEjecucion.eModoProcesosPersonalizados
                            ElseIf (String.Compare(strParametro, "/crear", True) = 0) Then
                                bCrear = True
                            End If
                        End If
                    End If
                Next
            End If

            ' Procedimiento Global de Ejecucion

            Console.WriteLine(Assembly.GetExecutingAssembly.GetName.Name + If(Is64BitEnvironment(), " (x64) ", " (x86) ") + " - v" + Assembly.GetExecutingAssembly.GetName.Version.ToString)

            ' The values after /p, /scs and /tcs (the password, and connection strings that may
            ' hold one) are not shown.
            For nContador = 0 To args.Length - 1
                ' ToLower mirrors the parser's case-insensitive matching, so /P secret is masked
                ' too. The check looks only at the argument immediately before, which is the value
                ' slot the parser consumes.
                Console.WriteLine(If(nContador > 0 AndAlso {"/p", "/scs", "/tcs"}.Contains(args(nContador - 1).ToLower), "********", args(nContador)))
            Next

            ' Hotfix mode uses the generation switches (/sd, /td, /dd, /hv, /hf, /fs, /ed, /scs,
            ' /tcs, /sdao, /sdt, /tdt, /gv4, /gv5); the connection switches /s, /b, /u, /p and /d
            ' are parsed but not used here.
            If (gModo = eModoEjecucion.eModoHotFix) Then
                Dim hotfixeador As New Hotfixeador(strRutaSrcHF, strRutaDstHF, strRutaScripts, strHotfixVersion, bHotFixForzado, strFicheroScriptHF, bErrorEnDiferencia, True, strConexionOrigen, strConexionDestino, strStaticDataActualizadorObjetos, iTimeoutDacpac, iTimeoutDatos, bGV4, bGV5)
                hotfixeador.Generar()
                ' Printed only when Generar returns without throwing; a failure skips it and goes
                ' to the Catch.
                Console.WriteLine("Hotfix generado con éxito")
            ElseIf (gModo = eModoEjecucion.eModoDacPac) Then
                ' Dacpac mode uses the server, database, credential and /o file settings, plus
                ' /script and /crear.
                Dim aplicador As New Aplicador(strServidor, strBasedatos, strUsuario, strPassword, bConexionWindows, strFicheroDacpac, bGeneraScript, bCrear)
                aplicador.AplicarHotfix()
            ElseIf gModo = eModoEjecucion.eModoProcesosPersonalizados Then
                ' Receives the /o value as its file argument, the same setting dacpac mode uses,
                ' but not /script or /crear.
                Dim modificador As New ModificadorProcesos(strServidor, strBasedatos, strUsuario, strPassword, bConexionWindows, strFicheroDacpac)
                modificador.ActualizaParametrosPersonalizados()
            Else
                ' Reached when no mode switch was given, including when there are no arguments at
                ' all; the Catch prints this message and the exit code becomes 1.
                Throw New Exception("Modo de ejecución no establecido")
            End If

            ' Reached only if parsing and the chosen operation finished without an exception.
            exitCode = CUInt(eExitCodes.eExito)
        Catch ex As Exception
            ' Only the message is printed, not the stack trace or any inner exception.
            Console.WriteLine(ex.Message)
            exitCode = CUInt(eExitCodes.eError)
        Finally
            ' Runs on both paths, so the process reports 0 or 1 to its caller when Main returns.
            System.Environment.ExitCode = CInt(exitCode)
        End Try

    End Sub

End Module
