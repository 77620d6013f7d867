' Shows the differences held by gActualizador between origin and destination data as two
' side-by-side TreeViews, and lets the user pick, for each conflicting field, which side's value
' wins. RellenaDiferencias builds both trees so that each origin node has a destination twin with
' the same Name, and CompruebaNodos then rolls check state and colour up from children to parents
' on the origin tree. The event handlers find a node's twin with Nodes.Find on that Name to mirror
' selection, expand, collapse and scroll. The check handlers also write the user's choice into the
' OkOrigen and OkDestino columns of DiferenciasConflicto. BackColor doubles as state: LimeGreen or
' PaleGreen means resolved, OrangeRed or MistyRose means unresolved, Gold means a preset choice,
' and LightGray marks an original-value leaf.
Imports Renravia.Utilidades

Public Class frmComparacion
    ''' <summary>
    ''' These values are used as ImageIndex, so 0 to 4 must follow the order in which Load adds
    ''' images to imgList. The indices only line up if imgList holds no earlier images and that
    ''' order is kept.
    ''' </summary>
    Private Enum Iconos
        eIcoVacio
        eIcoDifOk
        eIcoDifNo
        eIcoDifVacia
        eIcoDifCli
    End Enum

    ''' <summary>
    ''' Adds the five images in the order of Iconos, so eIcoVacio (0) is the empty image, eIcoDifOk
    ''' (1) the good result, eIcoDifNo (2) the bad result, eIcoDifVacia (3) the warning and
    ''' eIcoDifCli (4) the rolled-back image.
    ''' </summary>
    Private Sub frmComparacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        imgList.Images.Add("DifNoIcono", My.Resources.vacio)
        imgList.Images.Add("DifOK", My.Resources.imgResultadoBien)
        imgList.Images.Add("DifNO", My.Resources.imgResultadoMal)
        imgList.Images.Add("DifVacia", My.Resources.Warning)
        imgList.Images.Add("DifCli", My.Resources.RolledBack)
    End Sub

    ''' <summary>
    ''' Rebuilds both trees from gActualizador. Every origin node has a destination twin with the
    ''' same Name, and the event handlers find the pair by that Name. So each node added to one tree
    ''' needs a node of the same Name in the other. aDescartarDecisiones False keeps the choices made
    ''' since the last accept.
    ''' </summary>
    Public Sub RellenaDiferencias(Optional ByVal aDescartarDecisiones As Boolean = True)
        ' The whole rebuild sits in one Try, so any failure while reading rows or adding nodes
        ' ends in the Catch, which unfreezes both trees and reports the message.
        Try
            'Carga los grids para evitar fallos
            dgDifVacia.DataSource = gActualizador.DiferenciasVacia
            dgDifCliente.DataSource = gActualizador.DiferenciasCliente
            dgDifAplicar.DataSource = gActualizador.DiferenciasAplicarVacia
            dgDifConflicto.DataSource = gActualizador.DiferenciasConflicto

            ' Lets the freshly bound grids paint before the possibly long tree build freezes the
            ' form.
            Application.DoEvents()
            'Proceso de carga del arbol
            tvOrigen.BeginUpdate()
            tvDestino.BeginUpdate()
            ' Clearing both trees throws away every check and colour shown so far, so only what
            ' was written into the data tables can carry a choice across a rebuild.
            tvOrigen.Nodes.Clear()
            tvDestino.Nodes.Clear()

            ' Differences to apply without conflict are listed only while the box is checked; the
            ' conflicts further down are added every time.
            If chkMostrarTodas.Checked Then
                If gActualizador.DiferenciasAplicarVacia IsNot Nothing Then
                    For Each row As DataRow In gActualizador.DiferenciasAplicarVacia.Rows
                        'Nodo principal con el nombre de la tabla
                        Dim vNod As New TreeNode
                        Dim vNodD As New TreeNode
                        ' Table node Names are "Tabla" plus the table name, so table Clientes
                        ' gives "TablaClientes" in both trees.
                        vNod.Name = "Tabla" & row("Tabla")
                        vNod.Text = row("Tabla")
                        vNodD.Name = "Tabla" & row("Tabla")
                        vNodD.Text = row("Tabla")
                        vNod.ImageKey = Iconos.eIcoVacio
                        ' Only the origin tree is tested because table nodes are always added to
                        ' both trees together. A later row for the same table reuses the existing
                        ' pair.
                        If Not tvOrigen.Nodes.ContainsKey(vNod.Name) Then
                            tvOrigen.Nodes.Add(vNod)
                            tvDestino.Nodes.Add(vNodD)
                        Else
                            vNod = tvOrigen.Nodes(vNod.Name)
                            vNodD = tvDestino.Nodes(vNodD.Name)
                        End If

                        ' Adiciona el registro si no esta
                        Dim vRegNodOri As New TreeNode
                        Dim vRegNodDes As New TreeNode

                        'Según el tipo de diferencia
                        Dim vTipoDif As Comparador.eTiposDiferencias = row("TipoDiferencia")
                        Select Case vTipoDif
                            Case Comparador.eTiposDiferencias.RegistroNoEncontradoEnDestino
                                ' Record Names are the table Name plus "Registro" plus the key
                                ' with spaces removed, so key "A 12" in Clientes gives
                                ' "TablaClientesRegistroA12". Two keys that differ only by spaces
                                ' map to the same Name.
                                vRegNodOri.Name = vNod.Name & "Registro" & row("ClaveOrigen").replace(" ", "")
                                vRegNodDes.Name = vRegNodOri.Name
                                vRegNodOri.Text = row("ClaveOrigen")
                                vRegNodDes.Text = "(Registro no existente)"
                                tvOrigen.Nodes(vNod.Name).Nodes.Add(vRegNodOri)
                                tvDestino.Nodes(vNodD.Name).Nodes.Add(vRegNodDes)
                                ' Rows with no conflict start checked, green and with the OK icon.
                                ' They count as already decided, and the BeforeCheck handlers do
                                ' not let the user change them.
                                vRegNodOri.Checked = True
                                vRegNodOri.ImageIndex = Iconos.eIcoDifOk
                                vRegNodOri.SelectedImageIndex = Iconos.eIcoDifOk
                                vRegNodOri.BackColor = Color.LimeGreen

                            ' Mirror of the case above: the destination key is shown on the
                            ' destination side, and the origin side gets the placeholder text. The
                            ' check, icon and colour still go on the origin node.
                            Case Comparador.eTiposDiferencias.RegistroNoEncontradoEnOrigen
                                vRegNodOri.Name = vNod.Name & "Registro" & row("ClaveDestino").replace(" ", "")
                                vRegNodDes.Name = vRegNodOri.Name
                                vRegNodDes.Text = row("ClaveDestino")
                                vRegNodOri.Text = "(Registro no existente)"
                                vNod.Nodes.Add(vRegNodOri)
                                vNodD.Nodes.Add(vRegNodDes)
                                vRegNodOri.Checked = True
                                vRegNodOri.ImageIndex = Iconos.eIcoDifOk
                                vRegNodOri.SelectedImageIndex = Iconos.eIcoDifOk
                                vRegNodOri.BackColor = Color.LimeGreen

                            Case Comparador.eTiposDiferencias.RegistroNoCoincidente
                                vRegNodOri.Name = vNod.Name & "Registro" & row("ClaveOrigen").replace(" ", "")
                                vRegNodDes.Name = vRegNodOri.Name
                                vRegNodOri.ImageIndex = Iconos.eIcoVacio
                                vRegNodOri.SelectedImageIndex = Iconos.eIcoVacio
                                ' One record can differ in several fields, so the record node pair
                                ' is created on its first row and reused on later rows. Each row
                                ' then adds one field child under it.
                                If Not tvOrigen.Nodes(vNod.Name).Nodes.ContainsKey(vRegNodOri.Name) Then
                                    vRegNodOri.Text = row("ClaveOrigen")
                                    vRegNodDes.Text = row("ClaveDestino")
                                    tvOrigen.Nodes(vNod.Name).Nodes.Add(vRegNodOri)
                                    tvDestino.Nodes(vNodD.Name).Nodes.Add(vRegNodDes)

                                Else
                                    vRegNodOri = vNod.Nodes(vRegNodOri.Name)
                                    vRegNodDes = vNodD.Nodes(vRegNodDes.Name)

                                End If

                                'y añade el campo-valor origen y destino
                                Dim vDocNodOri As New TreeNode
                                Dim vDocNodDes As New TreeNode
                                ' Field Names extend the record Name with "Campo" plus the field
                                ' name, and the text is "field:value", e.g. "Nombre:Ana" on one
                                ' side and "Nombre:Ana M." on the other.
                                vDocNodOri.Name = vRegNodOri.Name & "Campo" & row("Campo")
                                vDocNodDes.Name = vDocNodOri.Name
                                vDocNodOri.Text = row("Campo") & ":" & row("ValorOrigen")
                                vDocNodDes.Text = row("Campo") & ":" & row("ValorDestino")
                                vRegNodOri.Nodes.Add(vDocNodOri)
                                vRegNodDes.Nodes.Add(vDocNodDes)
                                vDocNodOri.Checked = True
                                vDocNodOri.ImageIndex = Iconos.eIcoDifOk
                                vDocNodOri.SelectedImageIndex = Iconos.eIcoDifOk
                                vDocNodOri.BackColor = Color.LimeGreen


                            ' Laid out exactly like a mismatched record: the record node pair is
                            ' reused or created, and one checked green field child is added per
                            ' row.
                            Case Comparador.eTiposDiferencias.CampoNoEncontradoEnDestino
                                vRegNodOri.Name = vNod.Name & "Registro" & row("ClaveOrigen").replace(" ", "")
                                vRegNodDes.Name = vRegNodOri.Name
                                vRegNodOri.ImageIndex = Iconos.eIcoVacio
                                vRegNodOri.SelectedImageIndex = Iconos.eIcoVacio
                                If Not tvOrigen.Nodes(vNod.Name).Nodes.ContainsKey(vRegNodOri.Name) Then
                                    vRegNodOri.Text = row("ClaveOrigen")
                                    vRegNodDes.Text = row("ClaveDestino")
                                    tvOrigen.Nodes(vNod.Name).Nodes.Add(vRegNodOri)
                                    tvDestino.Nodes(vNodD.Name).Nodes.Add(vRegNodDes)

                                Else
                                    vRegNodOri = vNod.Nodes(vRegNodOri.Name)
                                    vRegNodDes = vNodD.Nodes(vRegNodDes.Name)

                                End If

                                'y añade el campo-valor origen y destino
                                Dim vDocNodOri As New TreeNode
                                Dim vDocNodDes As New TreeNode
                                vDocNodOri.Name = vRegNodOri.Name & "Campo" & row("Campo")
                                vDocNodDes.Name = vDocNodOri.Name
                                vDocNodOri.Text = row("Campo") & ":" & row("ValorOrigen")
                                vDocNodDes.Text = row("Campo") & ":" & row("ValorDestino")
                                vRegNodOri.Nodes.Add(vDocNodOri)
                                vRegNodDes.Nodes.Add(vDocNodDes)
                                vDocNodOri.Checked = True
                                vDocNodOri.ImageIndex = Iconos.eIcoDifOk
                                vDocNodOri.SelectedImageIndex = Iconos.eIcoDifOk
                                vDocNodOri.BackColor = Color.LimeGreen

                            ' Integrity-error rows do nothing in this Select. Their table node
                            ' pair has already been added above, so such a table can appear in
                            ' both trees with no children.
                            Case Comparador.eTiposDiferencias.RegistroErrorIntegridadEnDestino
                            Case Comparador.eTiposDiferencias.RegistroErrorIntegridadEnOrigen
                            Case Else
                                MsgBox("rellenadiferencias:tipo diferencia no implementada")
                        End Select
                    Next
                End If
            End If
            'y añade los conflictos NO cerrados
            If gActualizador.DiferenciasConflicto IsNot Nothing Then
                ' RejectChanges returns every row to its last accepted values and drops rows added
                ' since. Choices written by the AfterCheck handlers that were not yet accepted are
                ' undone before the tree is rebuilt, unless aDescartarDecisiones is False.
                If aDescartarDecisiones Then gActualizador.DiferenciasConflicto.RejectChanges() 'para despejar los cerrados
                'variables
                For Each row As DataRow In gActualizador.DiferenciasConflicto.Rows
                    ' Each conflict row yields one field node pair with a grey original-value
                    ' child, grouped under table and record nodes built the same way as above.
                    Dim vNod As New TreeNode
                    Dim vNodD As New TreeNode

                    'Nodo principal con el nombre de la tabla
                    vNod.Name = "Tabla" & row("Tabla")
                    vNod.Text = row("Tabla")
                    vNodD.Name = "Tabla" & row("Tabla")
                    vNodD.Text = row("Tabla")

                    vNod.ImageIndex = Iconos.eIcoVacio
                    vNod.SelectedImageIndex = Iconos.eIcoVacio
                    If Not tvOrigen.Nodes.ContainsKey(vNod.Name) Then
                        tvOrigen.Nodes.Add(vNod)
                        tvDestino.Nodes.Add(vNodD)
                    Else
                        vNod = tvOrigen.Nodes(vNod.Name)
                        vNodD = tvDestino.Nodes(vNodD.Name)
                    End If


                    ' Adiciona el registro si no esta
                    Dim vRegNodOri As New TreeNode
                    Dim vRegNodDes As New TreeNode

                    'Según el tipo de diferencia
                    Dim vTipoDif As Comparador.eTiposDiferencias = row("TipoDiferencia")
                    Select Case vTipoDif
                        Case Comparador.eTiposDiferencias.RegistroNoCoincidente
                            vRegNodOri.Name = vNod.Name & "Registro" & row("ClaveOrigen").replace(" ", "")
                            vRegNodDes.Name = vRegNodOri.Name
                            If Not tvOrigen.Nodes(vNod.Name).Nodes.ContainsKey(vRegNodOri.Name) Then
                                vRegNodOri.Text = row("ClaveOrigen")
                                vRegNodDes.Text = row("ClaveDestino")
                                tvOrigen.Nodes(vNod.Name).Nodes.Add(vRegNodOri)
                                tvDestino.Nodes(vNodD.Name).Nodes.Add(vRegNodDes)

                            Else
                                vRegNodOri = vNod.Nodes(vRegNodOri.Name)
                                vRegNodDes = vNodD.Nodes(vRegNodDes.Name)

                            End If

                            'y añade el campo-valor origen y destino
                            Dim vDocNodOri As New TreeNode
                            Dim vDocNodDes As New TreeNode
                            ' Built from the same parts as the record Name, so it equals
                            ' vRegNodOri.Name & "Campo" & row("Campo").
                            vDocNodOri.Name = vNod.Name & "Registro" & row("ClaveOrigen").replace(" ", "") & "Campo" & row("Campo")
                            vDocNodDes.Name = vDocNodOri.Name
                            ' A second conflict row for the same field reuses the existing pair
                            ' and only restyles it. The Tag then keeps the IdDoc of the first row.
                            If Not vRegNodDes.Nodes.ContainsKey(vDocNodOri.Name) Then
                                vDocNodOri.Text = row("Campo") & ":" & row("ValorOrigen")
                                vDocNodDes.Text = row("Campo") & ":" & row("ValorDestino")
                                ' The Tag carries IdDoc so that the AfterCheck handlers can find
                                ' this row again with Select("IdDoc = ...").
                                vDocNodOri.Tag = row("IdDoc")
                                vDocNodDes.Tag = row("IdDoc")
                                vRegNodOri.Nodes.Add(vDocNodOri)
                                vRegNodDes.Nodes.Add(vDocNodDes)

                            Else
                                vDocNodOri = vRegNodOri.Nodes(vDocNodOri.Name)
                                vDocNodDes = vRegNodDes.Nodes(vDocNodDes.Name)
                            End If
                            ' OkOrigen is tested first, so a row with both flags true shows the
                            ' origin side chosen. With OkOrigen the origin node is checked and
                            ' gets the warning icon. With OkDestino the destination node is
                            ' checked and gets the rolled-back icon. With neither flag, both nodes
                            ' turn OrangeRed and stay unchecked.
                            If row("OkOrigen") Then
                                vDocNodOri.BackColor = Color.Gold
                                vDocNodDes.BackColor = Color.Gold
                                vDocNodOri.Checked = True
                                ' EnsureVisible expands every ancestor, so each conflict field is
                                ' shown open after the rebuild, unlike the other differences.
                                vDocNodOri.EnsureVisible()
                                vDocNodDes.EnsureVisible()
                                vDocNodOri.ImageIndex = Iconos.eIcoDifVacia
                                vDocNodOri.SelectedImageIndex = Iconos.eIcoDifVacia
                            ElseIf row("OkDestino") Then
                                vDocNodOri.BackColor = Color.Gold
                                vDocNodDes.BackColor = Color.Gold
                                vDocNodDes.Checked = True
                                vDocNodOri.EnsureVisible()
                                vDocNodDes.EnsureVisible()
                                vDocNodOri.ImageIndex = Iconos.eIcoDifCli
                                vDocNodOri.SelectedImageIndex = Iconos.eIcoDifCli
                            Else
                                vDocNodOri.BackColor = Color.OrangeRed
                                vDocNodDes.BackColor = Color.OrangeRed
                                vDocNodOri.EnsureVisible()
                                vDocNodDes.EnsureVisible()
                                vDocNodOri.ImageIndex = Iconos.eIcoDifNo
                                vDocNodOri.SelectedImageIndex = Iconos.eIcoDifNo
                            End If

                            'Añade el (valor original)
                            Dim vRowOriginal As DataRow = gActualizador.DiferenciasVacia.Select("Tabla = " & Util.SQLString(row("Tabla")) & " AND ClaveOrigen = " & Util.SQLString(row("ClaveOrigen")) & " AND Campo = " & Util.SQLString(row("Campo")))(0)
                            Dim vNodOri As New TreeNode
                            Dim vNodDes As New TreeNode
                            ' The Name is the record Name plus "Original", not the field Name, so
                            ' the Original leaves of two fields in one record share a Name. Its
                            ' ending "original" is what the BeforeCheck handlers look for.
                            vNodOri.Name = vRegNodOri.Name & "Original"
                            vNodDes.Name = vRegNodDes.Name & "Original"
                            vNodOri.Text = "Valor Original: " & vRowOriginal("ValorDestino")
                            vNodDes.Text = "Valor Original: " & vRowOriginal("ValorDestino")
                            vDocNodOri.Nodes.Add(vNodOri)
                            vDocNodDes.Nodes.Add(vNodDes)

                            ' LightGray on the origin leaf tells CompruebaNodos not to derive the
                            ' field's check from this unchecked child. Only the origin leaf needs
                            ' it because the roll-up runs on tvOrigen alone.
                            vNodOri.BackColor = Color.LightGray

                        Case Else
                            MsgBox("rellenadiferencias:tipo diferencia no implementada")

                    End Select
                Next
            End If
            ' The roll-up runs once, after every node exists, and only on the origin tree.
            ' Destination parents keep the colours set above.
            CompruebaNodos(tvOrigen)
            tvOrigen.EndUpdate()
            tvDestino.EndUpdate()

            Application.DoEvents()

        Catch ex As Exception
            ' Without EndUpdate the trees would stay frozen and never repaint.
            tvOrigen.EndUpdate()
            tvDestino.EndUpdate()
            MsgBox("RellenaDiferencias:" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Walks the tree post-order: children are settled first, so each parent reads final child
    ''' states. aObjeto is untyped and reached late-bound, so either the TreeView or a TreeNode
    ''' works, since both expose Nodes. Setting Checked here raises AfterCheck with an action other
    ''' than keyboard or mouse, which the AfterCheck handlers ignore, so the roll-up writes nothing
    ''' to the data.
    ''' </summary>
    Private Sub CompruebaNodos(aObjeto)
        '-Compruebamos los marcados de los diferentes niveles
        Try
            'Recorremos todos los nodos
            Dim vIte As TreeNode
            For Each vIte In aObjeto.nodes
                If vIte.Nodes.Count > 0 Then CompruebaNodos(vIte)

                'Marcamos el nodo padre según el estado de sus hijos  ("LightGray"=padreBase)
                If vIte.Nodes.Count > 0 Then
                    ' A parent is checked only when all its children are checked. The loop always
                    ' runs at least once because Count > 0.
                    Dim vTodosChecked As Boolean = True
                    Dim vSubNodo As TreeNode
                    For Each vSubNodo In vIte.Nodes
                        vTodosChecked = vTodosChecked And vSubNodo.Checked
                    Next

                    'El padre un icono y marca
                    If Not (vIte.Nodes.Count = 1 And vIte.Nodes(0).BackColor = Color.LightGray) Then
                        vIte.Checked = vTodosChecked
                    End If


                    'El padre un icono y marca
                    Dim vTodosVerdes As Boolean = True
                    For Each vSubNodo In vIte.Nodes
                        vTodosVerdes = vTodosVerdes And ((vSubNodo.BackColor = Color.LimeGreen) Or (vSubNodo.BackColor = Color.PaleGreen))
                    Next
                    If vTodosVerdes Then
                        vIte.BackColor = Color.PaleGreen
                    Else
                        Dim vAlgunoRojo As Boolean = False
                        For Each vSubNodo In vIte.Nodes
                            vAlgunoRojo = vAlgunoRojo Or ((vSubNodo.BackColor = Color.OrangeRed) Or (vSubNodo.BackColor = Color.MistyRose))
                        Next
                        If vAlgunoRojo Then
                            vIte.BackColor = Color.MistyRose
                        Else
                            If Not ((vIte.BackColor = Color.OrangeRed) Or
                                    (vIte.BackColor = Color.LimeGreen) Or
                                    (vIte.BackColor = Color.Gold)) Then vIte.BackColor = Color.LemonChiffon

                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox("CompruebaNodos:" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Runs only for user changes, and BeforeCheck lets these happen only on conflict field nodes.
    ''' Example: the user checks an unchecked destination field. BeforeCheck has already set the
    ''' origin twin to the old value, False. Here the twin gets the rolled-back icon, the
    ''' destination turns LimeGreen, and the row gets OkOrigen False and OkDestino True.
    ''' </summary>
    Private Sub tvDestino_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles tvDestino.AfterCheck
        If e.Node IsNot Nothing AndAlso (e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse) Then
            Dim vNodoOrigen As TreeNode = tvOrigen.Nodes.Find(e.Node.Name, True)(0)
            'Cambia el estado del nodo same
            If vNodoOrigen.Checked Then
                vNodoOrigen.ImageIndex = Iconos.eIcoDifOk
                vNodoOrigen.SelectedImageIndex = Iconos.eIcoDifOk
                e.Node.BackColor = Color.OrangeRed
            Else
                vNodoOrigen.ImageIndex = Iconos.eIcoDifCli
                vNodoOrigen.SelectedImageIndex = Iconos.eIcoDifCli
                e.Node.BackColor = Color.LimeGreen
            End If
            Try
                'Cambia el estado del nodo del datatable
                Dim vFila As DataRow = gActualizador.DiferenciasConflicto.Select("IdDoc = " & e.Node.Tag)(0)
                vFila("OkOrigen") = Not e.Node.Checked
                vFila("OkDestino") = e.Node.Checked
            Catch ex As Exception
                MsgBox("tvDestino_AfterCheck" & ex.Message)
            End Try
            ' Whichever side was chosen, the origin twin turns green, so the roll-up counts this
            ' field as resolved.
            vNodoOrigen.BackColor = Color.LimeGreen
            CompruebaNodos(tvOrigen)
        End If

    End Sub

    ''' <summary>
    ''' The name comparison stops the two AfterSelect handlers from re-selecting each other
    ''' endlessly. Copying TopNode keeps both trees scrolled to the same row, but only when that
    ''' Name is unique in the other tree.
    ''' </summary>
    Private Sub tvDestino_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvDestino.AfterSelect
        If e.Node IsNot Nothing Then
            If tvOrigen.SelectedNode Is Nothing OrElse tvOrigen.SelectedNode.Name <> e.Node.Name Then
                tvOrigen.SelectedNode = tvOrigen.Nodes.Find(e.Node.Name, True)(0)
            End If
            If tvDestino.TopNode IsNot Nothing Then
                Dim buscar = tvOrigen.Nodes.Find(tvDestino.TopNode.Name, True)
                If (buscar.Length = 1) Then
                    tvOrigen.TopNode = buscar(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Example: the user unchecks an origin field that was checked. BeforeCheck has already checked
    ''' the destination twin. Here the origin gets the rolled-back icon, and the row gets OkOrigen
    ''' False and OkDestino True. Only the origin node's colour changes in this handler.
    ''' </summary>
    Private Sub tvOrigen_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles tvOrigen.AfterCheck
        If e.Node IsNot Nothing AndAlso (e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse) Then
            'Cambia el estado del nodo same
            If e.Node.Checked Then
                e.Node.ImageIndex = Iconos.eIcoDifOk
                e.Node.SelectedImageIndex = Iconos.eIcoDifOk
            Else
                e.Node.ImageIndex = Iconos.eIcoDifCli
                e.Node.SelectedImageIndex = Iconos.eIcoDifCli
            End If
            e.Node.BackColor = Color.LimeGreen
            Try
                'Cambia el estado del nodo del datatable
                Dim vFila As DataRow = gActualizador.DiferenciasConflicto.Select("IdDoc = " & e.Node.Tag)(0)
                vFila("OkOrigen") = e.Node.Checked
                vFila("OkDestino") = Not e.Node.Checked
            Catch ex As Exception
                MsgBox("tvOrigen_AfterCheck" & ex.Message)
            End Try
            CompruebaNodos(tvOrigen)
        End If

    End Sub

    ''' <summary>
    ''' Collapsing the twin raises tvDestino_AfterCollapse, which finds this node already collapsed
    ''' and stops. The Length = 1 test skips Names that occur more than once, such as Original
    ''' leaves.
    ''' </summary>
    Private Sub tvOrigen_AfterCollapse(sender As Object, e As TreeViewEventArgs) Handles tvOrigen.AfterCollapse
        Dim vRes As TreeNode()
        If e.Node IsNot Nothing Then
            vRes = tvDestino.Nodes.Find(e.Node.Name, True)
            If vRes.Length = 1 AndAlso vRes(0).IsExpanded Then
                vRes(0).Collapse()
            End If

            If tvOrigen.TopNode IsNot Nothing Then
                Dim buscar = tvDestino.Nodes.Find(tvOrigen.TopNode.Name, True)
                If (buscar.Length = 1) Then
                    tvDestino.TopNode = buscar(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same mirroring as the collapse handler: the IsExpanded test ends the back-and-forth between
    ''' the two AfterExpand handlers.
    ''' </summary>
    Private Sub tvOrigen_AfterExpand(sender As Object, e As TreeViewEventArgs) Handles tvOrigen.AfterExpand
        Dim vRes As TreeNode()
        If e.Node IsNot Nothing Then
            vRes = tvDestino.Nodes.Find(e.Node.Name, True)
            If vRes.Length = 1 AndAlso Not vRes(0).IsExpanded Then
                vRes(0).Expand()
            End If

            If tvOrigen.TopNode IsNot Nothing Then
                Dim buscar = tvDestino.Nodes.Find(tvOrigen.TopNode.Name, True)
                If (buscar.Length = 1) Then
                    tvDestino.TopNode = buscar(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of tvOrigen_AfterCollapse, from the destination side.
    ''' </summary>
    Private Sub tvDestino_AfterCollapse(sender As Object, e As TreeViewEventArgs) Handles tvDestino.AfterCollapse
        Dim vRes As TreeNode()
        If e.Node IsNot Nothing Then
            vRes = tvOrigen.Nodes.Find(e.Node.Name, True)
            If vRes.Length = 1 AndAlso vRes(0).IsExpanded Then
                vRes(0).Collapse()
            End If

            If tvDestino.TopNode IsNot Nothing Then
                Dim buscar = tvOrigen.Nodes.Find(tvDestino.TopNode.Name, True)
                If (buscar.Length = 1) Then
                    tvOrigen.TopNode = buscar(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of tvOrigen_AfterExpand, from the destination side.
    ''' </summary>
    Private Sub tvDestino_AfterExpand(sender As Object, e As TreeViewEventArgs) Handles tvDestino.AfterExpand
        Dim vRes As TreeNode()
        If e.Node IsNot Nothing Then
            vRes = tvOrigen.Nodes.Find(e.Node.Name, True)
            If vRes.Length = 1 AndAlso Not vRes(0).IsExpanded Then
                vRes(0).Expand()
            End If
            If tvDestino.TopNode IsNot Nothing Then
                Dim buscar = tvOrigen.Nodes.Find(tvDestino.TopNode.Name, True)
                If (buscar.Length = 1) Then
                    tvOrigen.TopNode = buscar(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as tvDestino_AfterSelect from the other side, except that any exception, such as a
    ''' missing twin, is swallowed without a message.
    ''' </summary>
    Private Sub tvOrigen_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvOrigen.AfterSelect
        Try
            If e.Node IsNot Nothing Then
                If tvDestino.SelectedNode Is Nothing OrElse tvDestino.SelectedNode.Name <> e.Node.Name Then
                    tvDestino.SelectedNode = tvDestino.Nodes.Find(e.Node.Name, True)(0)
                End If
                If tvOrigen.TopNode IsNot Nothing Then
                    Dim buscar = tvDestino.Nodes.Find(tvOrigen.TopNode.Name, True)
                    If (buscar.Length = 1) Then
                        tvDestino.TopNode = buscar(0)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' User toggles are allowed only on nodes with exactly one child whose Name ends in "original"
    ''' (any case), which means conflict field nodes. Every other user toggle is cancelled. The twin
    ''' is set to this node's value before the change, so the two boxes always end up opposite.
    ''' </summary>
    Private Sub tvDestino_BeforeCheck(sender As Object, e As TreeViewCancelEventArgs) Handles tvDestino.BeforeCheck
        If e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse Then
            If (e.Node IsNot Nothing) AndAlso (e.Node.Nodes.Count = 1) AndAlso (e.Node.Nodes(0).Name.ToLower.EndsWith("original")) Then
                tvOrigen.Nodes.Find(e.Node.Name, True)(0).Checked = e.Node.Checked
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of tvDestino_BeforeCheck. The twin change made in code is not a keyboard or mouse
    ''' action, so the twin's own BeforeCheck does not cancel it.
    ''' </summary>
    Private Sub tvOrigen_BeforeCheck(sender As Object, e As TreeViewCancelEventArgs) Handles tvOrigen.BeforeCheck
        If e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse Then
            If (e.Node IsNot Nothing) AndAlso (e.Node.Nodes.Count = 1) AndAlso (e.Node.Nodes(0).Name.ToLower.EndsWith("original")) Then
                tvDestino.Nodes.Find(e.Node.Name, True)(0).Checked = e.Node.Checked
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passing False skips RejectChanges, so the OkOrigen and OkDestino values written by the check
    ''' handlers drive the rebuilt conflict nodes.
    ''' </summary>
    Private Sub chkMostrarTodas_CheckedChanged(sender As Object, e As EventArgs) Handles chkMostrarTodas.CheckedChanged
        ' Any change to the box, including one made in code, rebuilds both trees and keeps the
        ' choices made so far.
        RellenaDiferencias(False)
    End Sub
End Class
