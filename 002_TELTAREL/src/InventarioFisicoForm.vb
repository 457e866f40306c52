' =====================================================================
' INVENTARIO FISICO (conteo ciego por marbetes) - escritorio
' =====================================================================
Public Class InventarioFisicoForm

    ''' <summary>
    ''' Article ids for the spot count. AgregarArticuloPuntual fills it and never adds an id twice.
    ''' The Limpiar button empties it, and so does a successful IniciarConteo. IniciarConteo sends a
    ''' separate copy of this list to the server.
    ''' </summary>
    Private ReadOnly articulosPuntuales As New List(Of Integer)

    ''' <summary>
    ''' Construir has to run before the loaders, because they bind DataSources onto the combos and
    ''' grid it creates. CargarInventarios runs after the catalogs are loaded. The theme is applied
    ''' only once every control exists.
    ''' </summary>
    Public Sub New()
        Me.Text = "Inventario fisico"
        Me.Width = 1500
        Me.Height = 880
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(1150, 680)

        Construir()
        CargarAlmacenes()
        CargarFamilias()
        CargarInventarios()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf CargarInventarios)
    End Sub

    ''' <summary>
    ''' Lays out three stacked areas: the start box at top 10, the inventories box at top 168 and
    ''' the follow-up tabs at top 426. The two boxes stretch horizontally and the tabs also stretch
    ''' vertically. The layout uses the form-level controls (cboAlmacen, grid, tabs and the rest),
    ''' which the loaders and actions read later.
    ''' </summary>
    Private Sub Construir()

        ' ===================== Caja: iniciar un conteo ======================
        Dim gbConteo As New GroupBox With {
            .Text = "Iniciar un conteo", .Left = 14, .Top = 10, .Width = 1460, .Height = 150,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gbConteo)

        Dim labAlmacen As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Almacen", 14, 32, cboAlmacen, 300, 24, 110, labAlmacen)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        ' The quick-add button sits 4 pixels to the right of the warehouse combo and matches its
        ' height. VincularAltaRapida receives the button, the combo, the key "posAlmacenes", a
        ' factory that builds a new AlmacenesForm, and CargarAlmacenes, which rebuilds this
        ' combo's DataSource.
        Dim btnPosAlm = modAltaRapidaCombo.CrearBotonAltaRapida(
            "Agregar almacen nuevo")
        btnPosAlm.Location = New Point(cboAlmacen.Right + 4, cboAlmacen.Top)
        btnPosAlm.Size = New Size(26, cboAlmacen.Height)
        gbConteo.Controls.Add(btnPosAlm)
        modAltaRapidaCombo.VincularAltaRapida(
            btnPosAlm, cboAlmacen, "posAlmacenes",
            Function() New AlmacenesForm(), AddressOf CargarAlmacenes)

        Dim labTipo As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Alcance", 480, 32, cboTipo, 180, 24, 80, labTipo)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The order of these items is a contract. AjustarAlcance and IniciarConteo test the raw
        ' index: 0 = TOTAL, 1 = FAMILIA, 2 = CLASIFICACION, 3 = ARTICULO. Reordering or inserting
        ' items means changing both methods.
        cboTipo.Items.AddRange({"Todo el almacen", "Por familia", "Por clasificacion",
                                "Articulos sueltos (conteo puntual)"})
        ' SelectedIndex is set before the handler is attached, so this assignment does not run
        ' AjustarAlcance. The explicit call after the whole box is built covers that.
        cboTipo.SelectedIndex = 0
        AddHandler cboTipo.SelectedIndexChanged, AddressOf AjustarAlcance

        Dim labConteos As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Conteos", 760, 32, numConteos, 60, 24, UiHelpers.AnchoLabelCompacto, labConteos)
        gbConteo.Controls.Add(New Label With {.Text = "conteos independientes que deben coincidir",
                                              .Left = 900, .Top = 34, .AutoSize = True,
                                              .ForeColor = SystemColors.GrayText})

        Dim labCierre As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Como cierra", 760, 72, cboPolitica, 250, 24, 90, labCierre)
        cboPolitica.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 is sent as CONTEOS_COINCIDEN and index 1 as SOLO_DIFERENCIAS. Choosing index 1
        ' also forces the count field to 1 through AjustarAlcance.
        cboPolitica.Items.AddRange({"Doble conteo a ciegas (migracion/auditoria)",
                                    "Recontar solo lo que no cuadre (rutina)"})
        cboPolitica.SelectedIndex = 0
        AddHandler cboPolitica.SelectedIndexChanged, AddressOf AjustarAlcance

        ' Whether this checkbox can be changed is decided by AjustarAlcance. With a full-warehouse
        ' scope it is forced on and locked. Its Checked state goes to the server as the last
        ' argument of IniciarConteo.
        chkApartar.SetBounds(1105, 34, 330, 22)
        chkApartar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        gbConteo.Controls.Add(chkApartar)

        Dim labFamilia As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Familia", 14, 72, cboFamilia, 300, 24, 110, labFamilia)
        cboFamilia.DropDownStyle = ComboBoxStyle.DropDownList
        Dim labClasif As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Clasificacion", 480, 72, cboClasificacion, 180, 24, 80, labClasif)
        cboClasificacion.DropDownStyle = ComboBoxStyle.DropDownList
        ' These strings are sent to the server exactly as written, as the single element of the
        ' classification filter.
        cboClasificacion.Items.AddRange({"ALTO_RIESGO", "ALTA_ROTACION"})
        cboClasificacion.SelectedIndex = 0

        Dim labArt As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Articulos", 760, 112, txtArticulos, 380, 24, 90, labArt)
        ' The box only displays the count text written by AgregarArticuloPuntual. The ids that are
        ' actually sent live in articulosPuntuales, so editing here would have no effect.
        txtArticulos.ReadOnly = True
        txtArticulos.BackColor = SystemColors.Control
        Dim btnAgregarArt As New Button With {
            .Text = "Agregar...", .Left = 1240, .Top = 109, .Width = 90, .Height = 26,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnAgregarArt.Click, AddressOf AgregarArticuloPuntual
        gbConteo.Controls.Add(btnAgregarArt)
        Dim btnLimpiarArt As New Button With {
            .Text = "Limpiar", .Left = 1334, .Top = 109, .Width = 80, .Height = 26,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Clears both the id list and its summary text but leaves the scope combo unchanged. If
        ' the scope stays on spot count, the next IniciarConteo stops with a warning.
        AddHandler btnLimpiarArt.Click, Sub()
                                            articulosPuntuales.Clear()
                                            txtArticulos.Clear()
                                        End Sub
        gbConteo.Controls.Add(btnLimpiarArt)

        Dim labObs As Label = Nothing
        UiHelpers.AgregarCampo(gbConteo, "Observaciones", 14, 112, txtObservaciones, 600, 24, 110, labObs)

        Dim btnIniciar As New Button With {
            .Text = "Iniciar conteo", .Left = 1180, .Top = 66, .Width = 150, .Height = 34,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnIniciar.Click, AddressOf IniciarConteo
        gbConteo.Controls.Add(btnIniciar)

        ' Called by hand because both combo indexes were set before their handlers were attached.
        ' With index 0 the family, classification and article fields start disabled, and
        ' chkApartar starts checked and locked.
        AjustarAlcance()

        ' ===================== Caja: inventarios fisicos ====================
        Dim gbInv As New GroupBox With {
            .Text = "Inventarios fisicos", .Left = 14, .Top = 168, .Width = 1460, .Height = 250,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gbInv)

        grid.SetBounds(12, 24, 1436, 176)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Every change of the current inventory row reloads the four follow-up tabs through
        ' CargarDetalle.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        gbInv.Controls.Add(grid)

        Dim btnCapturar As New Button With {
            .Text = "Capturar conteos...", .Left = 12, .Top = 208, .Width = 170, .Height = 30,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnCapturar.Click, AddressOf AbrirCaptura
        gbInv.Controls.Add(btnCapturar)

        Dim btnEtiquetas As New Button With {
            .Text = "Imprimir etiquetas QR...", .Left = 662, .Top = 208, .Width = 190, .Height = 30,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnEtiquetas.Click, AddressOf ImprimirEtiquetas
        gbInv.Controls.Add(btnEtiquetas)

        Dim btnResolver As New Button With {
            .Text = "Resolver discrepancia...", .Left = 192, .Top = 208, .Width = 190, .Height = 30,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnResolver.Click, AddressOf ResolverDiscrepancia
        gbInv.Controls.Add(btnResolver)

        Dim btnCerrar As New Button With {
            .Text = "Cerrar inventario y generar ajustes", .Left = 392, .Top = 208,
            .Width = 260, .Height = 30,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnCerrar.Click, AddressOf CerrarInventario
        gbInv.Controls.Add(btnCerrar)

        ' ===================== Tabs de seguimiento ==========================
        tabs.SetBounds(14, 426, 1460, 386)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(tabs)
        ' The tab order matters: ResolverDiscrepancia jumps to index 2 expecting Discrepancias.
        tabs.TabPages.Add(NuevaPestana("Marbetes", gridMarbetes))
        tabs.TabPages.Add(NuevaPestana("Hay que recontar", gridRecuento))
        tabs.TabPages.Add(NuevaPestana("Discrepancias", gridDiscrepancias))
        tabs.TabPages.Add(NuevaPestana("Productividad", gridProductividad))
    End Sub

    ''' <summary>
    ''' Wraps a grid in a new tab page, docks it to fill the page and applies the same read-only,
    ''' full-row, no-new-row settings as the main grid.
    ''' </summary>
    Private Function NuevaPestana(titulo As String, g As DataGridView) As TabPage
        Dim p As New TabPage(titulo)
        g.Dock = DockStyle.Fill
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        p.Controls.Add(g)
        Return p
    End Function

    ' Habilita los controles de alcance segun el selector y la politica.
    Private Sub AjustarAlcance()
        cboFamilia.Enabled = cboTipo.SelectedIndex = 1
        cboClasificacion.Enabled = cboTipo.SelectedIndex = 2
        Dim recontar = cboPolitica.SelectedIndex = 1
        numConteos.Enabled = Not recontar
        If recontar Then numConteos.Value = 1
        txtArticulos.Enabled = cboTipo.SelectedIndex = 3
        Dim total = cboTipo.SelectedIndex = 0
        chkApartar.Enabled = Not total
        If total Then chkApartar.Checked = True
    End Sub

    ' Captura el mix puntual: abre el buscador de articulos cuantas veces
    ' el usuario quiera; cada seleccion se acumula sin cerrar la ventana.
    Private Sub AgregarArticuloPuntual(sender As Object, e As EventArgs)
        ' Each click opens the search dialog once and adds at most one id.
        Using buscador As New BuscarArticuloForm("", Nothing, False, False, False)
            ' Cancelling exits before the summary text is touched, so the list and text stay as
            ' they were.
            If buscador.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' A repeated id also exits early. Example: picking id 42 a second time leaves the
            ' count at 1 and does not switch the scope.
            If articulosPuntuales.Contains(buscador.SelectedArticuloId) Then Exit Sub
            articulosPuntuales.Add(buscador.SelectedArticuloId)
        End Using
        txtArticulos.Text = articulosPuntuales.Count & " articulo(s) seleccionado(s)"
        ' Changing the index raises SelectedIndexChanged, so AjustarAlcance re-enables the article
        ' box and unlocks chkApartar.
        If cboTipo.SelectedIndex <> 3 Then cboTipo.SelectedIndex = 3
    End Sub

    ' =====================================================================
    ' CARGA
    ' =====================================================================
    Private Sub CargarAlmacenes()
        ' Rebuilds the warehouse table with three columns: id, a label in the form "nombre
        ' (codigo)", and sucursal_id. For example, nombre Central and codigo A1 give "Central
        ' (A1)". A missing sucursal_id stays DBNull so IniciarConteo can refuse warehouses without
        ' a branch.
        Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        dt.Columns.Add("sucursal_id", GetType(Integer))
        For Each dr As DataRow In catalogo.Rows
            dt.Rows.Add(Convert.ToInt32(dr("id")),
                dr("nombre").ToString & " (" & dr("codigo").ToString & ")",
                If(IsDBNull(dr("sucursal_id")), DBNull.Value, CObj(Convert.ToInt32(dr("sucursal_id")))))
        Next
        ' The whole table is passed with its key column name, and only the returned table is
        ' bound.
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        ' DisplayMember and ValueMember are set before DataSource, so the combo binds with them
        ' already in place and SelectedValue yields the integer id.
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = dt
    End Sub

    Private Sub CargarFamilias()
        ' Family catalog mapped to id and description. Unlike warehouses, no permission filter is
        ' applied here.
        Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("cat_lineas_articulo", True)
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each dr As DataRow In catalogo.Rows
            dt.Rows.Add(Convert.ToInt32(dr("id")), dr("descripcion").ToString)
        Next
        cboFamilia.DisplayMember = "etiqueta"
        cboFamilia.ValueMember = "id"
        cboFamilia.DataSource = dt
    End Sub

    Private Sub CargarInventarios()
        ' Nothing is passed as the single argument. ConfigurarColumna silently skips any column
        ' the result lacks.
        grid.DataSource = ClienteApi.ObtenerInventariosFisicos(Nothing)
        ConfigurarColumna(grid, "id", "ID", 60)
        ConfigurarColumna(grid, "almacen", "Almacen", 220)
        ConfigurarColumna(grid, "tipo", "Alcance", 110)
        ConfigurarColumna(grid, "filtro_descripcion", "Que se cuenta", 260)
        ConfigurarColumna(grid, "conteos_requeridos", "Conteos", 80)
        ConfigurarColumna(grid, "politica", "Como cierra", 190)
        ConfigurarColumna(grid, "mercancia", "Mercancia", 130)
        ConfigurarColumna(grid, "fecha_inicio", "Inicio", 130)
        ConfigurarColumna(grid, "fecha_cierre", "Cierre", 130)
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "marbetes", "Marbetes", 80)
        ConfigurarColumna(grid, "sin_contar", "Sin contar", 90)
        ConfigurarColumna(grid, "por_recontar", "Por recontar", 100)
        ConfigurarColumna(grid, "listos", "Listos", 80)

        ' Se limpia el detalle y se vuelve a cargar para el renglon actual, si lo hay.
        gridMarbetes.DataSource = Nothing
        gridRecuento.DataSource = Nothing
        gridDiscrepancias.DataSource = Nothing
        gridProductividad.DataSource = Nothing
        ' The four detail grids are emptied first because CargarDetalle exits without touching
        ' them when no row is current. The result is empty tabs rather than data from a previous
        ' inventory.
        CargarDetalle(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Renames and resizes a column only if it exists, so a result set without that column does not
    ''' throw.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 as "no selection". Every caller checks for 0 before using the id, and 0 is also
    ''' returned for the new-row placeholder.
    ''' </summary>
    Private Function InventarioSeleccionado() As Long
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return 0
        Return Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
    End Function

    ' =====================================================================
    ' CONTEOS - ACCIONES
    ' =====================================================================
    Private Sub IniciarConteo(sender As Object, e As EventArgs)
        ' A DataRowView in SelectedValue means the value member is not yet in effect, so there is
        ' no usable warehouse id.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show(Me, "Selecciona un almacen.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The branch is read from the selected row itself because the combo's value only carries
        ' the warehouse id.
        Dim seleccion = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If seleccion Is Nothing OrElse IsDBNull(seleccion("sucursal_id")) Then
            MessageBox.Show(Me, "Ese almacen no tiene sucursal asignada. Configurala en Catalogos -> Almacenes.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim politica = If(cboPolitica.SelectedIndex = 1, "SOLO_DIFERENCIAS", "CONTEOS_COINCIDEN")
        Dim tipo = "TOTAL"
        Dim filtroFamilias As List(Of Integer) = Nothing
        Dim filtroClasif As List(Of String) = Nothing
        Dim filtroArticulos As List(Of Integer) = Nothing
        ' Index 0 keeps TOTAL and leaves all three filter lists Nothing. Each other index fills
        ' exactly one list and can abort with a warning before anything is sent.
        Select Case cboTipo.SelectedIndex
            Case 1
                tipo = "FAMILIA"
                If cboFamilia.SelectedValue Is Nothing OrElse TypeOf cboFamilia.SelectedValue Is DataRowView Then
                    MessageBox.Show(Me, "Selecciona la familia que se va a contar.", Me.Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                filtroFamilias = New List(Of Integer) From {CInt(cboFamilia.SelectedValue)}
            Case 2
                tipo = "CLASIFICACION"
                ' SelectedItem is never empty here because the classification combo is fixed at
                ' index 0 at build time and is a drop-down list.
                filtroClasif = New List(Of String) From {cboClasificacion.SelectedItem.ToString}
            Case 3
                tipo = "ARTICULO"
                If articulosPuntuales.Count = 0 Then
                    MessageBox.Show(Me, "Agrega al menos un articulo para el conteo puntual.",
                                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                ' The server receives a fresh copy, so clearing articulosPuntuales after success
                ' does not empty the list that was handed over.
                filtroArticulos = New List(Of Integer)(articulosPuntuales)
        End Select

        Try
            ' The arguments are sent in this order: warehouse, branch, user, trimmed notes, scope,
            ' count, family filter, classification filter, policy, article filter, and the
            ' chkApartar flag. Under SOLO_DIFERENCIAS the count is always 1 because AjustarAlcance
            ' forced it.
            Dim idConteo = ClienteApi.IniciarInventarioFisico(
                CInt(cboAlmacen.SelectedValue), Convert.ToInt32(seleccion("sucursal_id")),
                Sesion.UsuarioActualID, txtObservaciones.Text.Trim(), tipo, CInt(numConteos.Value),
                filtroFamilias, filtroClasif, politica, filtroArticulos, chkApartar.Checked)
            MessageBox.Show(Me, "Inventario fisico #" & idConteo & " iniciado.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' After success only the notes and spot articles are reset. Warehouse, scope and
            ' policy are kept for the next start.
            txtObservaciones.Clear()
            articulosPuntuales.Clear()
            txtArticulos.Clear()
            CargarInventarios()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Recarga las cajas de seguimiento para el inventario seleccionado.
    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        ' When no row is current this exits without clearing the tabs. CargarInventarios clears
        ' them beforehand.
        Dim idConteo = InventarioSeleccionado()
        If idConteo = 0 Then Exit Sub

        gridMarbetes.DataSource = ClienteApi.ObtenerMarbetes(idConteo)
        ConfigurarColumna(gridMarbetes, "id", "ID", 50)
        ConfigurarColumna(gridMarbetes, "numero_marbete", "Marbete", 70)
        ConfigurarColumna(gridMarbetes, "codigo", "Codigo", 110)
        ConfigurarColumna(gridMarbetes, "descripcion", "Descripcion", 380)
        ConfigurarColumna(gridMarbetes, "existencia_teorica", "Teorica", 100)
        ConfigurarColumna(gridMarbetes, "cantidad_contada", "Ultimo conteo", 110)
        ConfigurarColumna(gridMarbetes, "estatus", "Estatus", 120)
        ' Both quantity columns share the grid number format, and each is formatted only if the
        ' result includes it.
        For Each nombre In {"existencia_teorica", "cantidad_contada"}
            If gridMarbetes.Columns.Contains(nombre) Then
                gridMarbetes.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid
            End If
        Next

        ' The other three tabs are loaded the same way. Each makes its own server call for the
        ' same inventory id, and each sets its columns only if they are present.
        gridRecuento.DataSource = ClienteApi.ObtenerParaRecuento(idConteo)
        ConfigurarColumna(gridRecuento, "id", "ID", 50)
        ConfigurarColumna(gridRecuento, "numero_marbete", "Marbete", 70)
        ConfigurarColumna(gridRecuento, "codigo", "Codigo", 110)
        ConfigurarColumna(gridRecuento, "descripcion", "Descripcion", 340)
        ConfigurarColumna(gridRecuento, "ubicacion", "Ubicacion", 100)
        ConfigurarColumna(gridRecuento, "estatus", "Estatus", 120)
        ConfigurarColumna(gridRecuento, "conteos_hechos", "Veces", 60)
        ConfigurarColumna(gridRecuento, "conteos", "Lo que se conto", 240)
        ConfigurarColumna(gridRecuento, "conto", "Quien conto", 220)

        gridDiscrepancias.DataSource = ClienteApi.ObtenerDiscrepanciasInventario(idConteo)
        ConfigurarColumna(gridDiscrepancias, "id", "ID", 50)
        ConfigurarColumna(gridDiscrepancias, "numero_marbete", "Marbete", 70)
        ConfigurarColumna(gridDiscrepancias, "codigo", "Codigo", 110)
        ConfigurarColumna(gridDiscrepancias, "descripcion", "Descripcion", 340)
        ConfigurarColumna(gridDiscrepancias, "existencia_teorica", "Teorica", 100)
        ConfigurarColumna(gridDiscrepancias, "conteos", "Lo que conto cada quien", 300)
        ConfigurarColumna(gridDiscrepancias, "veces", "Conteos", 70)
        If gridDiscrepancias.Columns.Contains("existencia_teorica") Then
            gridDiscrepancias.Columns("existencia_teorica").DefaultCellStyle.Format = FormatoPos.FormatoGrid
        End If

        gridProductividad.DataSource = ClienteApi.ObtenerProductividadContadores(idConteo)
        ConfigurarColumna(gridProductividad, "codigo", "Codigo", 110)
        ConfigurarColumna(gridProductividad, "contador", "Contador", 280)
        ConfigurarColumna(gridProductividad, "marbetes_contados", "Marbetes", 100)
        ConfigurarColumna(gridProductividad, "primero", "Primer conteo", 150)
        ConfigurarColumna(gridProductividad, "ultimo", "Ultimo conteo", 150)
        ConfigurarColumna(gridProductividad, "minutos", "Minutos", 90)
        ConfigurarColumna(gridProductividad, "en_discrepancia", "En discrepancia", 120)
    End Sub

    Private Sub AbrirCaptura(sender As Object, e As EventArgs)
        Dim idConteo = InventarioSeleccionado()
        If idConteo = 0 Then
            MessageBox.Show(Me, "Selecciona un inventario fisico.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' A null status gives Nothing, which VB compares as an empty string, so it is rejected the
        ' same way as any status other than ABIERTO.
        If grid.CurrentRow.Cells("estatus").Value?.ToString <> "ABIERTO" Then
            MessageBox.Show(Me, "Ese inventario ya no esta abierto.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The modal capture runs for the selected inventory, and its dialog result is ignored.
        Using frm As New CapturaMarbeteForm(idConteo)
            frm.ShowDialog(Me)
        End Using

        ' En la captura se crean marbetes y conteos: se refresca la fila.
        CargarInventarios()
    End Sub

    Private Sub ImprimirEtiquetas(sender As Object, e As EventArgs)
        Dim idConteo = InventarioSeleccionado()
        If idConteo = 0 Then
            MessageBox.Show(Me, "Selecciona un inventario fisico.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The caption combines the id and the warehouse cell. For example, id 15 in warehouse
        ' "Central (A1)" gives "Inventario fisico #15 - Central (A1)".
        Dim etiquetaConteo As String = "Inventario fisico #" & idConteo & " - " & grid.CurrentRow.Cells("almacen").Value.ToString
        Using frm As New ImprimirEtiquetasForm(idConteo, etiquetaConteo)
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ResolverDiscrepancia(sender As Object, e As EventArgs)
        ' The detail row comes from the discrepancies tab, not the main grid. When nothing is
        ' selected there, that tab is brought forward so the user can pick a row.
        If gridDiscrepancias.CurrentRow Is Nothing OrElse gridDiscrepancias.CurrentRow.IsNewRow Then
            MessageBox.Show(Me, "Selecciona el renglon a resolver en la pestaña Discrepancias.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            tabs.SelectedIndex = 2
            Exit Sub
        End If

        ' These three cells come from the current discrepancy row and seed ResolverMarbeteForm.
        ' The id identifies the tag line, not the inventory.
        Dim idDetalle = Convert.ToInt64(gridDiscrepancias.CurrentRow.Cells("id").Value)
        Dim descripcion = gridDiscrepancias.CurrentRow.Cells("descripcion").Value.ToString
        Dim conteos = gridDiscrepancias.CurrentRow.Cells("conteos").Value.ToString

        Using frm As New ResolverMarbeteForm(idDetalle, descripcion, conteos)
            ' Exit Sub inside Using still disposes the form, and without OK nothing is reloaded.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        End Using

        ' Only the four tabs reload. The summary counters in the main grid keep their values until
        ' the next CargarInventarios.
        CargarDetalle(Nothing, EventArgs.Empty)
    End Sub

    Private Sub CerrarInventario(sender As Object, e As EventArgs)
        Dim idConteo = InventarioSeleccionado()
        If idConteo = 0 Then
            MessageBox.Show(Me, "Selecciona un inventario fisico.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If grid.CurrentRow.Cells("estatus").Value?.ToString <> "ABIERTO" Then
            MessageBox.Show(Me, "Ese inventario ya no esta abierto.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The confirmation defaults to No (Button2), so pressing Enter does not close the
        ' inventory.
        If MessageBox.Show(Me, "Se generaran los ajustes de existencia de los marbetes reconciliados." & vbCrLf & vbCrLf &
          "Los marbetes que no completaron su conteo quedan ANULADOS y su existencia NO se toca." & vbCrLf & vbCrLf &
          "¿Cerrar el inventario fisico #" & idConteo & "?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            ' The returned collection is used only for its count in the message. The main grid is
            ' reloaded only on success, so after an error the status shown stays as it was.
            Dim ajustes = ClienteApi.CerrarInventarioFisico(idConteo, Sesion.UsuarioActualID)
            MessageBox.Show(Me, "Inventario cerrado. Ajustes generados: " & ajustes.Count,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarInventarios()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
