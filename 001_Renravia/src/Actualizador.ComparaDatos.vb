' Compares the database named by pBBDDVacia and the client database, each against the client's
' original tables, and sorts the differences into three result tables: changes to apply from the
' Vacia side, changes from the client side, and conflicts. ComparaDatos runs the Vacia comparator
' first and then the client one. Progress from each comparator is routed through the two handlers
' below to ActualizaEstado. Differences with TipoDiferencia below 5 are matched between the two
' sets by table, field, keys and type, while type 5 differences are checked by reading the live
' field values from both databases. Failures throw in console mode and show a message box
' otherwise.
Imports Renravia.Utilidades.Util
Imports Renravia.Datos

Partial Public Class Actualizador

    Private Sub ComparaDatos()
        Dim vDiferencias As DataTable
        Dim vFilaDif As Object
        Dim vFiltro As String
        Try

            'Creamos el comparador a Vacia
            pComparadorVacias = New Comparador(pServidor, pBBDDVacia, pUsuario, pContraseña, Comparador.eTipoTablasComparar.eTipoTablasActual, pServidor, pBBDDCliente, pUsuario, pContraseña, Comparador.eTipoTablasComparar.eTipoTablasOriginal, pConexionWindows)

            ' Both comparators use the same destination, the client database with
            ' eTipoTablasOriginal, so any matched pair of differences is expected to share
            ' ValorDestino.
            pComparadorCliente = New Comparador(pServidor, pBBDDCliente, pUsuario, pContraseña, Comparador.eTipoTablasComparar.eTipoTablasActual, pServidor, pBBDDCliente, pUsuario, pContraseña, Comparador.eTipoTablasComparar.eTipoTablasOriginal, pConexionWindows)

            ' This setting is applied only to the client comparator.
            pComparadorCliente.ComprobarEstructura = False

            'Hacemos todas las comparaciones
            Dim sError As String = ""
            ' The handler is attached before Compara so that progress raised during the comparison
            ' reaches the status display.
            AddHandler pComparadorVacias.ProgresoComparacion, AddressOf ComparaDatosVacia_Progreso
            pComparadorVacias.Compara(sError)
            ' Compara reports failure through sError, and any non-empty text clears the status and
            ' stops before the client comparison runs.
            If sError <> "" Then
                ActualizaEstado("", 0)
                If pModoConsola Then
                    Throw New Exception("Actualizador.ComparaDatos:" & sError)
                Else
                    MsgBox("ComparaDatos:" & sError)
                End If
                Exit Sub
            End If


            'Las comparaciones de cliente
            AddHandler pComparadorCliente.ProgresoComparacion, AddressOf ComparaDatosCliente_Progreso
            ' The string is reset so that an earlier value cannot be mistaken for a client
            ' comparison failure.
            sError = ""
            pComparadorCliente.Compara(sError)
            If sError <> "" Then
                ActualizaEstado("", 0)
                If pModoConsola Then
                    Throw New Exception("Actualizador.ComparaDatos:" & sError)
                Else
                    MsgBox("ComparaDatos:" & sError)
                End If
                Exit Sub
            End If

            ActualizaEstado("Analizando Diferencias", 0)
            ' ToTable produces detached copies, so the OkOrigen edits below do not touch the
            ' comparators' own DataSets.
            Dim vtn As DataTable = New DataView(pComparadorVacias.Diferencias.Tables("Diferencias"), "TipoDiferencia < 5", "", DataViewRowState.CurrentRows).ToTable()
            Dim vtc As DataTable = New DataView(pComparadorCliente.Diferencias.Tables("Diferencias"), "TipoDiferencia < 5", "", DataViewRowState.CurrentRows).ToTable()
            ' DameTablaDiferencias supplies the empty tables whose nine-column layout the Rows.Add
            ' calls below fill positionally.
            Dim vDifAplicarVacia As DataTable = pComparadorVacias.DameTablaDiferencias()
            Dim vDifAplicarCliente As DataTable = pComparadorCliente.DameTablaDiferencias()
            Dim vDifAplicarConflicto As DataTable = pComparadorVacias.DameTablaDiferencias()

            ' When only the Vacia side differs, every filtered row is taken as-is and marked
            ' OkOrigen, and the jump skips both matching loops and the type 5 pass. For example, 3
            ' rows against 0 yields 3 rows to apply. If both sides are empty, control falls
            ' through to the loops, which do nothing, and the type 5 pass still runs.
            If vtn.Rows.Count > 0 And vtc.Rows.Count = 0 Then
                vDifAplicarVacia = vtn
                For Each vFilaDif In vDifAplicarVacia.Rows
                    vFilaDif("OkOrigen") = True
                Next
                GoTo LFin
            End If

            ' This is the mirror shortcut for client-only differences, which also skips the type 5
            ' pass.
            If vtn.Rows.Count = 0 And vtc.Rows.Count > 0 Then
                vDifAplicarCliente = vtc
                For Each vFilaDif In vDifAplicarCliente.Rows
                    vFilaDif("OkOrigen") = True
                Next
                GoTo LFin
            End If

            For Each vRN As DataRow In vtn.Rows
