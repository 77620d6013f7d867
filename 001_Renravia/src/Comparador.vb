Imports Renravia.Datos
Imports Renravia.Utilidades.Util

Public Class Comparador

    ''' <summary>
    ''' Result dataset, rebuilt by GeneraEstructura on each Compara. Diferencias holds one row per
    ''' difference, DiferenciasTablas and DiferenciasCampos hold the distinct table and field names
    ''' used for filtering, and DiferenciasTipos maps difference numbers to labels.
    ''' </summary>
    Private dsDiferencias As DataSet

    ''' <summary>
    ''' Configuration read from the source database. Tablas lists the tables and their comparison
    ''' filter. Campos marks per field whether it is a key (Clave), compared by value (ComparaValor)
    ''' or compared through a reference (ComparaRelacion). Relaciones maps a referencing field to
    ''' the table and field it points to, optionally only when FiltroRelacion matches the row.
    ''' </summary>
    Private dsEstructura As DataSet
    ''' <summary>
    ''' Loaded copies of both databases, one DataTable per configured table that loaded, named after
    ''' the configured table even when the zVersion_ table was read. A configured table absent from
    ''' one of these datasets is what later counts as a missing table.
    ''' </summary>
    Private dsOrigen As DataSet
    Private dsDestino As DataSet
    ''' <summary>
    ''' Data managers for both databases, created in Conecta; GeneraScriptActualiza also uses them
    ''' to re-read rows straight from the databases.
    ''' </summary>
    Private gCnOrigen As Renravia.Datos.DataManager
    Private gCnDestino As Renravia.Datos.DataManager

    Private pTxtOriSrv As String
    Private pTxtOriBD As String
    Private pTxtOriUser As String
    Private ptxtOriPwd As String
    ''' <summary>
    ''' With eTipoTablasOriginal, the probes and loads that Inicializa sends to that side read the
    ''' zVersion_ table instead of the configured name.
    ''' </summary>
    Private pTipoTablaOrigen As eTipoTablasComparar

    Private pTxtDesSrv As String
    Private pTxtDesBD As String
    Private pTxtDesUser As String
    Private pTxtDesPwd As String
    Private pTipoTablaDestino As eTipoTablasComparar
    ''' <summary>
    ''' Progress counter and its maximum for ProgresoComparacion. ComparaBD resets the counter and
    ''' sets the maximum to the combined row count of both sides plus one; ComparaTablas steps the
    ''' counter once per row it iterates.
    ''' </summary>
    Private pValorComparacion As Long
    Private pTotalComparacion As Long
    Public Event ProgresoComparacion(ByVal aValor As Long, ByVal aMaximo As Integer)
    Public Event Estado(ByVal aMensaje As String, ByVal aProgreso As Integer)
    ''' <summary>
    ''' When False, Compara skips CompruebaEstructura, so structural gaps surface only as
    ''' differences found by ComparaBD.
    ''' </summary>
    Public ComprobarEstructura As Boolean = True


    ''' <summary>
    ''' Selects integrated security for both connection strings; the stored user names and passwords
    ''' are then left out of them.
    ''' </summary>
    Private pConexionWindows As Boolean

    ''' <summary>
    ''' Live results of the last Compara. The dataset is Nothing until GeneraEstructura has run and
    ''' is replaced on each run, so a reference kept by a caller from an earlier run no longer
    ''' follows the results.
    ''' </summary>
    Public ReadOnly Property Diferencias As DataSet
        Get
            Return dsDiferencias
        End Get
    End Property

    ''' <summary>
    ''' Loaded source tables, with the string-length widening applied by Inicializa.
    ''' </summary>
    Public ReadOnly Property Origen As DataSet
        Get
            Return dsOrigen
        End Get
    End Property

    ''' <summary>
    ''' Loaded destination tables; a destination table that failed to load is absent from this
    ''' dataset.
    ''' </summary>
    Public ReadOnly Property Destino As DataSet
        Get
            Return dsDestino
        End Get
    End Property

    ''' <summary>
    ''' Only stores the settings; no connection or query happens until Compara is called.
    ''' </summary>
    Public Sub New(aServidorInicial As String, aBDInicial As String, aUserInicial As String, aPwdInicial As String, aTipoTablaInicial As eTipoTablasComparar, _
                                       aServidorFinal As String, aBDFinal As String, aUserFinal As String, aPwdFinal As String, aTipoTablaFinal As eTipoTablasComparar, aConexionWindows As Boolean)
        pTxtOriSrv = aServidorInicial
        pTxtOriBD = aBDInicial
        pTxtOriUser = aUserInicial
        ptxtOriPwd = aPwdInicial

        pTxtDesSrv = aServidorFinal
        pTxtDesBD = aBDFinal
        pTxtDesUser = aUserFinal
        pTxtDesPwd = aPwdFinal

        pTipoTablaOrigen = aTipoTablaInicial
        pTipoTablaDestino = aTipoTablaFinal

        pConexionWindows = aConexionWindows

    End Sub

    ''' <summary>
    ''' Builds the two connection strings and data managers. Returns False with the exception
    ''' message, prefixed by the method name, when creating either manager throws.
    ''' </summary>
    Private Function Conecta(ByRef aError As String) As Boolean

        Try
            gCnOrigen = Nothing
            gCnDestino = Nothing
            ' The datasets start empty, so a side where no configured table loads still reports each
            ' table as missing.
            dsOrigen = New DataSet
            dsDestino = New DataSet
            Dim cnString As String = Nothing
            If pConexionWindows Then
                ' With server S and database D, integrated mode gives Data Source=S;Initial
                ' Catalog=D;Trusted_Connection=Yes; while SQL login mode adds User ID and Password
                ' instead of the trusted flag.
                cnString = "Data Source=" & pTxtOriSrv & ";Initial Catalog=" & pTxtOriBD & ";Trusted_Connection=Yes;"
            Else
                cnString = "Data Source=" & pTxtOriSrv & ";Initial Catalog=" & pTxtOriBD & ";Persist Security Info=True;User ID=" & pTxtOriUser & ";Password=" & ptxtOriPwd
            End If

            gCnOrigen = New DataManager(cnString, Renravia.Datos.eDBType.SQL, Nothing, 0)
            ' Set before any query is issued; Inicializa reads MaxLength and the script generators
            ' read PrimaryKey and AutoIncrement from the loaded tables.
            gCnOrigen.FillSchema = True
            If pConexionWindows Then
                cnString = "Data Source=" & pTxtDesSrv & ";Initial Catalog=" & pTxtDesBD & ";Trusted_Connection=Yes;"
            Else
                cnString = "Data Source=" & pTxtDesSrv & ";Initial Catalog=" & pTxtDesBD & ";Persist Security Info=True;User ID=" & pTxtDesUser & ";Password=" & pTxtDesPwd
            End If

            gCnDestino = New DataManager(cnString, Renravia.Datos.eDBType.SQL, Nothing, 0)
            gCnDestino.FillSchema = True

            Return True
        Catch ex As Exception
            aError = "Conecta: " & ex.Message

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the configured tables from both sides into dsOrigen and dsDestino. A table is loaded
    ''' only if a TOP 1 probe with the same filter returns a table, so a table whose probe returns
    ''' Nothing is left out of the dataset. The source loop has no inner Try, so an exception there
    ''' ends Inicializa with False; the destination loop catches per table and carries on.
    ''' </summary>
    Private Function Inicializa(ByRef aError As String) As Boolean

        Try

            Dim prefijoOri As String = ""
            If pTipoTablaOrigen = eTipoTablasComparar.eTipoTablasOriginal Then
                ' Original mode reads the versioned copy: table Clientes is queried as
                ' zVersion_Clientes but stored in the dataset as Clientes.
                prefijoOri = "zVersion_"
            End If
            For Each oDR As Object In dsEstructura.Tables("Tablas").Rows

                RaiseEvent Estado("Inicializando Origen:" & oDR("Tabla"), 0)

                ' FiltroComparacion is appended raw after the table name, so it must be valid SQL
                ' in that position, such as a WHERE clause.
                If gCnOrigen.DataTable("select TOP 1 * from " & prefijoOri & oDR("Tabla") & " " & oDR("FiltroComparacion").ToString, oDR("Tabla")) IsNot Nothing Then
                    ' Without a prefix, or with no filter, the filter text is used unchanged;
                    ' otherwise table names inside it are rewritten below.
                    If prefijoOri = "" OrElse oDR("FiltroComparacion").ToString = "" Then
                        dsOrigen = gCnOrigen.DataSet(dsOrigen, "select * from " & prefijoOri & oDR("Tabla") & " " & oDR("FiltroComparacion").ToString, oDR("Tabla"))
                    Else
                        'La restriccion es lo que tiene
                        Dim comArg() As String = oDR("FiltroComparacion").ToString.Split(" ")
                        ' The filter is split on single spaces and the word following each FROM is
                        ' replaced by zVersion_ plus its lower-case form, so a subquery inside the
                        ' filter also reads versioned tables. Example: WHERE Id IN (SELECT Id FROM
                        ' Pais) becomes WHERE Id IN (SELECT Id FROM zVersion_pais), with extra
                        ' spaces between the words.
                        Dim encSel As Boolean = False
                        Dim cadSQL As String = ""
                        For Each arg As String In comArg
                            Dim cadAux As String = ""
                            If encSel Then
                                cadAux = "zVersion_" & arg.ToLower
                                encSel = False
                            End If

                            If arg.Trim.ToLower = "from" Then
                                encSel = True
                            End If

                            If cadAux = "" Then
                                cadSQL = cadSQL & " " & arg & " "
                            Else
                                cadSQL = cadSQL & " " & cadAux & " "

                            End If
                        Next
                        dsOrigen = gCnOrigen.DataSet(dsOrigen, "select * from " & prefijoOri & oDR("Tabla") & " " & cadSQL, oDR("Tabla"))
                    End If
                    ' String columns with a finite length gain two characters, so MaxLength 50
                    ' becomes 52. Unlimited columns, whose MaxLength is -1 or Integer.MaxValue,
                    ' are left as they are.
                    For Each oCol As DataColumn In dsOrigen.Tables(oDR("Tabla").ToString).Columns
                        If oCol.DataType Is GetType(String) Then
                            If oCol.MaxLength > 0 And oCol.MaxLength < Integer.MaxValue Then
                                oCol.MaxLength = oCol.MaxLength + 2
                            End If
                        End If
                    Next
                End If

            Next

            ' The destination side repeats the same probe, filter rewrite, load and widening with
            ' its own prefix.
            Dim prefijoDes As String = ""
            If pTipoTablaDestino = eTipoTablasComparar.eTipoTablasOriginal Then
                prefijoDes = "zVersion_"
            End If
            For Each oDR As Object In dsEstructura.Tables("Tablas").Rows
                RaiseEvent Estado("Inicializando Destino:" & oDR("Tabla"), 0)
                ' A failure on one destination table is swallowed so the remaining tables still
                ' load; a table that was never added is later reported as missing in the
                ' destination.
                Try
                    If gCnDestino.DataTable("select TOP 1 * from " & prefijoDes & oDR("Tabla") & " " & oDR("FiltroComparacion").ToString, oDR("Tabla")) IsNot Nothing Then
                        If prefijoDes = "" OrElse oDR("FiltroComparacion").ToString = "" Then
                            dsDestino = gCnDestino.DataSet(dsDestino, "select * from " & prefijoDes & oDR("Tabla") & " " & oDR("FiltroComparacion").ToString, oDR("Tabla"))
                        Else
                            'La restriccion es lo que tiene
                            Dim comArg() As String = oDR("FiltroComparacion").ToString.Split(" ")
                            Dim encSel As Boolean = False
                            Dim cadSQL As String = ""
                            For Each arg As String In comArg
                                Dim cadAux As String = ""
                                If encSel Then
                                    cadAux = "zVersion_" & arg.ToLower
                                    encSel = False
                                End If

                                If arg.Trim.ToLower = "from" Then
                                    encSel = True
                                End If

                                If cadAux = "" Then
                                    cadSQL = cadSQL & " " & arg & " "
                                Else
                                    cadSQL = cadSQL & " " & cadAux & " "

                                End If
                            Next
                            dsDestino = gCnDestino.DataSet(dsDestino, "select * from " & prefijoDes & oDR("Tabla") & " " & cadSQL, oDR("Tabla"))
                        End If
                        For Each oCol As DataColumn In dsDestino.Tables(oDR("Tabla").ToString).Columns
                            If oCol.DataType Is GetType(String) Then
                                If oCol.MaxLength > 0 And oCol.MaxLength < Integer.MaxValue Then
                                    oCol.MaxLength = oCol.MaxLength + 2
                                End If
                            End If
                        Next

                    End If
                Catch ex As Exception

                End Try

            Next


            Inicializa = True
        Catch ex As Exception
            aError = "Inicializa: " & ex.Message
            Inicializa = False
        End Try

    End Function

    ''' <summary>
    ''' Creates the empty schema of the Diferencias table; GeneraEstructura adds one to
    ''' dsDiferencias, and the table passed to GeneraScriptActualiza is read with these columns.
    ''' ClaveOrigen and ClaveDestino hold the row filters built by DameClave, ValorOrigen and
    ''' ValorDestino hold values already formatted as SQL text, and OkOrigen and OkDestino are the
    ''' selection flags the script generators read.
    ''' </summary>
    Public Function DameTablaDiferencias() As DataTable

        Try
            Dim oDtDiferencias As New DataTable("Diferencias")
            oDtDiferencias.Columns.Add("Tabla")
            oDtDiferencias.Columns.Add("Campo")
            oDtDiferencias.Columns.Add("ClaveOrigen")
            oDtDiferencias.Columns.Add("ClaveDestino")
            oDtDiferencias.Columns.Add("TipoDiferencia", GetType(Integer))

            oDtDiferencias.Columns.Add("OkOrigen", GetType(Boolean))
            oDtDiferencias.Columns.Add("ValorOrigen")

            oDtDiferencias.Columns.Add("OkDestino", GetType(Boolean))
            oDtDiferencias.Columns.Add("ValorDestino")

            ' IdDoc numbers rows 1, 2, 3 in insertion order; AñadeDiferencia leaves it out of
            ' Rows.Add so it is filled automatically.
            oDtDiferencias.Columns.Add("IdDoc", GetType(Integer))

            oDtDiferencias.Columns("IdDoc").AutoIncrement = True
            oDtDiferencias.Columns("IdDoc").AutoIncrementSeed = 1
            oDtDiferencias.Columns("IdDoc").AutoIncrementStep = 1
            ' Descriptive columns are read-only once a row exists, while TipoDiferencia and the
            ' two Ok flags stay writable, which GeneraScriptActualiza relies on when it clears
            ' OkOrigen on its copy.
            oDtDiferencias.Columns("Tabla").ReadOnly = True
            oDtDiferencias.Columns("Campo").ReadOnly = True
            oDtDiferencias.Columns("ClaveOrigen").ReadOnly = True
            oDtDiferencias.Columns("ClaveDestino").ReadOnly = True
            oDtDiferencias.Columns("ValorOrigen").ReadOnly = True
            oDtDiferencias.Columns("ValorDestino").ReadOnly = True


            ' oKey(4) declares five slots in VB. The five-column primary key makes adding a second
            ' identical difference throw, which is why AñadeDiferencia searches for the row before
            ' adding it.
            Dim oKey(4) As DataColumn
            oKey(0) = oDtDiferencias.Columns("Tabla")
            oKey(1) = oDtDiferencias.Columns("Campo")
            oKey(2) = oDtDiferencias.Columns("ClaveOrigen")
            oKey(3) = oDtDiferencias.Columns("ClaveDestino")
            oKey(4) = oDtDiferencias.Columns("TipoDiferencia")
            oDtDiferencias.PrimaryKey = oKey

            Return oDtDiferencias
        Catch ex As Exception
            ' Errors are rethrown with the class and method name in front of the original message.
            Throw New Exception("Comparador.DameTablaDiferencias:" & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads the three configuration tables from the source connection, without the zVersion_
    ''' prefix whatever the table mode, and creates a fresh dsDiferencias with its four tables. It
    ''' must run after Conecta and before Inicializa, which iterates dsEstructura.
    ''' </summary>
    Private Function GeneraEstructura(ByRef aError As String) As Boolean

        Try

            dsEstructura = New DataSet
            dsDiferencias = New DataSet

            dsEstructura = gCnOrigen.DataSet(dsEstructura, "SELECT * FROM Actualizador_Comparador_Tablas", "Tablas")
            dsEstructura = gCnOrigen.DataSet(dsEstructura, "SELECT * FROM Actualizador_Comparador_Campos", "Campos")
            dsEstructura = gCnOrigen.DataSet(dsEstructura, "SELECT * FROM Actualizador_Comparador_Relaciones", "Relaciones")

            Dim oDtDiferencias As DataTable = DameTablaDiferencias()

            Dim oDtDiferenciasTablas As New DataTable("DiferenciasTablas")
            oDtDiferenciasTablas.Columns.Add("Tabla")

            Dim oDtDiferenciasCampos As New DataTable("DiferenciasCampos")
            oDtDiferenciasCampos.Columns.Add("Campo")

            Dim oDtDiferenciasTipos As New DataTable("DiferenciasTipos")
            oDtDiferenciasTipos.Columns.Add("Id", GetType(Integer))
            oDtDiferenciasTipos.Columns.Add("Descrip", GetType(String))

            dsDiferencias.Tables.Add(oDtDiferencias)
            dsDiferencias.Tables.Add(oDtDiferenciasTablas)
            dsDiferencias.Tables.Add(oDtDiferenciasCampos)
            dsDiferencias.Tables.Add(oDtDiferenciasTipos)

            ' Lookup for the difference filter: -1 is the (Todas) entry meaning no filter, and the
            ' other Ids are the eTiposDiferencias values stored in Diferencias.TipoDiferencia.
            oDtDiferenciasTipos.Rows.Add(-1, "(Todas)")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.RegistroNoCoincidente, "Registro no coincidente")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.RegistroNoEncontradoEnDestino, "Registro no encontrado en BBDD final")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.RegistroNoEncontradoEnOrigen, "Registro no encontrado en BBDD inicial")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.RegistroErrorIntegridadEnDestino, "Error de integridad en BBDD final")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.RegistroErrorIntegridadEnOrigen, "Error de integridad en BBDD inicial")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.CampoNoEncontradoEnDestino, "Campo no existente en BBDD final")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.CampoNoEncontradoEnOrigen, "Campo no existente en BBDD inicial")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.TablaNoEncontradaEnDestino, "Tabla no existente en BBDD final")
            oDtDiferenciasTipos.Rows.Add(eTiposDiferencias.TablaNoEncontradaEnOrigen, "Tabla no existente en BBDD inicial")

            Return True
        Catch ex As Exception
            aError = "GeneraEstructrua:" & ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Validates the configuration against the loaded data and collects one message per problem in
    ''' aError instead of stopping at the first. The result is True only when aError is still empty
    ''' at the end, so a caller passing a non-empty aError gets False. A destination table that did
    ''' not load is not reported here; ComparaBD records it as a difference.
    ''' </summary>
    Private Function CompruebaEstructura(ByRef aError As String) As Boolean

        Try
            Dim oDR As Object
            For Each oDR In dsEstructura.Tables("Tablas").Rows
                ' Source tables that did not load are reported; their field checks below are
                ' skipped by the IsNot Nothing guard.
                If dsOrigen.Tables(oDR("Tabla")) Is Nothing Then
                    aError = aError & "CompruebaEstructura: La tabla " & oDR("Tabla") & " no existe en la bbdd " & Me.pTxtOriBD & vbCrLf
                End If
                Dim oDRC As DataRow
                For Each oDRC In dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(oDR("Tabla")))
                    If dsOrigen.Tables(oDR("Tabla")) IsNot Nothing AndAlso dsOrigen.Tables(oDR("Tabla")).columns(oDRC("Campo")) Is Nothing Then
                        aError = aError & "CompruebaEstructura: El campo " & oDRC("Campo") & " de la tabla " & oDR("Tabla") & " no existe en la bbdd " & Me.pTxtOriBD & vbCrLf
                    End If
                    ' Key fields must also exist in the destination, since DameRegistroDestino
                    ' builds its search filter from them; non-key fields missing there are
                    ' recorded later as CampoNoEncontradoEnDestino.
                    If oDRC("Clave") Then
                        If dsDestino.Tables(oDR("Tabla")) IsNot Nothing Then
                            If dsDestino.Tables(oDR("Tabla")).columns(oDRC("Campo")) Is Nothing Then
                                aError = aError & "CompruebaEstructura: El campo " & oDRC("Campo") & " de la tabla " & oDR("Tabla") & " es clave y no existe en la bbdd " & Me.pTxtDesBD & vbCrLf
                            End If
                        End If
                    End If
                    ' A field compared through a reference needs at least one Relaciones row, and
                    ' both ends of each of its relations must themselves be configured in Tablas
                    ' and Campos.
                    If oDRC("ComparaRelacion") Then
                        Dim rels() As DataRow = dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(oDR("tabla")) & " AND CampoOrigen = " & SQLString(oDRC("Campo")))
                        If rels.Length = 0 Then
                            aError = aError & "CompruebaEstructura: No se ha definido relación para la tabla " & oDR("Tabla") & " y campo " & oDRC("Campo") & " en la bbdd " & Me.pTxtOriBD & vbCrLf
                        End If
                        For Each oDRR As DataRow In rels
                            If dsEstructura.Tables("Tablas").Select("Tabla = " & SQLString(oDRR("TablaOrigen"))).Length = 0 Then
                                aError = aError & "CompruebaEstructura: No existe la tabla origen " & oDRR("TablaOrigen")
                            End If
                            If dsEstructura.Tables("Tablas").Select("Tabla = " & SQLString(oDRR("TablaDestino"))).Length = 0 Then
                                aError = aError & "CompruebaEstructura: No existe la tabla destino " & oDRR("TablaDestino")
                            End If
                            If dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(oDRR("TablaOrigen")) & " And Campo = " & SQLString(oDRR("CampoOrigen"))).Length = 0 Then
                                aError = aError & "CompruebaEstructura: No existe el campo origen " & oDRR("CampoOrigen") & " de la tabla origen " & oDRR("TablaOrigen")
                            End If
                            If dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(oDRR("TablaDestino")) & " And Campo = " & SQLString(oDRR("CampoDestino"))).Length = 0 Then
                                aError = aError & "CompruebaEstructura: No existe el campo destino " & oDRR("CampoDestino") & " de la tabla destino " & oDRR("TablaDestino")
                            End If
                        Next
                    End If
                Next

                ' Reverse check on the source side: a loaded column that Campos does not list is
                ' reported, so the configuration must name every column of the table, including
                ' those compared by neither flag.
                If dsOrigen.Tables(oDR("Tabla")) IsNot Nothing Then
                    Dim oDC As DataColumn
                    For Each oDC In dsOrigen.Tables(oDR("Tabla")).columns
                        If dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(oDR("Tabla")) & " AND Campo = " & SQLString(oDC.ColumnName)).Length = 0 Then
                            aError = aError & "CompruebaEstructura: La tabla " & oDR("Tabla") & " tiene un campo " & oDC.ColumnName & " no incluido en la estructura." & vbCrLf
                        End If
                    Next
                End If
            Next
            ' Assigns the result of the comparison aError = "" to the function.
            CompruebaEstructura = aError = ""
        Catch ex As Exception
            aError = "CompruebaEstructura:" & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Fills Diferencias in two passes: first each source row is looked up in the destination
    ''' (aPrimera True), then each destination row in the source (aPrimera False). The second pass
    ''' finds rows and fields present only in the destination; differences already found in the
    ''' first pass map to the same key in AñadeDiferencia and are not stored twice. It finishes by
    ''' rebuilding the table and field filter lists.
    ''' </summary>
    Private Function ComparaBD(ByRef aError As String) As Boolean

        Try

            Dim dtDiferencias As DataTable = dsDiferencias.Tables("Diferencias")
            ' Cleared so that results of an earlier comparison are not mixed into this one.
            dtDiferencias.Clear()
            dsDiferencias.Tables("DiferenciasTablas").Clear()
            dsDiferencias.Tables("DiferenciasCampos").Clear()
            Dim totalReg As Integer = 0

            For Each oDR As Object In dsEstructura.Tables("Tablas").Rows
                If dsOrigen.Tables(oDR("Tabla")) IsNot Nothing Then totalReg = totalReg + dsOrigen.Tables(oDR("Tabla")).rows.count
                If dsDestino.Tables(oDR("Tabla")) IsNot Nothing Then totalReg = totalReg + dsDestino.Tables(oDR("Tabla")).rows.count
            Next

            pValorComparacion = 0
            ' Both passes step once per row of their first table, so the maximum is the row count
            ' of both sides. The extra one keeps the divisor above zero when both sides are empty;
            ' 120 source rows and 118 destination rows give a maximum of 239.
            pTotalComparacion = totalReg + 1

            RaiseEvent ProgresoComparacion(pValorComparacion, pTotalComparacion)

            For Each oDRtabla As Object In dsEstructura.Tables("Tablas").Rows

                Dim dtOri As DataTable = dsOrigen.Tables(oDRtabla("Tabla"))
                Dim dtDes As DataTable = dsDestino.Tables(oDRtabla("Tabla"))
                If dtOri Is Nothing Then
                    AñadeDiferencia(dtDiferencias, oDRtabla("Tabla"), "<Todos>", "<Todos>", "<Todos>", "<Tabla no existente>", "<Tabla Completa>", True, eTiposDiferencias.TablaNoEncontradaEnOrigen)
                ElseIf dtDes Is Nothing Then
                    AñadeDiferencia(dtDiferencias, oDRtabla("Tabla"), "<Todos>", "<Todos>", "<Todos>", "<Tabla Completa>", "<Tabla no existente>", True, eTiposDiferencias.TablaNoEncontradaEnDestino)
                Else
                    ComparaTablas(dtOri, dtDes, dtDiferencias, True)
                End If

            Next

            For Each oDR As Object In dsEstructura.Tables("Tablas").Rows
                Dim dtDes As DataTable = dsDestino.Tables(oDR("Tabla"))
                Dim dtOri As DataTable = dsOrigen.Tables(oDR("Tabla"))
                ' Here a table missing in the destination is passed as TablaNoEncontradaEnOrigen
                ' with aPrimera False. AñadeDiferencia swaps it to TablaNoEncontradaEnDestino and
                ' swaps the values back, giving the same key as in the first pass, so nothing new
                ' is added; the ElseIf branch mirrors this for a table missing in the source.
                If dtDes Is Nothing Then
                    AñadeDiferencia(dtDiferencias, oDR("Tabla"), "<Todos>", "<Todos>", "<Todos>", "<Tabla no existente>", "<Tabla Completa>", False, eTiposDiferencias.TablaNoEncontradaEnOrigen)
                ElseIf dtOri Is Nothing Then
                    AñadeDiferencia(dtDiferencias, oDR("Tabla"), "<Todos>", "<Todos>", "<Todos>", "<Tabla Completa>", "<Tabla no existente>", False, eTiposDiferencias.TablaNoEncontradaEnDestino)
                Else
                    ComparaTablas(dtDes, dtOri, dtDiferencias, False)
                End If
            Next

            ' Runs after both passes so the filter lists reflect the full Diferencias table; the
            ' field list starts without a table filter.
            SelectDistinctTablas()
            SelectDistinctCampos("")

            Return True
        Catch ex As Exception
            aError = "Compara:" & ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Equality that treats two DBNull values as equal and a single DBNull as different; otherwise
    ''' it falls back to VB's late-bound = on the two objects.
    ''' </summary>
    Private Function ComparaValorBD(ByVal A As Object, ByVal B As Object) As Boolean
        If A Is DBNull.Value And B Is DBNull.Value Then Return True
        If A Is DBNull.Value Or B Is DBNull.Value Then Return False
        Return (A = B)
    End Function
    ''' <summary>
    ''' Lists distinct Tabla values for a filter: (Todas) first, then the differences sorted by
    ''' Tabla, adding a value whenever it changes from the previous one. Rows with Tabla B, A, B
    ''' sort to A, B, B and give (Todas), A, B.
    ''' </summary>
    Public Sub SelectDistinctTablas()
        dsDiferencias.Tables("DiferenciasTablas").Clear()

        dsDiferencias.Tables("DiferenciasTablas").Rows.Add("(Todas)")
        Dim oLast As Object = Nothing
        For Each oDR As DataRow In dsDiferencias.Tables("Diferencias").Select("", "Tabla")
            If oLast Is Nothing OrElse Not ComparaValorBD(oLast, oDR("Tabla")) Then
                oLast = oDR("Tabla")
                dsDiferencias.Tables("DiferenciasTablas").Rows.Add(oLast)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Same technique for Campo. An empty aTabla lists the fields of every table, otherwise only
    ''' those of that table, so a caller can refresh the list when a table is chosen.
    ''' </summary>
    Public Sub SelectDistinctCampos(ByVal aTabla As String)
        dsDiferencias.Tables("DiferenciasCampos").Clear()
        dsDiferencias.Tables("DiferenciasCampos").Rows.Add("(Todas)")
        Dim oLast As Object = Nothing
        Dim rest As String = ""
        If aTabla <> "" Then
            rest = "Tabla = " & SQLString(aTabla)
        End If
        For Each oDR As DataRow In dsDiferencias.Tables("Diferencias").Select(rest, "Campo")
            If oLast Is Nothing OrElse Not ComparaValorBD(oLast, oDR("Campo")) Then
                oLast = oDR("Campo")
                dsDiferencias.Tables("DiferenciasCampos").Rows.Add(oLast)
            End If

        Next

    End Sub
    ''' <summary>
    ''' aPrimera True searches dsDestino and False searches dsOrigen. The row passed in normally
    ''' belongs to the other dataset, and its references are resolved there. A row of the searched
    ''' dataset finds itself.
    ''' </summary>
    Private Function DameRegistroDestino(ByVal aDtDiferencias As DataTable, ByVal aRow As DataRow, ByVal aPrimera As Boolean) As DataRow

        ' Builds a filter over the key fields of the row's table and returns the first row of the
        ' searched table that matches it, or Nothing. Value keys are compared literally; reference
        ' keys are translated so that a foreign id becomes the id of the row with the same key in
        ' the searched dataset.
        Dim rTest As DataRow
        Try

            Dim tabla As String = aRow.Table.TableName
            Dim rest As String = ""

            Dim oDs As DataSet = Nothing
            If aPrimera Then
                oDs = dsDestino
            Else
                oDs = dsOrigen
            End If
            Dim filas() As DataRow

            ' Key fields come from Campos with Clave set. With none configured the filter stays
            ' empty, the Select below returns every row and the first one is taken.
            Dim oDRRC() As DataRow = dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(tabla) & " AND Clave = 1")
            For Each oDRCC As DataRow In oDRRC
                If rest <> "" Then
                    rest = rest & " AND "
                End If
                If aRow(oDRCC("Campo")) Is DBNull.Value Then
                    rest = rest & oDRCC("Campo") & " IS NULL "
                ElseIf oDRCC("ComparaValor") Then
                    rest = rest & oDRCC("Campo") & " = " & SQLResultado(aRow.Table.Columns(oDRCC("Campo")).DataType.Name, aRow(oDRCC("Campo")))

                Else
                    ' Reference key: the referenced row is found in the row's own dataset, its key
                    ' is looked up in the searched dataset, and the id found there goes into the
                    ' filter. Example: Lineas is keyed on IdFactura and Numero, and IdFactura
                    ' points to Facturas.Id, with Facturas keyed on Codigo. A source row with
                    ' IdFactura 7 and Numero 2 finds Facturas row 7 with Codigo F1, which matches
                    ' destination Facturas row 12, so the filter asks for IdFactura 12 and Numero
                    ' 2.
                    Dim camD As String = ""
                    Dim tabD As String = ""
                    Dim restD As String = ""

                    For Each oDRRelaciones As DataRow In dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(tabla) & _
                        " And CampoOrigen = " & SQLString(oDRCC("Campo")))

                        Dim bAñadeRestriccion As Boolean = False

                        ' A relation with FiltroRelacion applies only when the row meets that
                        ' filter. The row is copied into an empty clone of its table so the filter
                        ' is tested against this row alone; when it does not match, the relation
                        ' is skipped.
                        If Not IsBlank(oDRRelaciones("FiltroRelacion")) Then
                            Dim dt As DataTable = aRow.Table.Clone
                            Dim oDR As DataRow = dt.NewRow
                            For Each oDC As DataColumn In dt.Columns
                                oDR(oDC.ColumnName) = aRow(oDC.ColumnName)
                            Next
                            dt.Rows.Add(oDR)
                            If dt.Select(oDRRelaciones("FiltroRelacion")).Length <> 1 Then
                                bAñadeRestriccion = True
                            End If
                        End If

                        ' Applying relations are combined with AND on the referenced table; tabD
                        ' and camD keep the values of the last applying relation.
                        If Not bAñadeRestriccion Then
                            tabD = oDRRelaciones("TablaDestino")
                            camD = oDRRelaciones("CampoDestino")
                            If restD <> "" Then
                                restD = restD & " AND "
                            End If
                            restD = restD & oDRRelaciones("CampoDestino") & " = " & _
                                SQLResultado(aRow(oDRCC("Campo")).GetType.Name, aRow(oDRCC("Campo")))
                        End If
                    Next

                    ' The referenced row is searched in the dataset aRow belongs to, using aRow's
                    ' raw id.
                    Dim orows() As DataRow = aRow.Table.DataSet.Tables(tabD).Select(restD)
                    ' A dangling reference is recorded as an integrity error and Nothing is
                    ' returned, so the caller treats the row as unmatched.
                    If orows.Length = 0 Then
                        AñadeDiferencia(aDtDiferencias, aRow.Table.TableName, "<Todos>", DameClave(aRow), _
                            "NULL", "<Error de integridad>", "<No evaluado>", aPrimera, eTiposDiferencias.RegistroErrorIntegridadEnOrigen)
                        Return Nothing
                    ElseIf orows.Length <> 1 Then
                        Throw New Exception("DameRegistroDestino: No se encontro la relación por clave ajena")

                    End If
                    ' The referenced row is identified in the searched dataset by its own key and
                    ' must match exactly once; the camD value of that match becomes the translated
                    ' id.
                    Dim clav As String = DameClave(orows(0))
                    Dim orows2() As DataRow = Nothing
                    If aPrimera Then
                        orows2 = dsDestino.Tables(tabD).Select(clav)
                    Else
                        orows2 = dsOrigen.Tables(tabD).Select(clav)
                    End If
                    If orows2.Length <> 1 Then
                        Return Nothing
                    Else
                        rest = rest & oDRCC("Campo") & " = " & _
                            SQLResultado(orows2(0)(camD).GetType.Name, orows2(0)(camD))
                    End If

                End If
            Next

            filas = oDs.Tables(tabla).Select(rest)
            If filas.Length = 0 Then
                Return Nothing
            Else
                ' With several matches the first one is returned without further checks.
                rTest = filas(0)

            End If
        Catch ex As Exception

            Throw New Exception("Comparador.DameRegistroDestino: " & ex.Message)
        End Try

        Return rTest

    End Function
    ''' <summary>
    ''' Variant used by GeneraScriptActualiza on its working copies. aRow is resolved in its own
    ''' dataset and searched in aDsDestino, so rows added to that copy earlier in the same call can
    ''' be found. Unlike the other overload it records no difference, and a missing or ambiguous
    ''' referenced row throws.
    ''' </summary>
    Private Function DameRegistroDestino(ByVal aRow As DataRow, ByVal aDsOrigen As DataSet, aDsDestino As DataSet) As DataRow

        Dim rTest As DataRow
        Try

            Dim tabla As String = aRow.Table.TableName
            Dim rest As String = ""

            Dim filas() As DataRow

            Dim oDRRC() As DataRow = dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(tabla) & " AND Clave = 1")
            For Each oDRCC As DataRow In oDRRC
                If rest <> "" Then
                    rest = rest & " AND "
                End If
                If aRow(oDRCC("Campo")) Is DBNull.Value Then
                    rest = rest & oDRCC("Campo") & " IS NULL "
                ElseIf oDRCC("ComparaValor") Then
                    rest = rest & oDRCC("Campo") & " = " & SQLResultado(aRow.Table.Columns(oDRCC("Campo")).DataType.Name, aRow(oDRCC("Campo")))

                Else
                    Dim camD As String = ""
                    Dim tabD As String = ""
                    Dim restD As String = ""

                    For Each oDRRelaciones As DataRow In dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(tabla) & _
                        " And CampoOrigen = " & SQLString(oDRCC("Campo")))

                        Dim bAñadeRestriccion As Boolean = False

                        If Not IsBlank(oDRRelaciones("FiltroRelacion")) Then
                            ' Here the relation filter is combined with aRow's key and tested
                            ' against aRow's whole table, and it must match exactly one row.
                            If aRow.Table.Select(DameClave(aRow) & " AND " & oDRRelaciones("FiltroRelacion")).Length <> 1 Then
                                bAñadeRestriccion = True
                            End If
                        End If

                        If Not bAñadeRestriccion Then
                            tabD = oDRRelaciones("TablaDestino")
                            camD = oDRRelaciones("CampoDestino")
                            If restD <> "" Then
                                restD = restD & " AND "
                            End If
                            restD = restD & oDRRelaciones("CampoDestino") & " = " & _
                                SQLResultado(aRow(oDRCC("Campo")).GetType.Name, aRow(oDRCC("Campo")))
                        End If
                    Next

                    Dim orows() As DataRow = aRow.Table.DataSet.Tables(tabD).Select(restD)
                    If orows.Length <> 1 Then
                        Throw New Exception("DameRegistroDestino: No se encontro la relación por clave ajena")

                    End If
                    Dim clav As String = DameClave(orows(0))
                    Dim orows2() As DataRow = Nothing
                    ' The referenced row's counterpart is looked up in aDsDestino, not in a
                    ' dataset of the class.
                    orows2 = aDsDestino.Tables(tabD).Select(clav)
                    If orows2.Length <> 1 Then
                        Return Nothing
                    Else
                        rest = rest & oDRCC("Campo") & " = " & _
                            SQLResultado(orows2(0)(camD).GetType.Name, orows2(0)(camD))
                    End If

                End If
            Next

            ' Returns the first match in aDsDestino, or Nothing.
            filas = aDsDestino.Tables(tabla).Select(rest)
            If filas.Length = 0 Then
                Return Nothing
            Else
                rTest = filas(0)

            End If
        Catch ex As Exception

            Throw New Exception("Comparador.DameRegistroDestino: " & ex.Message)
        End Try


        Return rTest
    End Function
    ''' <summary>
    ''' Records one difference in aDt unless an equal row already exists, which keeps the
    ''' five-column primary key from being violated. aClaveOrigen and aValorOrigen describe the row
    ''' the caller is iterating; in the second pass that is a destination row, so they are stored in
    ''' the destination columns.
    ''' </summary>
    Private Sub AñadeDiferencia(ByVal aDt As DataTable, ByVal aTabla As String, ByVal aCampo As String, ByVal aClaveOrigen As Object, ByVal aClaveDestino As Object, _
                                ByVal aValorOrigen As String, ByVal aValorDestino As String, ByVal aPrimera As Boolean, ByVal aTipoDiferencia As eTiposDiferencias)

        Try
            ' The second pass calls this with source and destination swapped. Record, field and
            ' table types are mapped back so every row is stored from the source database's point
            ' of view.
            If Not aPrimera And aTipoDiferencia = eTiposDiferencias.RegistroNoEncontradoEnDestino Then
                aTipoDiferencia = eTiposDiferencias.RegistroNoEncontradoEnOrigen
            End If
            If Not aPrimera And aTipoDiferencia = eTiposDiferencias.RegistroErrorIntegridadEnOrigen Then
                aTipoDiferencia = eTiposDiferencias.RegistroErrorIntegridadEnDestino
            End If
            ' With aPrimera False the two field types swap, and so do the two table types.
            If Not aPrimera And aTipoDiferencia = eTiposDiferencias.CampoNoEncontradoEnDestino Then
                aTipoDiferencia = eTiposDiferencias.CampoNoEncontradoEnOrigen
            ElseIf Not aPrimera And aTipoDiferencia = eTiposDiferencias.CampoNoEncontradoEnOrigen Then
                aTipoDiferencia = eTiposDiferencias.CampoNoEncontradoEnDestino
            End If
            If Not aPrimera And aTipoDiferencia = eTiposDiferencias.TablaNoEncontradaEnDestino Then
                aTipoDiferencia = eTiposDiferencias.TablaNoEncontradaEnOrigen
            ElseIf Not aPrimera And aTipoDiferencia = eTiposDiferencias.TablaNoEncontradaEnOrigen Then
                aTipoDiferencia = eTiposDiferencias.TablaNoEncontradaEnDestino
            End If
            ' The search uses the same five fields as the primary key, with the keys swapped in
            ' the second pass. Example: pass one stores Clientes, Nombre, key Id 1, key Id 5,
            ' RegistroNoCoincidente; pass two iterates the destination row and calls with the Id 5
            ' key as aClaveOrigen and the Id 1 key as aClaveDestino, the swap finds the stored row
            ' and nothing is added.
            Dim rs() As DataRow = Nothing

            If aPrimera Then
                rs = aDt.Select("Tabla = " & SQLString(aTabla) & " AND Campo = " & SQLString(aCampo) & " AND ClaveOrigen = " & SQLString(aClaveOrigen) & _
                    " AND ClaveDestino = " & SQLString(aClaveDestino) & " AND TipoDiferencia = " & aTipoDiferencia)
            Else
                rs = aDt.Select("Tabla = " & SQLString(aTabla) & " AND Campo = " & SQLString(aCampo) & " AND ClaveOrigen = " & SQLString(aClaveDestino) & _
                    " AND ClaveDestino = " & SQLString(aClaveOrigen) & " AND TipoDiferencia = " & aTipoDiferencia)

            End If
            If rs.Length = 0 Then
                If aPrimera Then
                    ' Values follow the column order; both Ok flags start False, and IdDoc, the
                    ' tenth column, is left out so it takes the next auto-increment value.
                    aDt.Rows.Add(aTabla, aCampo, aClaveOrigen, aClaveDestino, aTipoDiferencia, False, aValorOrigen, False, aValorDestino)
                Else
                    aDt.Rows.Add(aTabla, aCampo, aClaveDestino, aClaveOrigen, aTipoDiferencia, False, aValorDestino, False, aValorOrigen)
                End If

            End If

        Catch ex As Exception
            Throw New Exception("Comparador.AñadeDiferencia:" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns text identifying the row by its key fields, joined by AND. Null keys become IS NULL,
    ''' value keys become Campo = literal, and reference keys become a subquery that finds the id
    ''' through the referenced row's own key, built recursively. The text is stored as ClaveOrigen
    ''' or ClaveDestino, reused as a filter to find rows again, and written as the WHERE clause of
    ''' generated statements.
    ''' </summary>
    Private Function DameClave(ByVal aRow As DataRow) As String


        Try

            Dim tabla As String = aRow.Table.TableName
            Dim clave As String = ""

            Dim oDRRC() As DataRow = dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(tabla) & " AND Clave = 1")
            For Each oDRCC As DataRow In oDRRC
                If clave <> "" Then
                    clave = clave & " AND "
                End If
                If aRow(oDRCC("Campo")) Is DBNull.Value Then
                    clave = clave & oDRCC("Campo") & " IS NULL "
                ElseIf oDRCC("ComparaValor") Then
                    clave = clave & oDRCC("Campo") & " = " & SQLResultado(aRow.Table.Columns(oDRCC("Campo")).DataType.Name, aRow(oDRCC("Campo")))

                Else
                    Dim camD As String = ""
                    Dim tabD As String = ""
                    Dim restD As String = ""

                    ' Relations and FiltroRelacion are handled as in DameRegistroDestino: the row
                    ' is tested in a one-row clone and skipped relations add nothing.
                    For Each oDRRelaciones As DataRow In dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(tabla) & " And CampoOrigen = " & SQLString(oDRCC("Campo")))
                        Dim bAñadeRestriccion As Boolean = False
                        If Not IsBlank(oDRRelaciones("FiltroRelacion")) Then
                            Dim dt As DataTable = aRow.Table.Clone
                            Dim oDR As DataRow = dt.NewRow
                            For Each oDC As DataColumn In dt.Columns
                                oDR(oDC.ColumnName) = aRow(oDC.ColumnName)
                            Next
                            dt.Rows.Add(oDR)
                            If dt.Select(oDRRelaciones("FiltroRelacion")).Length <> 1 Then
                                bAñadeRestriccion = True
                            End If
                        End If
                        If Not bAñadeRestriccion Then
                            tabD = oDRRelaciones("TablaDestino")
                            camD = oDRRelaciones("CampoDestino")
                            If restD <> "" Then
                                restD = restD & " AND "
                            End If
                            restD = restD & oDRRelaciones("CampoDestino") & " = " & _
                                SQLResultado(aRow(oDRCC("Campo")).GetType.Name, aRow(oDRCC("Campo")))
                        End If
                    Next

                    Dim orows() As DataRow = aRow.Table.DataSet.Tables(tabD).Select(restD)
                    ' When the referenced row cannot be identified uniquely, the subquery uses the
                    ' raw id filter instead: a dangling IdFactura 7 gives IdFactura = (SELECT Id
                    ' FROM Facturas WHERE Id = 7).
                    If orows.Length <> 1 Then
                        clave = clave & oDRCC("Campo") & " = (" & "SELECT " & camD & " FROM " & tabD & " WHERE " & restD & ")"
                    Else
                        ' Recursion: the referenced row's key may itself contain references, so
                        ' subqueries nest one level per reference. For a Facturas row keyed on
                        ' Codigo the text reads IdFactura = (SELECT Id FROM Facturas WHERE Codigo
                        ' = ...).
                        Dim clav As String = DameClave(orows(0))
                        If aRow.Table.DataSet.Tables(tabD).Select(clav).Length <> 1 Then
                            'el campo es recursivo
                            clave = clave & oDRCC("Campo") & " = (" & "SELECT " & camD & " FROM " & tabD & " WHERE " & clav & ")"
                        Else
                            clave = clave & oDRCC("Campo") & " = (" & "SELECT " & camD & " FROM " & tabD & " WHERE " & clav & ")"
                        End If

                    End If

                End If
            Next

            ' Empty when the table has no key fields configured.
            Return clave
        Catch ex As Exception
            Throw New Exception("Comparador.DameClave:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Walks every row of dtOrigen, finds its counterpart in the other dataset through
    ''' DameRegistroDestino and records what differs. aPrimera tells which pass this is. In the
    ''' second pass dtOrigen is the destination table; the difference kinds passed here are written
    ''' from the iterated table's side and mapped back by AñadeDiferencia.
    ''' </summary>
    Private Sub ComparaTablas(ByVal dtOrigen As DataTable, ByVal dtDestino As DataTable, ByVal dtDiferencias As DataTable, ByVal aPrimera As Boolean)

        Try
            For Each dr As DataRow In dtOrigen.Rows

                Dim drDestino As DataRow = DameRegistroDestino(dtDiferencias, dr, aPrimera)
                If drDestino Is Nothing Then
                    ' No counterpart: one difference covers the whole record, keyed by the row's
                    ' own key with NULL for the other side.
                    AñadeDiferencia(dtDiferencias, dtOrigen.TableName, "<Todos>", DameClave(dr), "NULL", "<Registro completo>", "<Registro no existente>", aPrimera, eTiposDiferencias.RegistroNoEncontradoEnDestino)
                Else

                    ' Only fields compared by value or by reference are checked; key fields have
                    ' already been used to find the counterpart.
                    For Each oDrCampo As DataRow In dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(dtOrigen.TableName) & " AND (ComparaValor=1 OR ComparaRelacion=1)")
                        Dim val1 As Object = Nothing, Val2 As Object
                        ' A configured field missing from the iterated table; in the second pass
                        ' AñadeDiferencia turns this into a field missing in the destination.
                        If dr.Table.Columns(oDrCampo("Campo")) Is Nothing Then
                            AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), "<Todos>", "<Todos>", "<Campo no existente>", "<Campo existente>", aPrimera, eTiposDiferencias.CampoNoEncontradoEnOrigen)

                        Else
                            ' The counterpart's key is computed under its own Try, so a key that
                            ' cannot be built still leaves a readable placeholder.
                            If drDestino.Table.Columns(oDrCampo("Campo")) Is Nothing Then
                                Dim clave_ As String = ""
                                Try

                                    clave_ = DameClave(drDestino)
                                Catch ex As Exception
                                    clave_ = "<CampoNoExistente>"
                                End Try

                                AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), DameClave(dr), clave_, _
                                    SQLResultado(dr(oDrCampo("Campo")).GetType.Name, dr(oDrCampo("Campo"))), "<CampoNoExistente>", _
                                    aPrimera, eTiposDiferencias.CampoNoEncontradoEnDestino)
                            Else
                                val1 = dr(oDrCampo("Campo"))
                                Val2 = drDestino(oDrCampo("Campo"))
                                ' Object.Equals is type-sensitive: a boxed Integer 5 and a boxed
                                ' Long 5 differ, so a column typed differently in the two
                                ' databases shows as a mismatch. Two DBNull values are equal.
                                If oDrCampo("ComparaValor") AndAlso Not val1.Equals(Val2) Then
                                    AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), DameClave(dr), DameClave(drDestino), _
                                        SQLResultado(val1.GetType.Name, val1), SQLResultado(Val2.GetType.Name, Val2), aPrimera, eTiposDiferencias.RegistroNoCoincidente)
                                End If
                                ' Reference fields are compared through the rows they point to
                                ' rather than by raw id.
                                If oDrCampo("ComparaRelacion") Then
                                    Dim tbDestOri As String = "", restDestOri As String = "", restDestDes As String = ""
                                    ' Exactly one blank value, as judged by IsBlank, is a
                                    ' mismatch; two blank values count as equal and nothing
                                    ' further is checked.
                                    If IsBlank(val1) Or IsBlank(Val2) Then
                                        If Not (IsBlank(val1) And IsBlank(Val2)) Then
                                            AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), DameClave(dr), DameClave(drDestino), _
                                                SQLResultado(val1.GetType.Name, val1), SQLResultado(Val2.GetType.Name, Val2), aPrimera, eTiposDiferencias.RegistroNoCoincidente)
                                        End If
                                    Else
                                        ' Builds one filter per side over the referenced table
                                        ' from the relations whose FiltroRelacion the iterated row
                                        ' meets: restDestOri from this row's value and restDestDes
                                        ' from the counterpart's value. A DBNull value becomes IS
                                        ' NULL.
                                        Dim rels() As DataRow = dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(dtOrigen.TableName) & " AND CampoOrigen = " & SQLString(oDrCampo("Campo")))
                                        For Each drRel As DataRow In rels
                                            'Tenemos que ver si existe el registro
                                            Dim bAñadeRestricion As Boolean = False
                                            If Not IsBlank(drRel("FiltroRelacion")) Then
                                                Dim dt As DataTable = dr.Table.Clone
                                                Dim oDR As DataRow = dt.NewRow
                                                For Each oDC As DataColumn In dt.Columns
                                                    oDR(oDC.ColumnName) = dr(oDC.ColumnName)
                                                Next
                                                dt.Rows.Add(oDR)
                                                If dt.Select(drRel("FiltroRelacion")).Length <> 1 Then
                                                    bAñadeRestricion = True
                                                End If
                                            End If
                                            If Not bAñadeRestricion Then
                                                tbDestOri = drRel("TablaDestino")
                                                If restDestOri <> "" Then restDestOri = restDestOri & " AND "
                                                If restDestDes <> "" Then restDestDes = restDestDes & " AND "
                                                If val1 Is DBNull.Value Then
                                                    restDestOri = restDestOri & drRel("CampoDestino") & " IS NULL "
                                                Else
                                                    restDestOri = restDestOri & drRel("CampoDestino") & " = " & SQLResultado(val1.GetType.Name, val1)
                                                End If
                                                If Val2 Is DBNull.Value Then
                                                    restDestDes = restDestDes & drRel("CampoDestino") & " IS NULL "
                                                Else
                                                    restDestDes = restDestDes & drRel("CampoDestino") & " = " & SQLResultado(Val2.GetType.Name, Val2)
                                                End If
                                            End If
                                        Next
                                        ' The row's own value is looked up in its own dataset and
                                        ' the counterpart's value in the counterpart's dataset, as
                                        ' the ids may differ between the two databases. The
                                        ' counterpart's related row is then taken through
                                        ' DameRegistroDestino, which finds it by its key.
                                        Dim drDestOri() As DataRow = dtOrigen.DataSet.Tables(tbDestOri).Select(restDestOri)
                                        Dim drDestDes() As DataRow = drDestino.Table.DataSet.Tables(tbDestOri).Select(restDestDes)
                                        Dim drDestinoVal2 As DataRow = Nothing
                                        ' The reference on the iterated side points nowhere, so it
                                        ' is recorded as an integrity error and nothing further is
                                        ' compared for this field.
                                        If drDestOri.Length = 0 Then
                                            'hay un error de integridad
                                            AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), DameClave(dr), "NULL", _
                                                "<Error de integridad>", "<No evaluado>", aPrimera, eTiposDiferencias.RegistroErrorIntegridadEnOrigen)
                                        ElseIf drDestDes.Length > 0 Then
                                            ' Confirms the counterpart's related row by its key; a
                                            ' Nothing result leads into the branch below.
                                            drDestinoVal2 = DameRegistroDestino(dtDiferencias, drDestDes(0), aPrimera)
                                        End If
                                        ' The counterpart has no usable related row. When the
                                        ' iterated side's related row is unique, it is checked for
                                        ' a counterpart by key and recorded as missing on the
                                        ' other side if it has none; either way the referencing
                                        ' field is recorded as a mismatch with the two raw values.
                                        If drDestinoVal2 Is Nothing Then
                                            If drDestOri.Length = 1 Then
                                                'no exite en destino, puede ser que no exista o que sea mal
                                                If DameRegistroDestino(dtDiferencias, drDestOri(0), aPrimera) Is Nothing Then
                                                    'existe en origen y no en destino, sera que no exista en destino
                                                    AñadeDiferencia(dtDiferencias, drDestOri(0).Table.TableName, "<Todos>", DameClave(drDestOri(0)), "NULL", _
                                                        "<Registro completo>", "<Registro no existente>", aPrimera, eTiposDiferencias.RegistroNoEncontradoEnDestino)
                                                End If
                                                AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), DameClave(dr), DameClave(drDestino), _
                                                SQLResultado(val1.GetType.Name, val1), SQLResultado(Val2.GetType.Name, Val2), aPrimera, eTiposDiferencias.RegistroNoCoincidente)
                                            End If
                                        Else
                                            ' Field also compared by value: every configured field
                                            ' of the referenced table present in both related rows
                                            ' is compared, and differences are recorded under the
                                            ' referencing table with the referenced rows' keys.
                                            If oDrCampo("ComparaValor") Then
                                                For Each oDrCampoCombin As DataRow In dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(tbDestOri))
                                                    If drDestOri(0).Table.Columns.Contains(oDrCampoCombin("Campo")) Then
                                                        Dim val3, val4 As Object
                                                        val3 = drDestOri(0)(oDrCampoCombin("Campo"))
                                                        If drDestinoVal2.Table.Columns(oDrCampoCombin("Campo")) Is Nothing Then
                                                            ' A field missing from the counterpart's referenced
                                                            ' table is recorded against that referenced table,
                                                            ' not against the referencing one.
                                                            AñadeDiferencia(dtDiferencias, oDrCampoCombin("Tabla"), oDrCampoCombin("Campo"), "<Todos>", "<Todos>", "<Campo existente>", "<Campo no existente>", aPrimera, eTiposDiferencias.CampoNoEncontradoEnDestino)
                                                        Else
                                                            val4 = drDestinoVal2(oDrCampoCombin("Campo"))
                                                            If oDrCampo("ComparaValor") AndAlso Not val3.Equals(val4) Then
                                                                AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampoCombin("Campo"), DameClave(drDestOri(0)), DameClave(drDestinoVal2), _
                                                                    SQLResultado(val3.GetType.Name, val3), SQLResultado(val4.GetType.Name, val4), aPrimera, eTiposDiferencias.RegistroNoCoincidente)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            Else
                                                For Each oDrCampoCombin As DataRow In dsEstructura.Tables("Campos").Select("Tabla = " & SQLString(tbDestOri) & " AND Clave=1")
                                                    If drDestOri(0).Table.Columns.Contains(oDrCampoCombin("Campo")) Then
                                                        Dim val3, val4 As Object
                                                        val3 = drDestOri(0)(oDrCampoCombin("Campo"))
                                                        If drDestinoVal2.Table.Columns(oDrCampoCombin("Campo")) Is Nothing Then
                                                            AñadeDiferencia(dtDiferencias, oDrCampoCombin("Tabla"), oDrCampoCombin("Campo"), "<Todos>", "<Todos>", "<Campo existente>", "<Campo no existente>", aPrimera, eTiposDiferencias.CampoNoEncontradoEnDestino)
                                                        Else
                                                            val4 = drDestinoVal2(oDrCampoCombin("Campo"))
                                                            If Not val3.Equals(val4) Then
                                                                AñadeDiferencia(dtDiferencias, dtOrigen.TableName, oDrCampo("Campo"), DameClave(dr), DameClave(drDestino), _
                                                                    SQLResultado(val1.GetType.Name, val1), SQLResultado(Val2.GetType.Name, Val2), aPrimera, eTiposDiferencias.RegistroNoCoincidente)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' An event is raised only when the rounded percentage changes. With a maximum of
                ' 401, the counter moving to 1 and then 2 stays at 0%; reaching 3 gives 0.75,
                ' which CInt rounds to 1%, so that step raises the event.
                Dim porcentaje As Integer = CInt(pValorComparacion / pTotalComparacion * 100)
                pValorComparacion += 1
                If porcentaje <> CInt(pValorComparacion / pTotalComparacion * 100) Then
                    RaiseEvent ProgresoComparacion(pValorComparacion, pTotalComparacion)
                End If
            Next

        Catch ex As Exception
            Throw New Exception("Comparador.ComparaTablas:" & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Runs the comparison in its required order: connections first, then the configuration that
    ''' the loading step iterates, then loading, the optional structure check and the data
    ''' comparison. The first step that fails returns False with its message in aError, and Estado
    ''' reports each step with progress 0.
    ''' </summary>
    Public Function Compara(ByRef aError As String) As Boolean

        Try

            'Conectamos
            RaiseEvent Estado("Conectando con base/s de datos", 0)
            If Not Conecta(aError) Then
                Return False
            End If
            'Generamos la tablas internas de estructura
            RaiseEvent Estado("Generando estructuras internas", 0)
            If Not GeneraEstructura(aError) Then
                Return False
            End If

            'Iniciamos la comparacion
            RaiseEvent Estado("Inicializando comparación", 0)

            If Not Inicializa(aError) Then
                Return False
            End If

            'Comprobamos que la estructura sea la misma

            RaiseEvent Estado("Comparando estructura", 0)
            If ComprobarEstructura Then
                If Not CompruebaEstructura(aError) Then
                    Return False
                End If
            End If

            'Renravia comparamos DATOS
            RaiseEvent Estado("Comparando datos", 0)
            If Not ComparaBD(aError) Then
                Return False
            End If


            Return True

        Catch ex As Exception
            aError = "Compara: " & ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Builds one script from the differences the user flagged. With aDesdeOrigen True it takes
    ''' rows with OkOrigen set and writes source values into the destination; with False it takes
    ''' OkDestino rows and goes the other way. Only value mismatches (UPDATE) and missing records
    ''' (INSERT) produce statements, and other kinds are passed over. Problems with single rows are
    ''' appended to aError while the rest go on, so True can come back with messages in aError.
    ''' </summary>
    Public Function GeneraScript(ByVal aDesdeOrigen As Boolean, ByRef aScript As String, ByRef aError As String) As Boolean

        Try

            Dim drs() As DataRow = Nothing
            Dim odsDesOri As DataSet = Nothing  'origen
            Dim odsDesDes As DataSet = Nothing  'destino

            If aDesdeOrigen Then
                drs = dsDiferencias.Tables("Diferencias").Select("OkOrigen = 1")

            Else
                drs = dsDiferencias.Tables("Diferencias").Select("OkDestino = 1")
            End If

            Dim script As String = ""

            For Each oDrDiferencia As DataRow In drs
                Dim script1 As String = ""
                Dim cab As String = ""
                Dim clave_ As String = ""

                Dim valor As Object = Nothing
                Select Case oDrDiferencia("TipoDiferencia")
                    Case eTiposDiferencias.RegistroNoCoincidente


                        ' cab names the key column of the side the values are copied from, clave_
                        ' the key column of the side being changed; odsDesOri and odsDesDes are
                        ' the matching datasets.
                        If aDesdeOrigen Then
                            cab = "ClaveOrigen"
                            clave_ = "ClaveDestino"
                            valor = oDrDiferencia("ValorOrigen")
                            odsDesOri = dsOrigen
                            odsDesDes = dsDestino

                        Else
                            cab = "ClaveDestino"
                            clave_ = "ClaveOrigen"
                            valor = oDrDiferencia("ValorDestino")
                            odsDesOri = dsDestino
                            odsDesDes = dsOrigen

                        End If

                        script1 = "UPDATE " & oDrDiferencia("Tabla") & " SET " & oDrDiferencia("Campo")

                        ' ValorOrigen and ValorDestino already hold SQL text from SQLResultado, so
                        ' the value is pasted without further quoting, and the text null in any
                        ' letter case becomes NULL.
                        If IsDBNull(valor) OrElse valor.ToString.ToLower.Equals("null") Then
                            script1 = script1 & " = NULL WHERE "
                        Else
                            script1 = script1 & " = " & valor & " WHERE "

                        End If
                        ' The row to change is found in the target dataset through its stored key,
                        ' and DameClave rebuilds its key as the WHERE clause. If the stored key
                        ' matches no row, indexing (0) throws and the whole method returns False.
                        script1 = script1 & DameClave( _
                            CType(odsDesDes.Tables(oDrDiferencia("Tabla")).Select(oDrDiferencia(clave_))(0), DataRow))


                    ' A missing record can only be inserted into the side that lacks it: from the
                    ' source for RegistroNoEncontradoEnDestino, and from the destination for
                    ' RegistroNoEncontradoEnOrigen. The opposite pairing adds a message and skips
                    ' the row.
                    Case eTiposDiferencias.RegistroNoEncontradoEnDestino, eTiposDiferencias.RegistroNoEncontradoEnOrigen
                        If Not aDesdeOrigen And oDrDiferencia("TipoDiferencia") = eTiposDiferencias.RegistroNoEncontradoEnDestino Then
                            aError = aError & "GeneraScript: Seleccionó generar un script de un registro no existente." & vbCrLf
                            Continue For
                        End If
                        If aDesdeOrigen And oDrDiferencia("TipoDiferencia") = eTiposDiferencias.RegistroNoEncontradoEnOrigen Then
                            aError = aError & "GeneraScript: Seleccionó generar un script de un registro no existente." & vbCrLf
                            Continue For
                        End If
                        If aDesdeOrigen Then
                            cab = "ClaveOrigen"
                            clave_ = "ClaveDestino"
                            odsDesOri = dsOrigen
                            odsDesDes = dsDestino

                        Else
                            cab = "ClaveDestino"
                            clave_ = "ClaveOrigen"
                            odsDesOri = dsDestino
                            odsDesDes = dsOrigen

                        End If

                        Dim cc As String = ""
                        Dim bTieneCampoCC As Boolean = False
                        ' A single-column primary key that is not auto-increment must be supplied
                        ' by the INSERT; when Campos does not list it, it is added at the end with
                        ' a MAX+1 subquery. Example: Pais with key Id and fields Codigo and Nombre
                        ' gives INSERT INTO Pais(Codigo,Nombre,Id) VALUES (...,...,(SELECT
                        ' ISNULL(MAX(Id),0)+1 FROM Pais)).
                        Dim pk() As DataColumn = CType(odsDesOri.Tables(oDrDiferencia("Tabla")), DataTable).PrimaryKey

                        If pk.Length = 1 Then
                            If Not pk(0).AutoIncrement Then
                                cc = pk(0).ColumnName
                            End If
                        End If

                        script1 = "INSERT INTO " & oDrDiferencia("Tabla") & "("

                        ' The record to copy, found by its stored key on the side it comes from.
                        Dim oDRReg As DataRow = odsDesOri.Tables(oDrDiferencia("Tabla")).Select(oDrDiferencia(cab))(0)
                        Dim str_flds As String = ""

                        ' Column list: the fields compared by value or by reference, in the order
                        ' Campos returns them. The value loop below walks the same rows in the
                        ' same order so that values line up with columns.
                        For Each oDrCampo As DataRow In dsEstructura.Tables("Campos").Select("Tabla=" & SQLString(oDrDiferencia("Tabla")))
                            If oDrCampo("ComparaValor") Or oDrCampo("ComparaRelacion") Then
                                If oDrCampo("Campo").ToString.ToLower = cc.ToLower Then
                                    bTieneCampoCC = True
                                End If
                                If str_flds = "" Then
                                    str_flds = str_flds & oDrCampo("Campo")
                                Else
                                    str_flds = str_flds & "," & oDrCampo("Campo")
                                End If
                            End If
                        Next
                        If cc <> "" And Not bTieneCampoCC Then
                            str_flds = str_flds & "," & cc
                        End If
                        script1 = script1 & str_flds & ") VALUES ("

                        str_flds = ""
                        For Each oDrCampo As DataRow In dsEstructura.Tables("Campos").Select("Tabla=" & SQLString(oDrDiferencia("Tabla")))
                            If oDrCampo("ComparaValor") Then
                                If str_flds = "" Then
                                    str_flds = str_flds & SQLResultado(oDRReg(oDrCampo("Campo")).GetType.Name, oDRReg(oDrCampo("Campo")))
                                Else
                                    str_flds = str_flds & "," & SQLResultado(oDRReg(oDrCampo("Campo")).GetType.Name, oDRReg(oDrCampo("Campo")))
                                End If
                            End If
                            ' A reference is not copied as a raw id. The referenced row is found
                            ' on the copying side and mapped to the target side through
                            ' DameRegistroDestino, and that row's CampoDestino value is inserted,
                            ' so the statement uses the target database's ids. A null reference
                            ' stays NULL.
                            If oDrCampo("ComparaRelacion") Then
                                Dim valP As Object
                                If oDRReg(oDrCampo("Campo")) Is DBNull.Value Then
                                    valP = DBNull.Value
                                Else
                                    Dim tbDestOri As String = "", restDestOri As String = "", campoDest As String = ""

                                    For Each drRel As DataRow In dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(oDRReg.Table.TableName) & " AND CampoOrigen = " & SQLString(oDrCampo("Campo")))
                                        Dim bAñadeRestricion As Boolean = False

                                        If Not IsBlank(drRel("FiltroRelacion")) Then
                                            If oDRReg.Table.Select(DameClave(oDRReg) & " AND " & drRel("FiltroRelacion")).Length <> 1 Then
                                                bAñadeRestricion = True
                                            End If
                                        End If

                                        If Not bAñadeRestricion Then

                                            tbDestOri = drRel("TablaDestino")
                                            campoDest = drRel("CampoDestino")
                                            If restDestOri <> "" Then restDestOri = restDestOri & " AND "
                                            restDestOri = restDestOri & drRel("CampoDestino") & " = " & SQLResultado(oDRReg(oDrCampo("Campo")).GetType.Name, _
                                                                                    oDRReg(oDrCampo("Campo")))
                                        End If
                                    Next
                                    Dim DrRModelo() As DataRow = odsDesOri.Tables(tbDestOri).Select(restDestOri)
                                    ' The referenced row must be unique on the copying side;
                                    ' otherwise the statement is dropped with a message and the
                                    ' field loop ends.
                                    If DrRModelo.Length <> 1 Then
                                        aError = aError & "No se pudo generar script de la tabla " & oDrCampo("tabla") & ", campo " & oDrCampo("Campo") & " , registro " & oDrDiferencia(cab) & " porque no" & _
                                            " se encontró el registro relacionado en la base de datos origen." & vbCrLf
                                        script1 = ""
                                        Exit For
                                    Else
                                        ' aDesdeOrigen doubles as aPrimera, so the search runs in
                                        ' the target side's dataset. A dangling reference can also
                                        ' add an integrity row to Diferencias here.
                                        Dim DrRDestino As DataRow = DameRegistroDestino(dsDiferencias.Tables("Diferencias"), DrRModelo(0), aDesdeOrigen)
                                        If DrRDestino Is Nothing Then
                                            aError = aError & "No se pudo generar script de la tabla " & oDrCampo("tabla") & ", campo " & oDrCampo("Campo") & " , registro " & oDrDiferencia(cab) & " ,por faltar datos en la base de datos destino." & vbCrLf
                                            script1 = ""
                                            Exit For

                                        Else
                                            valP = DrRDestino(campoDest)

                                        End If
                                    End If
                                End If
                                If str_flds = "" Then
                                    str_flds = str_flds & SQLResultado(valP.GetType.Name, valP)
                                Else
                                    str_flds = str_flds & "," & SQLResultado(valP.GetType.Name, valP)
                                End If

                            End If
                        Next
                        ' Leaves the Select after a dropped statement so that no partial INSERT is
                        ' written.
                        If script1 = "" Then Exit Select
                        If cc <> "" And Not bTieneCampoCC Then
                            str_flds = str_flds & ",(SELECT ISNULL(MAX(" & cc & "),0)+1 FROM " & oDrDiferencia("TABLA") & ")"
                        End If
                        script1 = script1 & str_flds & ")"


                End Select

                ' Statements are separated by a blank line.
                If script1 <> "" Then
                    script = script & script1 & vbCrLf & vbCrLf
                End If
            Next
            aScript = script

            Return True

        Catch ex As Exception
            aError = aError & "GeneraScript:" & ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Produces statements that bring the destination in line with the source for the differences
    ''' flagged OkOrigen, adding them to aColScripts with inserts first, then updates, then deletes.
    ''' It works on copies of the given datasets and table, so the caller's data stays untouched.
    ''' Inserts, updates and deletes are mirrored in the destination copy so that later differences
    ''' can refer to rows created earlier. It relies on the connections and configuration left by a
    ''' previous Compara and re-reads rows from both databases.
    ''' </summary>
    Public Function GeneraScriptActualiza(aDsOrigen As DataSet, aDsDestino As DataSet, aDtDiferencias As DataTable, ByRef aColScripts As Collection, ByRef aError As String) As Boolean

        Try

            Dim dsOri As DataSet = aDsOrigen.Copy
            Dim dsDes As DataSet = aDsDestino.Copy
            Dim dtDiferencias As DataTable = aDtDiferencias.Copy
            Dim colScNuevoReg As New List(Of String)
            Dim colScModifReg As New List(Of String)

            Dim colScBorReg As New List(Of String)
            'Ya procesamos todas las diferencias encontradas, renravia

            'Creamos los registros adicionales que nos hagan falta

            'o Renravia modificamos los registros que sea necesario para evitar divergencias.,
            'pues ejecutar un sript en el que  modifiquemos los c¡ampos de los registros de A para que valgan lo
            'Mismo que en B.

            Dim nIteraciones As Integer = 0
            ' nResult keeps the number of inserts the previous pass postponed. The loop repeats
            ' while inserts are postponed because a row they refer to is not yet in the
            ' destination copy, and it stops when a pass postpones none or as many as the pass
            ' before. Example: passes postponing 3, 1 and 1 inserts stop after the third.
            Dim nResult As Integer = 0
            Do
                If nIteraciones <> 0 Then
                    nResult = nIteraciones
                End If
                nIteraciones = 0
                ' Processed differences have OkOrigen cleared in the copy, so later passes see
                ' only the ones still pending.
                For Each oDReg As DataRow In dtDiferencias.Select("OkOrigen=1")

                    Dim scriptA1 As String = ""

                    Dim cab As String = "", clave_ As String = ""
                    Dim valor As Object = Nothing

                    Select Case oDReg("TipoDiferencia")
                        ' Values are written from the source into the destination; a field missing
                        ' in the destination is handled the same way as a mismatch.
                        Case eTiposDiferencias.RegistroNoCoincidente, eTiposDiferencias.CampoNoEncontradoEnDestino
                            Dim tipo As Type = Nothing
                            ' The destination column type is preferred. The source type is used
                            ' when the table or the column does not exist in the destination.
                            If dsDes.Tables.Contains(oDReg("Tabla")) AndAlso dsDes.Tables(oDReg("Tabla")).Columns.Contains(oDReg("Campo").ToString) Then
                                tipo = CType(dsDes.Tables(oDReg("Tabla")), DataTable).Columns(oDReg("Campo").ToString).DataType
                            Else
                                tipo = CType(dsOri.Tables(oDReg("Tabla")), DataTable).Columns(oDReg("Campo").ToString).DataType
                            End If


                            cab = "ClaveOrigen"
                            clave_ = "ClaveDestino"
                            valor = oDReg("ValorOrigen")

                            scriptA1 = "UPDATE " & oDReg("Tabla") & " SET " & oDReg("Campo")

                            ' Null text becomes NULL, Boolean columns are written as 1 or 0 from
                            ' CBool of the stored value, and other values are pasted as stored.
                            If IsDBNull(valor) OrElse valor.ToString.ToLower.Equals("null") Then
                                scriptA1 = scriptA1 & " = NULL WHERE "
                                valor = DBNull.Value
                            ElseIf tipo.Equals(GetType(Boolean)) Then
                                If CBool(valor) Then
                                    scriptA1 = scriptA1 & " = 1 WHERE "

                                Else
                                    scriptA1 = scriptA1 & " = 0 WHERE "
                                End If

                            Else
                                ' For a reference field with exactly one relation, the stored
                                ' value is the source id. The referenced source row is found by
                                ' that id, and the statement sets the field through a subquery on
                                ' that row's key, so the target database supplies its own id.
                                ' Example: IdPais taken from source Pais row 3 with Codigo ES
                                ' becomes IdPais = (SELECT Id FROM Pais WHERE Codigo = ...).
                                Dim drsRC() As DataRow = dsEstructura.Tables("Campos").Select("Tabla=" & SQLString(oDReg("Tabla")) & " AND Campo=" & SQLString(oDReg("Campo")))
                                If drsRC.Length = 1 Then
                                    If drsRC(0)("ComparaRelacion") = True Then
                                        Dim drdatosRelacion() As DataRow = dsEstructura.Tables("Relaciones").Select("TablaOrigen=" & SQLString(oDReg("Tabla")) & " AND CampoOrigen=" & SQLString(oDReg("Campo")))

                                        If drdatosRelacion.Length = 1 Then
                                            Dim tabla As String = drdatosRelacion(0)("TablaDestino")
                                            Dim campoRel As String = drdatosRelacion(0)("CampoDestino")
                                            Dim DrsRegRel() As DataRow = dsOri.Tables(tabla).Select(campoRel & " = " & SQLResultado(dsOri.Tables(tabla).Columns(campoRel).DataType.Name, valor))
                                            If DrsRegRel.Length = 1 Then
                                                scriptA1 = scriptA1 & " = (SELECT " & campoRel & " FROM " & tabla & " WHERE " & DameClave(DrsRegRel(0)) & ") WHERE "
                                            Else
                                                scriptA1 = scriptA1 & " = " & valor & " WHERE "
                                            End If
                                        Else
                                            scriptA1 = scriptA1 & " = " & valor & " WHERE "
                                        End If
                                    Else
                                        scriptA1 = scriptA1 & " = " & valor & " WHERE "
                                    End If
                                Else
                                    scriptA1 = scriptA1 & " = " & valor & " WHERE "
                                End If

                            End If

                            Dim oDRRegDestino As DataRow = Nothing

                            Dim ods() As DataRow = Nothing
                            Try

                                ' The row to change is found in the destination copy by its stored
                                ' key, and its rebuilt key ends the statement. An exception here,
                                ' such as no matching row or a missing table, leads to the
                                ' fallback below.
                                oDRRegDestino = dsDes.Tables(oDReg("Tabla")).Select(oDReg(clave_))(0)
                                scriptA1 = scriptA1 & DameClave(oDRRegDestino)

                            Catch ex As Exception
                                ' Fallback: the destination database is queried with the source
                                ' key. If the table exists in the copy, the first auto-increment
                                ' column whose value also occurs in the copy supplies the WHERE
                                ' clause, and the fetched row stands in as the target. Otherwise
                                ' the source key is used as it is.
                                ods = Me.gCnDestino.DataTable("SELECT * FROM " & oDReg("Tabla") & " WHERE " & oDReg(cab), CStr(oDReg("Tabla"))).Select()
                                If ods.Length > 0 Then
                                    If dsDes.Tables.Contains(oDReg("Tabla")) Then
                                        Dim str_cc As String = ""
                                        For Each oTCol As DataColumn In ods(0).Table.Columns
                                            If oTCol.AutoIncrement = True Then
                                                str_cc = oTCol.ColumnName & "=" & ods(0)(oTCol.ColumnName)
                                                Dim drsDest() As DataRow = dsDes.Tables(oDReg("Tabla").ToString).Select(str_cc)
                                                If Not (drsDest Is Nothing) AndAlso drsDest.Length > 0 Then
                                                    oDRRegDestino = ods(0)
                                                    scriptA1 = scriptA1 & str_cc
                                                    Exit For
                                                End If
                                            End If

                                        Next
                                    Else
                                        scriptA1 = scriptA1 & oDReg(cab)
                                    End If
                                End If

                            End Try
                            ' The copy is updated only where it has the column.
                            If Not (oDRRegDestino Is Nothing) Then
                                ' Only non-null values are written. Boolean columns take CBool of
                                ' the value, String columns take it without one pair of enclosing
                                ' single quotes (so 'Madrid' is stored as Madrid), and columns of
                                ' other types are left unchanged.
                                If Not valor Is DBNull.Value AndAlso dsDes.Tables(oDReg("tabla")).Columns.Contains(oDReg("Campo").ToString) Then
                                    If CType(CType(dsDes.Tables(oDReg("tabla")), DataTable).columns(oDReg("Campo")), DataColumn).DataType Is GetType(Boolean) Then
                                        oDRRegDestino.Item(CStr(oDReg("Campo"))) = CBool(valor)
                                    Else
                                        If Not valor Is DBNull.Value Then
                                            If CType(CType(dsDes.Tables(oDReg("tabla")), DataTable).columns(oDReg("Campo")), DataColumn).DataType Is GetType(String) Then
                                                If valor.ToString.StartsWith("'") And valor.ToString.EndsWith("'") Then
                                                    valor = valor.ToString.Substring(1, valor.ToString.Length - 2)
                                                End If
                                                oDRRegDestino.Item(CStr(oDReg("Campo"))) = valor
                                            End If
                                        End If

                                    End If
                                End If
                            ElseIf ods Is Nothing OrElse ods.Length = 0 OrElse dsDes.Tables.Contains(oDReg("Tabla")) Then
                                ' No target row was found anywhere, or none of the rows found is in
                                ' the copy, so the update is dropped.
                                scriptA1 = ""
                            End If

                            If Not IsBlank(scriptA1) Then colScModifReg.Add(scriptA1)
                            ' Cleared whether or not a statement was kept, so each update is
                            ' attempted in one pass only.
                            oDReg("OkOrigen") = 0
                        ' Insert case: the source record is copied into the destination, with its
                        ' references translated to the destination's rows.
                        Case eTiposDiferencias.RegistroNoEncontradoEnDestino
                            If oDReg("OkOrigen") _
                                And oDReg("TipoDiferencia") = eTiposDiferencias.RegistroNoEncontradoEnOrigen Then
                                aError = aError & "GeneraScript: Seleccionó generar un script de un registro no existente." & vbCrLf
                            Else
                                cab = "ClaveOrigen"
                                clave_ = "ClaveDestino"
                                Dim odtDes As DataTable = Nothing
                                ' A table absent from the destination copy gets an empty clone of
                                ' the source schema, so the new row and later lookups have a table
                                ' to go to.
                                odtDes = dsDes.Tables(oDReg("Tabla"))
                                If odtDes Is Nothing Then
                                    odtDes = dsOri.Tables(oDReg("Tabla").ToString).Clone()
                                    dsDes.Tables.Add(odtDes)

                                End If
                                ' oReg mirrors the inserted row in the destination copy, which
                                ' lets later differences resolve references to it.
                                Dim oReg As DataRow = odtDes.NewRow()
                                Dim cc As String = "", boolTieneCC As Boolean = False, AutoInc As Boolean = False

                                ' Here cc is taken even for an auto-increment key, but AutoInc
                                ' keeps such a key out of both the column list and the MAX+1
                                ' header.
                                Dim PK() As DataColumn = CType(dsOri.Tables(oDReg("Tabla")), DataTable).PrimaryKey
                                If PK.Length = 1 Then
                                    cc = PK(0).ColumnName
                                    AutoInc = PK(0).AutoIncrement
                                End If

                                scriptA1 = "INSERT INTO " & oDReg("Tabla") & "("

                                ' The source row is read again from the table it was loaded from (the
                                ' zVersion_ copy in original mode) with the stored source key. If it
                                ' is gone, Rows(0) throws and no scripts are returned.
                                Dim oDRReg As DataRow = gCnOrigen.DataTable("select * from " & IIf(pTipoTablaOrigen = eTipoTablasComparar.eTipoTablasOriginal, "zVersion_", "") & oDReg("Tabla") & " WHERE " & oDReg(cab), CStr(oDReg("Tabla"))).Rows(0)
                                Dim str_flds As String = ""

                                ' Same column-list rule as in GeneraScript: fields compared by
                                ' value or by reference, with the key column tracked through
                                ' boolTieneCC.
                                For Each oDrCampo As DataRow In dsEstructura.Tables("Campos").Select("Tabla=" & SQLString(oDReg("Tabla")))
                                    If oDrCampo("ComparaValor") Or oDrCampo("ComparaRelacion") Then
                                        If oDrCampo("Campo").ToString.ToLower = cc.ToLower Then
                                            boolTieneCC = True
                                        End If
                                        If str_flds = "" Then
                                            str_flds = str_flds & oDrCampo("Campo")
                                        Else
                                            str_flds = str_flds & "," & oDrCampo("Campo")
                                        End If
                                    End If
                                Next
                                If cc <> "" And Not boolTieneCC And Not AutoInc Then
                                    str_flds = str_flds & "," & cc
                                End If
                                scriptA1 = scriptA1 & str_flds & ") VALUES ("
                                str_flds = ""

                                For Each oDrCampo As DataRow In dsEstructura.Tables("Campos").Select("Tabla=" & SQLString(oDReg("Tabla")))

                                    If oDrCampo("ComparaValor") Then
                                        If str_flds = "" Then
                                            str_flds = str_flds & SQLResultado(oDRReg(oDrCampo("Campo")).GetType.Name, oDRReg(oDrCampo("Campo")))
                                        Else
                                            str_flds = str_flds & "," & SQLResultado(oDRReg(oDrCampo("Campo")).GetType.Name, oDRReg(oDrCampo("Campo")))
                                        End If
                                        ' Value fields are copied into the mirror row as well as
                                        ' into the statement.
                                        oReg(oDrCampo("Campo")) = oDRReg(oDrCampo("Campo"))

                                    End If
                                    ' A reference field is filled through a T-SQL variable. For
                                    ' each applying relation, a DECLARE and a SELECT that finds
                                    ' the referenced row by its key are put in front of the
                                    ' statement, and the variable is then used as the value. The
                                    ' variable name comes from the id filter, so a filter reading
                                    ' Id = 7 gives @Idis7 and one reading Id = -3 gives
                                    ' @IdisMENOS3.
                                    If oDrCampo("ComparaRelacion") Then
                                        Dim campoVisualizado As String = ""

                                        If oDRReg(oDrCampo("Campo")) Is DBNull.Value Then
                                            If str_flds = "" Then
                                                str_flds = str_flds & "NULL"
                                            Else
                                                str_flds = str_flds & ",NULL"
                                            End If
                                        Else
                                            Dim tbDestOri As String = "", restDestOri As String = "", campoComp As String = ""

                                            For Each drRel As DataRow In dsEstructura.Tables("Relaciones").Select("TablaOrigen = " & SQLString(oDRReg.Table.TableName) & " AND CampoOrigen = " & SQLString(oDrCampo("Campo")))
                                                Dim bAñadeRestricion As Boolean = False
                                                If Not IsBlank(drRel("FiltroRelacion")) Then
                                                    Dim dt As DataTable = oDRReg.Table.Clone
                                                    Dim oDR As DataRow = dt.NewRow
                                                    For Each oDC As DataColumn In dt.Columns
                                                        oDR(oDC.ColumnName) = oDRReg(oDC.ColumnName)
                                                    Next
                                                    dt.Rows.Add(oDR)
                                                    If dt.Select(drRel("FiltroRelacion")).Length <> 1 Then
                                                        bAñadeRestricion = True
                                                    End If
                                                End If
                                                If Not bAñadeRestricion Then

                                                    tbDestOri = drRel("TablaDestino")
                                                    campoComp = drRel("CampoDestino")
                                                    If restDestOri <> "" Then restDestOri = restDestOri & " AND "
                                                    restDestOri = restDestOri & drRel("CampoDestino") & " = " & SQLResultado(oDRReg(oDrCampo("Campo")).GetType.Name, oDRReg(oDrCampo("Campo")))
                                                    campoVisualizado = "@" & restDestOri.Replace(" ", "").Replace("=", "is").Replace("'", "")
                                                    If campoVisualizado.Contains("-") Then
                                                        campoVisualizado = campoVisualizado.Replace("-", "MENOS")
                                                    End If
                                                    ' The SELECT runs in the target database and locates
                                                    ' the referenced row by the key it has in the
                                                    ' source, so the variable receives the target's
                                                    ' CampoDestino value.
                                                    scriptA1 = "SELECT " & campoVisualizado & " = " & campoComp & " FROM " & tbDestOri & " WHERE " & DameClave(dsOri.Tables(tbDestOri).Select(restDestOri)(0)) & vbCrLf & scriptA1
                                                    scriptA1 = "DECLARE " & campoVisualizado & " VARCHAR(1000)" & vbCrLf & scriptA1
                                                End If
                                            Next
                                            ' The insert is postponed when the referenced source
                                            ' row is not unique or its counterpart is not yet in
                                            ' the destination copy. The statement is dropped, the
                                            ' pass count grows and OkOrigen stays set, so the next
                                            ' pass retries once earlier inserts have added the
                                            ' row.
                                            Dim DrRModelo() As DataRow = dsOri.Tables(tbDestOri).Select(restDestOri)
                                            If DrRModelo.Length <> 1 Then

                                                nIteraciones += 1
                                                scriptA1 = ""

                                                Exit For
                                            Else
                                                Dim DrRDestino As DataRow = DameRegistroDestino(DrRModelo(0), dsOri, dsDes)
                                                If DrRDestino Is Nothing Then

                                                    nIteraciones += 1
                                                    scriptA1 = ""
                                                    Exit For

                                                Else

                                                    ' The mirror row receives the destination's id, the
                                                    ' same value the variable will hold when the script
                                                    ' runs.
                                                    oReg(oDrCampo("campo")) = DrRDestino(campoComp)

                                                End If
                                            End If

                                            If str_flds = "" Then

                                                str_flds = str_flds & campoVisualizado

                                            Else

                                                str_flds = str_flds & "," & campoVisualizado

                                            End If

                                        End If

                                    End If
                                    ' Fields compared by neither flag are not written in the
                                    ' statement, but they are copied into the mirror row, except
                                    ' for the primary key column.
                                    If Not oDrCampo("ComparaValor") And Not oDrCampo("compararelacion") Then
                                        If oDrCampo("Campo").ToString.ToLower <> cc.ToLower Then
                                            oReg(oDrCampo("Campo")) = oDRReg(oDrCampo("Campo"))
                                        End If

                                    End If

                                Next
                                If scriptA1 = "" Then Exit Select

                                ' A single non-auto-increment key that Campos does not list is
                                ' filled by a variable named after the table and key. In the
                                ' script that variable is set to MAX+1 in the target database; in
                                ' the mirror row the key is the highest one in the copy plus one.
                                ' With a largest Id of 41 the new row gets 42, or 1 in an empty
                                ' table.
                                If cc <> "" And Not boolTieneCC And Not AutoInc Then
                                    Dim IdV As String = "@" & oDReg("TABLA") & cc
                                    Dim cabecera As String = "DECLARE " & IdV & " INT" & vbCrLf & "SELECT " & IdV & " = ISNULL(MAX(" & cc & "),0)+1 FROM " & oDReg("TABLA") & vbCrLf
                                    str_flds = str_flds & "," & IdV
                                    scriptA1 = cabecera & scriptA1
                                    Dim nuevoId As Integer = 0
                                    If dsDes.Tables(oDReg("Tabla")).rows.count = 0 Then
                                        nuevoId = 1
                                    Else
                                        nuevoId = CType(dsDes.Tables(oDReg("tabla")), DataTable).Select("", cc & " DESC")(0)(cc) + 1
                                    End If
                                    oReg(cc) = nuevoId
                                End If

                                scriptA1 = scriptA1 & str_flds & ")"

                                ' The mirror row is added before the flag is cleared, so the next
                                ' differences of this same pass can already find it.
                                odtDes.Rows.Add(oReg)
                                oDReg("OkOrigen") = 0

                                If Not IsBlank(scriptA1) Then colScNuevoReg.Add(scriptA1)
                            End If

                        ' Record present only in the destination: a DELETE keyed on its
                        ' destination key is emitted when that key still finds rows in the
                        ' destination database. The matching row of the copy is then marked
                        ' deleted, found by IdDoc when the table has that column and by the key
                        ' otherwise.
                        Case eTiposDiferencias.RegistroNoEncontradoEnOrigen
                            cab = "ClaveOrigen"
                            clave_ = "ClaveDestino"
                            valor = oDReg("ValorOrigen")

                            Dim odsDel() As DataRow = gCnDestino.DataTable("SELECT * FROM " & oDReg("Tabla") & " WHERE " & oDReg(clave_), CStr(oDReg("Tabla"))).Select()
                            If odsDel.Length > 0 Then
                                scriptA1 = "DELETE FROM " & oDReg("Tabla") & " WHERE " & oDReg(clave_)
                                Dim odrDeldm() As DataRow = Nothing
                                If odsDel(0).Table.Columns.Contains("IdDoc") Then
                                    odrDeldm = dsDes.Tables(oDReg("Tabla")).Select("IdDoc=" & odsDel(0)("IdDoc"))
                                Else
                                    odrDeldm = dsDes.Tables(oDReg("Tabla")).Select(oDReg(clave_))
                                End If

                                If Not (odrDeldm Is Nothing) AndAlso odrDeldm.Length > 0 Then
                                    ' Delete marks the copy's row as deleted, which removes it
                                    ' from the results of later Select calls.
                                    odrDeldm(0).Delete()
                                End If

                            End If
                            ' Cleared even when the record is no longer found in the destination
                            ' database.
                            oDReg("OkOrigen") = 0

                            If Not IsBlank(scriptA1) Then colScBorReg.Add(scriptA1)

                    End Select
                Next
            Loop Until nIteraciones = 0 Or nIteraciones = nResult

            ' The output order is fixed by kind, inserts then updates then deletes, whatever order
            ' the differences were processed in.
            For Each script As String In colScNuevoReg
                aColScripts.Add(script)
            Next

            For Each script As String In colScModifReg
                aColScripts.Add(script)
            Next


            For Each script As String In colScBorReg
                aColScripts.Add(script)
            Next

            Return True

        Catch ex As Exception
            aError = aError & "GeneraScript:" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns one line per column, in the form Column: value as formatted by SQLResultado, for the
    ''' row of dsOrigen or dsDestino that the filter aClave finds, such as a stored ClaveOrigen.
    ''' With no matching row, indexing (0) throws and the error is rethrown with the method name.
    ''' </summary>
    Public Function DameDatosRegistro(ByVal aOrigen As Boolean, ByVal aTabla As String, ByVal aClave As String) As String

        Try

            Dim sDatos As String = ""

            Dim drR As DataRow = Nothing

            If aOrigen Then
                drR = dsOrigen.Tables(aTabla).Select(aClave)(0)
            Else
                drR = dsDestino.Tables(aTabla).Select(aClave)(0)
            End If

            For Each oDC As DataColumn In drR.Table.Columns
                sDatos = sDatos & oDC.ColumnName & ": " & SQLResultado(drR(oDC).GetType.Name, drR(oDC)) & vbCrLf
            Next


            Return sDatos

        Catch ex As Exception
            Throw New Exception("DameDatosRegistro:" & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Source of the compared tables: eTipoTablasOriginal reads the zVersion_ copy of each
    ''' configured table, and eTipoTablasActual reads the table under its configured name.
    ''' </summary>
    Public Enum eTipoTablasComparar As Integer
        eTipoTablasActual = 0
        eTipoTablasOriginal = 1
    End Enum
    Public Enum eTiposAcciones As Integer
        NoRealizarAccion
        EstablecerValorVacia
        EstablecerValorCliente
    End Enum

    ''' <summary>
    ''' Kinds of difference, stored as their numbers 0 to 8 in Diferencias.TipoDiferencia and in
    ''' DiferenciasTipos.Id, where -1 is taken by (Todas); changing the order of the members changes
    ''' the stored numbers.
    ''' </summary>
    Public Enum eTiposDiferencias As Integer
        RegistroNoEncontradoEnDestino
        RegistroNoEncontradoEnOrigen
        RegistroNoCoincidente
        RegistroErrorIntegridadEnDestino
        RegistroErrorIntegridadEnOrigen
        CampoNoEncontradoEnDestino
        CampoNoEncontradoEnOrigen
        TablaNoEncontradaEnDestino
        TablaNoEncontradaEnOrigen

    End Enum

End Class