#Disable Warning BC42016
                ' The expression finds the client difference for the same cell. DBNull keys become
                ' IS NULL because a comparison with NULL never matches in a DataTable expression.
                ' BC42016 is silenced because IIf returns Object, which is then concatenated.
                vFiltro = "Tabla = " & SQLString(vRN("Tabla")) & " AND Campo = " & SQLString(vRN("Campo")) & " AND " & IIf(IsDBNull(vRN("ClaveOrigen")), "ClaveOrigen IS NULL", "ClaveOrigen = " & SQLString(vRN("ClaveOrigen"))) & " AND " & IIf(IsDBNull(vRN("ClaveDestino")), "ClaveDestino IS NULL", "ClaveDestino = " & SQLString(vRN("ClaveDestino"))) & " AND " & "TipoDiferencia = " & SQLString(vRN("TipoDiferencia"))
#Enable Warning BC42016
                Dim vFilas() As DataRow = vtc.Select(vFiltro)
                ' With no client counterpart, the change exists only on the Vacia side and is
                ' queued with the origin flag True and the client flag False.
                If vFilas.Length = 0 Then
                    Try
                        vDifAplicarVacia.Rows.Add(vRN("Tabla"), vRN("Campo"), vRN("ClaveOrigen"), vRN("ClaveDestino"), vRN("TipoDiferencia"), True, vRN("ValorOrigen"), False, vRN("ValorDestino"))
                    Catch ex As Exception
                        If pModoConsola Then
                            Throw New Exception("Actualizador.ComparaDatos: Error al comprar diferencias. " & ex.Message)
                        Else
                            MsgBox("ComparaDatos: Error al comparar diferencias. " & ex.Message)
                        End If
                    End Try
                Else
                    ' A matched pair must share its destination value, and a mismatch aborts the
                    ' whole comparison without publishing any results.
                    If vRN("ValorDestino") <> vFilas(0)("ValorDestino") Then
                        If pModoConsola Then
                            Throw New Exception("ComparaDatos: Error de comparación.")
                        Else
                            MsgBox("ComparaDatos: Error de comparación.")
                        End If
                        Exit Sub
                    Else
                        ' The destination is the same but the origin values differ, so both sides
                        ' changed the same cell and the pair is recorded as a conflict.
                        If vRN("ValorOrigen") <> vFilas(0)("ValorOrigen") Then
                            Try
                                Dim vOkCliente As Boolean = False
                                Dim vOkVacia As Boolean = False
                                ' The preferred resolution is read from
                                ' Actualizador_Comparador_Acciones through pCnVacia. Only a
                                ' numeric value sets a flag, so a missing row or non-numeric text
                                ' leaves both flags False and the conflict unresolved.
                                Dim vSTipoAccion As String = CType(pCnVacia.Valor("SELECT TipoAccion FROM Actualizador_Comparador_Acciones WHERE Tabla = " & SQLString(vRN("Tabla")) & " AND Campo = " & SQLString(vRN("Campo")) & " AND TipoDiferencia =" & vRN("TipoDiferencia")), String)
                                If IsNumeric(vSTipoAccion) Then
                                    Dim vTipoAccion As Comparador.eTiposAcciones = vSTipoAccion
                                    Select Case vTipoAccion
                                        Case Comparador.eTiposAcciones.NoRealizarAccion
                                        Case Comparador.eTiposAcciones.EstablecerValorVacia
                                            vOkVacia = True
                                        Case Comparador.eTiposAcciones.EstablecerValorCliente
                                            vOkCliente = True
                                    End Select
                                End If
                                ' The conflict row carries the Vacia origin value in the seventh
                                ' position and the client origin value in the ninth, each paired
                                ' with its own flag.
                                vDifAplicarConflicto.Rows.Add(vRN("Tabla"), vRN("Campo"), vRN("ClaveOrigen"), vRN("ClaveDestino"), vRN("TipoDiferencia"), vOkVacia, vRN("ValorOrigen"), vOkCliente, vFilas(0)("ValorOrigen"))
                            Catch ex As Exception
                                If pModoConsola Then
                                    Throw New Exception("ComparaDatos: Error al comparar diferencias")
                                Else
                                    MsgBox("ComparaDatos: Error al comparar diferencias")
                                End If
                            End Try
                        End If
                    End If
                End If
            Next

            ' This second pass only adds client differences with no Vacia counterpart. Matched
            ' pairs were already checked, and recorded as conflicts, in the first loop.
            For Each vRN As DataRow In vtc.Rows
#Disable Warning BC42016
                vFiltro = "Tabla = " & SQLString(vRN("Tabla")) & " AND Campo = " & SQLString(vRN("Campo")) & " AND " & IIf(IsDBNull(vRN("ClaveOrigen")), "ClaveOrigen IS NULL", "ClaveOrigen = " & SQLString(vRN("ClaveOrigen"))) & " AND " & IIf(IsDBNull(vRN("ClaveDestino")), "ClaveDestino IS NULL", "ClaveDestino = " & SQLString(vRN("ClaveDestino"))) & " AND " & "TipoDiferencia = " & SQLString(vRN("TipoDiferencia"))
#Enable Warning BC42016
                Dim vFilas() As DataRow = vtn.Select(vFiltro)
                If vFilas.Length = 0 Then
                    Try
                        vDifAplicarCliente.Rows.Add(vRN("Tabla"), vRN("Campo"), vRN("ClaveOrigen"), vRN("ClaveDestino"), vRN("TipoDiferencia"), True, vRN("ValorOrigen"), False, vRN("ValorDestino"))
                    Catch ex As Exception
                        If pModoConsola Then
                            Throw New Exception("ComparaDatos: Error al comparar diferencias")
                        Else
                            MsgBox("ComparaDatos: Error al comparar diferencias")
                        End If
                    End Try
                Else
                    ' This is the same destination check as in the first loop, applied from the
                    ' client side.
                    If vRN("ValorDestino") <> vFilas(0)("ValorDestino") Then
                        If pModoConsola Then
                            Throw New Exception("ComparaDatos: Error de comparación.")
                        Else
                            MsgBox("ComparaDatos: Error de comparación.")
                        End If
                        Exit Sub
                    Else
                        If vRN("ValorOrigen") <> vFilas(0)("ValorOrigen") Then
                        End If
                    End If
                End If
            Next

            vDiferencias = New DataView(pComparadorVacias.Diferencias.Tables("Diferencias"), "TipoDiferencia = 5 AND ClaveOrigen <> '<Todos>'", "", DataViewRowState.CurrentRows).ToTable()
            Dim vIncluir As Boolean
            For Each vRN As DataRow In vDiferencias.Rows
                vIncluir = False

                Dim vValorCampoVacia = Nothing
                Dim vValorCampoCliente = Nothing

                ' If the column does not exist in the client table, the difference is included
                ' without reading any values.
                If IsBlank(gCnCliente.Valor("SELECT Name FROM sys.columns WHERE object_id=object_id(" & SQLString(vRN("Tabla")) & ") and name = " & SQLString(vRN("Campo")))) Then
                    vIncluir = True
                Else
                    Try
                        ' ClaveOrigen is used directly as the WHERE condition, and any query error
                        ' marks the difference for inclusion.
                        vValorCampoVacia = gCnVacia.Valor("SELECT " & vRN("Campo") & " FROM " & vRN("Tabla") & " WHERE " & vRN("ClaveOrigen"))
                        vValorCampoCliente = gCnCliente.Valor("SELECT " & vRN("Campo") & " FROM " & vRN("Tabla") & " WHERE " & vRN("ClaveOrigen"))

                    Catch ex As Exception
                        vIncluir = True
                    End Try
                End If
                If Not vIncluir Then
                    ' The difference is included unless both values are present and Equals reports
                    ' them equal. For example, 5 against 5 is skipped, 5 against 7 is included,
                    ' and Nothing against anything is included.
                    If vValorCampoVacia IsNot Nothing And vValorCampoCliente Is Nothing Then
                        vIncluir = True
                    ElseIf vValorCampoVacia Is Nothing And vValorCampoCliente IsNot Nothing Then
                        vIncluir = True
                    ElseIf vValorCampoVacia Is Nothing And vValorCampoCliente Is Nothing Then
                        vIncluir = True
                    Else
                        If Not vValorCampoCliente.Equals(vValorCampoVacia) Then
                            vIncluir = True
                        End If
                    End If
                End If
                If vIncluir Then
                    ' A DataRow field is never Nothing, only DBNull at worst, so this fallback
                    ' guarantees GetType has an object to call on.
                    If vValorCampoCliente Is Nothing Then
                        vValorCampoCliente = vRN("ValorDestino")
                    End If
                    ' SQLResultado receives the runtime type name together with the client value,
                    ' which goes into the last column.
                    vDifAplicarVacia.Rows.Add(vRN("Tabla"), vRN("Campo"), vRN("ClaveOrigen"), vRN("ClaveDestino"), vRN("TipoDiferencia"), True, vRN("ValorOrigen"), False, SQLResultado(vValorCampoCliente.GetType.Name, vValorCampoCliente))
                End If
            Next

' This point is reached both by the two shortcuts and after the full analysis.
LFin:
            ' The complete, unfiltered comparator tables are published alongside the three derived
            ' tables.
            DiferenciasVacia = pComparadorVacias.Diferencias.Tables("Diferencias")
            DiferenciasCliente = pComparadorCliente.Diferencias.Tables("Diferencias")
            DiferenciasAplicarVacia = vDifAplicarVacia
            DiferenciasAplicarCliente = vDifAplicarCliente
            DiferenciasConflicto = vDifAplicarConflicto

            ' AcceptChanges turns every added row into Unchanged, so later RowState checks will
            ' not see these rows as Added.
            DiferenciasAplicarVacia.AcceptChanges()
            DiferenciasAplicarCliente.AcceptChanges()
            DiferenciasConflicto.AcceptChanges()
            ActualizaEstado("", 0)
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ComparaDatos:" & ex.Message)
            Else
                MsgBox("ComparaDatos: Error de comparación." & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The percentage is computed as a Double. For example, aValor 30 with aMaximo 120 gives 25.
    ''' </summary>
    Private Sub ComparaDatosVacia_Progreso(ByVal aValor As Long, ByVal aMaximo As Integer)
        Try
            ActualizaEstado("Comparando Configuración Versión", (100 * aValor) / aMaximo)
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ComparaDatosVacia_Progreso:" & ex.Message)
            Else
                MsgBox("ComparaDatosVacia_Progreso:" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This is the same calculation as the Vacia handler, but with the client comparison label.
    ''' </summary>
    Private Sub ComparaDatosCliente_Progreso(ByVal aValor As Long, ByVal aMaximo As Integer)
        Try
            ActualizaEstado("Comparando Configuración Cliente", (100 * aValor) / aMaximo)
        Catch ex As Exception
            If pModoConsola Then
                Throw New Exception("Actualizador.ComparaDatosCliente_Progreso:" & ex.Message)
            Else
                MsgBox("ComparaDatosCliente_Progreso:" & ex.Message)
            End If
        End Try
    End Sub

End Class
