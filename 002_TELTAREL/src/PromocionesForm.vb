''' <summary>
''' Mantenimiento de promociones: la cabecera (vigencia, sucursal, lista,
''' combinabilidad y tope de usos), sus condiciones (que tiene que llevar el
''' cliente) y sus premios (que se le da). El atajo N x M hace la cabecera y la
''' condicion completas de un solo jalon: 3 x 2, compra 3 y paga 2.
''' </summary>
Public Class PromocionesForm
    Inherits Form

    ''' <summary>
    ''' Main promotion list. Its SelectionChanged handler, PromocionSeleccionada, copies the chosen
    ''' row into the header fields and reloads gridCondiciones and gridPremios for that promotion.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridCondiciones As New DataGridView()
    Private ReadOnly gridPremios As New DataGridView()
    ''' <summary>
    ''' Banner at the top of the form, filled by RevisarAvisosVigencia. It stays hidden when the
    ''' server reports nothing or the call fails.
    ''' </summary>
    Private ReadOnly lblAviso As New Label() With {.AutoSize = False, .ForeColor = Color.Firebrick, .Visible = False}
    ''' <summary>
    ''' Status line written only through Avisar, after a successful save, add or remove.
    ''' </summary>
    Private ReadOnly lblEstado As New Label() With {.AutoSize = False, .ForeColor = Color.ForestGreen}

    ' Datos de la promocion (cabecera).
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly txtNombre As New TextBox()
    ''' <summary>
    ''' Items are fixed to CANTIDAD and IMPORTE. LeerCabecera sends the selected text as
    ''' BaseCondicion, and PromocionSeleccionada selects it again from base_condicion.
    ''' </summary>
    Private ReadOnly cboBase As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Checked means no end date. SinLimiteCambio then disables dtpHasta and shows
    ''' lblRiesgoSinLimite, and LeerCabecera sends VigenteHasta as Nothing.
    ''' </summary>
    Private ReadOnly chkSinLimite As New CheckBox() With {.Text = "Sin limite"}
    Private ReadOnly lblRiesgoSinLimite As New Label() With {.AutoSize = False, .ForeColor = Color.Firebrick, .Visible = False}
    ''' <summary>
    ''' Seven boxes added by Construir in order Lu to Do. Box i matches character i of the
    ''' dias_semana string that LeerCabecera builds and PromocionSeleccionada reads back.
    ''' </summary>
    Private ReadOnly chkDias As New List(Of CheckBox)()
    ''' <summary>
    ''' Bound in CargarCombos to a server catalog with an extra "Todas" row whose id is 0.
    ''' LeerCabecera treats that 0 as no filter, and the same holds for cboLista.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboLista As New ComboBox()
    ''' <summary>
    ''' The defaults "100", "0" and "0" are also the fallbacks LeerCabecera uses when the text is
    ''' not a whole number, and LimpiarCabecera restores them.
    ''' </summary>
    Private ReadOnly txtPrioridad As New TextBox() With {.Text = "100"}
    Private ReadOnly txtMaxTicket As New TextBox() With {.Text = "0"}
    Private ReadOnly txtTopeUsos As New TextBox() With {.Text = "0"}
    Private ReadOnly chkAcumulable As New CheckBox() With {.Text = "Se puede encimar con otras"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activa", .Checked = True}

    ' Atajo N x M: usa los datos de la cabecera de arriba para crearla sola.
    Private ReadOnly txtNxMArticulo As New TextBox()
    ''' <summary>
    ''' Shows code and description of the article picked by the search. Typing in txtNxMArticulo
    ''' does not change it.
    ''' </summary>
    Private ReadOnly lblNxMArticulo As New Label() With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly txtLleva As New TextBox() With {.Text = "3", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtPaga As New TextBox() With {.Text = "2", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly btnCrearNxM As New Button() With {.Text = "Crear el N x M"}
    ''' <summary>
    ''' Set only by AplicarArticuloNxM, after a search. CrearNxM refuses to run while it has no
    ''' value, so text typed by hand in txtNxMArticulo is not enough.
    ''' </summary>
    Private nxmArticuloId As Integer?

    ' Condiciones de la promocionada.
    Private ReadOnly cboAlcance As New ComboBox()
    Private ReadOnly txtCondClave As New TextBox()
    Private ReadOnly cboCondCatalogo As New ComboBox()
    Private ReadOnly lblCondClave As New Label() With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly txtCantMinima As New TextBox() With {.Text = "1", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtImpMinimo As New TextBox() With {.Text = "0", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly btnAgregarCondicion As New Button() With {.Text = "Agregar condicion"}
    Private ReadOnly btnQuitarCondicion As New Button() With {.Text = "Quitar"}
    ''' <summary>
    ''' Condition keys. LimpiarClaveCondicion clears all three when the scope changes,
    ''' AplicarArticuloCondicion sets the article id, and TomarLlaveCondicion sets the line or brand
    ''' id from the combo just before saving.
    ''' </summary>
    Private condArticuloId As Integer?
    Private condLineaId As Integer?
    Private condMarcaId As Integer?

    ' Premios.
    Private ReadOnly cboTipoPremio As New ComboBox()
    ''' <summary>
    ''' Text here is only for display. The id sent with the prize comes from premioArticuloId.
    ''' </summary>
    Private ReadOnly txtPremioArticulo As New TextBox()
    Private ReadOnly lblPremioArticulo As New Label() With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly txtPremioCantidad As New TextBox() With {.Text = "1", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtPremioValor As New TextBox() With {.Text = "0", .TextAlign = HorizontalAlignment.Right}
    ''' <summary>
    ''' When checked together with a chosen article, AgregarPremio refuses the prize: goods taken
    ''' from what the customer already carries can only be the triggering article.
    ''' </summary>
    Private ReadOnly chkSaleDeLoLlevado As New CheckBox() With {.Text = "Sale de lo que ya lleva (3x2)"}
    Private ReadOnly btnAgregarPremio As New Button() With {.Text = "Agregar premio"}
    Private ReadOnly btnQuitarPremio As New Button() With {.Text = "Quitar"}
    ''' <summary>
    ''' Only AplicarArticuloPremio sets this; emptying the article box clears it. Nothing means
    ''' "the same article that triggered the promotion".
    ''' </summary>
    Private premioArticuloId As Integer?

    ''' <summary>
    ''' Id of the promotion the lower sections work on. Selection, save and N x M creation set it,
    ''' and LimpiarCabecera resets it to 0. With 0, AgregarCondicion and AgregarPremio refuse to run
    ''' and CargarDetalle empties both grids.
    ''' </summary>
    Private promocionSeleccionadaId As Integer = 0

    Public Sub New()
        Text = "Promociones"
        Width = 800
        Height = 900
        MinimumSize = New Size(780, 760)
        StartPosition = FormStartPosition.CenterScreen

        ' Order matters. Construir creates the controls, then CargarCombos binds sucursal and
        ' lista before Cargar selects a row (PromocionSeleccionada sets their SelectedValue). The
        ' warning banner comes next, and the theme is applied once every control exists.
        Construir()
        CargarCombos()
        Cargar()
        RevisarAvisosVigencia()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Aviso de riesgo (las promos sin limite de fecha que ya llevan una
        ' chingada de tiempo). Arriba de todo; solo se pinta si hay algo que
        ' reportar.
        lblAviso.SetBounds(20, 14, 740, 44)
        lblAviso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblAviso)

        ' ---- Grid de promociones (la seleccion decide que mostrar abajo) ----
        Dim gbGrid As New GroupBox() With {.Text = "Promociones", .Left = 20, .Top = 62, .Width = 700, .Height = 250}
        gbGrid.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(gbGrid)
        grid.SetBounds(12, 22, 676, 215)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Read-only, no new-row line and single full-row selection. This way CurrentRow always
        ' stands for exactly one bound promotion when PromocionSeleccionada runs.
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.SelectionChanged, AddressOf PromocionSeleccionada
        gbGrid.Controls.Add(grid)

        ' ---- Datos de la promocion ----
        Dim gbCab As New GroupBox() With {.Text = "Datos de la promocion", .Left = 740, .Top = 62, .Width = 720, .Height = 250}
        gbCab.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbCab)
        UiHelpers.AgregarCampo(gbCab, "Codigo", 16, 30, txtCodigo, 140, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbCab, "Nombre", 250, 30, txtNombre, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbCab, "Se cuenta por", 16, 64, cboBase, 130, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboBase.DropDownStyle = ComboBoxStyle.DropDownList
        cboBase.Items.AddRange(New Object() {"CANTIDAD", "IMPORTE"})
        cboBase.SelectedIndex = 0
        UiHelpers.AgregarCampo(gbCab, "Vigente", 250, 64, dtpDesde, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbCab, "al", 440, 64, dtpHasta, 110, 24, 24, Nothing)
        ' A new header ends one month from today by default; LimpiarCabecera resets the same
        ' value.
        dtpHasta.Value = DateTime.Today.AddMonths(1)
        chkSinLimite.SetBounds(586, 62, 100, 24)
        AddHandler chkSinLimite.CheckedChanged, AddressOf SinLimiteCambio
        gbCab.Controls.Add(chkSinLimite)
        lblRiesgoSinLimite.SetBounds(16, 92, 690, 32)
        lblRiesgoSinLimite.Text = "Sin limite significa que va a seguir regalando mercancia hasta que alguien se acuerde de apagarla. Si es una campaña, ponle fecha de fin: es la unica forma de que termine sola."
        gbCab.Controls.Add(lblRiesgoSinLimite)
        Dim lblDias As New Label() With {.Text = "Dias", .Left = 16, .Top = 132, .Width = 40}
        gbCab.Controls.Add(lblDias)
        Dim etiquetasDia() As String = {"Lu", "Ma", "Mi", "Ju", "Vi", "Sa", "Do"}
        ' Checkbox i sits at 62 + i * 50 px, so Lu is at 62 and Do at 362. All start checked,
        ' which means every day.
        For i As Integer = 0 To 6
            Dim chk As New CheckBox() With {.Text = etiquetasDia(i), .Checked = True, .Width = 48}
            chk.SetBounds(62 + i * 50, 130, 48, 24)
            chkDias.Add(chk)
            gbCab.Controls.Add(chk)
        Next

        UiHelpers.AgregarCampo(gbCab, "Sucursal", 16, 166, cboSucursal, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbCab, "Lista", 290, 166, cboLista, 170, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboLista.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbCab, "Prioridad", 540, 166, txtPrioridad, 60, 24, 60, Nothing)
        UiHelpers.AgregarCampo(gbCab, "Max x ticket", 16, 200, txtMaxTicket, 60, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbCab, "Tope usos", 200, 200, txtTopeUsos, 60, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        chkAcumulable.SetBounds(340, 198, 200, 24)
        gbCab.Controls.Add(chkAcumulable)
        chkActivo.SetBounds(546, 198, 80, 24)
        gbCab.Controls.Add(chkActivo)

        Dim btnGuardar As New Button() With {.Text = "Guardar promocion", .Left = 640, .Top = 196, .Width = 66, .Height = 28}
        btnGuardar.Text = "Guardar"
        AddHandler btnGuardar.Click, AddressOf GuardarCabecera
        gbCab.Controls.Add(btnGuardar)
        Dim btnNueva As New Button() With {.Text = "Nueva", .Left = 640, .Top = 26, .Width = 66, .Height = 28}
        AddHandler btnNueva.Click, AddressOf LimpiarCabecera
        gbCab.Controls.Add(btnNueva)

        ' ---- Atajo N x M ----
        Dim gbNxM As New GroupBox() With {.Text = "Atajo: lleva N, paga M  (3x2, 2x1)", .Left = 20, .Top = 322, .Width = 700, .Height = 130}
        gbNxM.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(gbNxM)
        UiHelpers.AgregarCampo(gbNxM, "Articulo", 16, 30, txtNxMArticulo, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Adds a search button to the article box. The lambda builds a new BuscarArticuloForm
        ' seeded with the box's trimmed text, and the chosen id goes to AplicarArticuloNxM. The
        ' condition and prize boxes below are wired the same way with their own callbacks.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtNxMArticulo, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtNxMArticulo.Text.Trim(), Nothing, False, False, False),
            AddressOf AplicarArticuloNxM, Nothing)
        lblNxMArticulo.SetBounds(16, 58, 660, 20)
        gbNxM.Controls.Add(lblNxMArticulo)
        UiHelpers.AgregarCampo(gbNxM, "Lleva", 16, 92, txtLleva, 55, 24, 50, Nothing)
        UiHelpers.AgregarCampo(gbNxM, "Paga", 150, 92, txtPaga, 55, 24, 50, Nothing)
        btnCrearNxM.SetBounds(280, 88, 140, 28)
        AddHandler btnCrearNxM.Click, AddressOf CrearNxM
        gbNxM.Controls.Add(btnCrearNxM)
        Dim lblNxMAviso As New Label() With {.Text = "Usa los datos de la promocion de arriba" & vbCrLf & "(codigo, nombre, vigencia).", .Left = 432, .Top = 96, .Width = 250, .ForeColor = Color.DimGray}
        gbNxM.Controls.Add(lblNxMAviso)

        ' ---- Condiciones ----
        Dim gbCond As New GroupBox() With {.Text = "Condiciones: que tiene que llevar el cliente", .Left = 20, .Top = 462, .Width = 700, .Height = 320}
        gbCond.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(gbCond)
        gridCondiciones.SetBounds(12, 22, 676, 150)
        gridCondiciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ConfigurarGridSimple(gridCondiciones)
        gbCond.Controls.Add(gridCondiciones)
        UiHelpers.AgregarCampo(gbCond, "Aplica a", 16, 190, cboAlcance, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboAlcance.DropDownStyle = ComboBoxStyle.DropDownList
        cboAlcance.Items.AddRange(New Object() {"ARTICULO", "LINEA", "MARCA", "TODOS"})
        cboAlcance.SelectedIndex = 0
        ' The handler is attached after SelectedIndex = 0. The first ARTICULO state (text box
        ' visible, combo hidden) therefore comes from the control defaults, not from
        ' LimpiarClaveCondicion.
        AddHandler cboAlcance.SelectedIndexChanged, AddressOf LimpiarClaveCondicion
        UiHelpers.AgregarCampo(gbCond, "Articulo", 240, 190, txtCondClave, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCondClave, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtCondClave.Text.Trim(), Nothing, False, False, False),
            AddressOf AplicarArticuloCondicion, Nothing)
        ' Linea o marca se elige de un combo (no hay forma rapida de traerte
        ' el id de una amarre si no la vas a teclear).
        cboCondCatalogo.SetBounds(txtCondClave.Left, txtCondClave.Top, 210, 24)
        cboCondCatalogo.DropDownStyle = ComboBoxStyle.DropDownList
        cboCondCatalogo.Visible = False
        gbCond.Controls.Add(cboCondCatalogo)
        cboCondCatalogo.BringToFront()
        lblCondClave.SetBounds(16, 220, 660, 20)
        gbCond.Controls.Add(lblCondClave)
        UiHelpers.AgregarCampo(gbCond, "Cantidad min", 16, 252, txtCantMinima, 70, 24, 85, Nothing)
        UiHelpers.AgregarCampo(gbCond, "Importe min", 250, 252, txtImpMinimo, 90, 24, 85, Nothing)
        btnAgregarCondicion.SetBounds(430, 248, 140, 28)
        AddHandler btnAgregarCondicion.Click, AddressOf AgregarCondicion
        gbCond.Controls.Add(btnAgregarCondicion)
        btnQuitarCondicion.SetBounds(578, 248, 80, 28)
        AddHandler btnQuitarCondicion.Click, AddressOf QuitarCondicion
        gbCond.Controls.Add(btnQuitarCondicion)

        ' ---- Premios ----
        Dim gbPremio As New GroupBox() With {.Text = "Premio: que se le da", .Left = 740, .Top = 322, .Width = 720, .Height = 460}
        gbPremio.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbPremio)
        gridPremios.SetBounds(12, 22, 696, 220)
        gridPremios.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ConfigurarGridSimple(gridPremios)
        gbPremio.Controls.Add(gridPremios)
        UiHelpers.AgregarCampo(gbPremio, "Tipo", 16, 262, cboTipoPremio, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboTipoPremio.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoPremio.Items.AddRange(New Object() {"GRATIS", "PORCENTAJE", "PRECIO_FIJO"})
        cboTipoPremio.SelectedIndex = 0
        UiHelpers.AgregarCampo(gbPremio, "Articulo", 250, 262, txtPremioArticulo, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtPremioArticulo, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtPremioArticulo.Text.Trim(), Nothing, False, False, False),
            AddressOf AplicarArticuloPremio, Nothing)
        lblPremioArticulo.SetBounds(16, 292, 680, 20)
        ' Default hint. AplicarArticuloPremio replaces it with the chosen article's code and
        ' description.
        lblPremioArticulo.Text = "Vacio = el mismo articulo que disparo la promocion (asi se escribe un 3x2)."
        gbPremio.Controls.Add(lblPremioArticulo)
        UiHelpers.AgregarCampo(gbPremio, "Cantidad", 16, 326, txtPremioCantidad, 70, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbPremio, "Valor", 240, 326, txtPremioValor, 90, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim lblValorAviso As New Label() With {.Text = "(% o precio fijo, segun el tipo)", .Left = 410, .Top = 330, .Width = 200, .ForeColor = Color.DimGray}
        gbPremio.Controls.Add(lblValorAviso)
        chkSaleDeLoLlevado.SetBounds(16, 360, 320, 24)
        gbPremio.Controls.Add(chkSaleDeLoLlevado)
        Dim lblSaleAviso As New Label() With {.Text = "Marcado: se lleva 3 y paga 2, el inventario baja 3." & vbCrLf & "Sin marcar: es mercancia ADICIONAL (compra 5, llevate 1 mas), y baja 6.", .Left = 344, .Top = 356, .Width = 360, .Height = 34, .ForeColor = Color.DimGray}
        gbPremio.Controls.Add(lblSaleAviso)
        btnAgregarPremio.SetBounds(16, 396, 140, 28)
        AddHandler btnAgregarPremio.Click, AddressOf AgregarPremio
        gbPremio.Controls.Add(btnAgregarPremio)
        btnQuitarPremio.SetBounds(164, 396, 80, 28)
        AddHandler btnQuitarPremio.Click, AddressOf QuitarPremio
        gbPremio.Controls.Add(btnQuitarPremio)

        ' ---- Tabs ----
        Dim tabs As New TabControl() With {.Left = 20, .Top = 62, .Width = 750, .Height = 720, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim tabPromocion = UiHelpers.NuevaPestana(tabs, "Promocion")
        Dim tabCondiciones = UiHelpers.NuevaPestana(tabs, "Condiciones y atajo")
        Dim tabPremio = UiHelpers.NuevaPestana(tabs, "Premio")
        Controls.Add(tabs)

        ' Moves a group box from the form into a tab page. The box is removed from the form's
        ' Controls first, then gets Left 8, the given Top and a top-left anchor, and the page
        ' scrolls when the box does not fit.
        Dim mover As Action(Of GroupBox, TabPage, Integer) =
            Sub(g, p, y)
                Controls.Remove(g)
                g.Left = 8
                g.Top = y
                g.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                p.AutoScroll = True
                p.Controls.Add(g)
            End Sub
        mover(gbGrid, tabPromocion, 8)
        ' Stacked under the grid box, which ends at 8 + 250 = 258, leaving an 8 px gap. In the
        ' same way, gbNxM at 336 follows gbCond's 8 + 320 = 328.
        mover(gbCab, tabPromocion, 266)
        mover(gbCond, tabCondiciones, 8)
        mover(gbNxM, tabCondiciones, 336)
        mover(gbPremio, tabPremio, 8)

        lblEstado.SetBounds(20, 794, 640, 36)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblEstado)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 680, .Top = 810, .Width = 100, .Height = 30}
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)
    End Sub

    ''' <summary>
    ''' Same read-only, single full-row settings as the main grid, without a selection handler. Here
    ''' the current row matters only to QuitarCondicion and QuitarPremio.
    ''' </summary>
    Private Shared Sub ConfigurarGridSimple(g As DataGridView)
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.MultiSelect = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    End Sub

    ' ------------------------------------------------------------------
    '  Carga
    ' ------------------------------------------------------------------
    Private Sub CargarCombos()
        ' Sucursal y lista traen "Todas" como opcion 0.
        Try
            ' Each catalog has its own Try, so one failure still lets the other load. A combo
            ' whose load failed stays unbound; its SelectedValue is Nothing and LeerCabecera skips
            ' it. The "Todas" row goes in at position 0 with id 0.
            Dim dtSuc As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            Dim filaTodas As DataRow = dtSuc.NewRow()
            filaTodas("id") = 0
            filaTodas("nombre") = "Todas"
            dtSuc.Rows.InsertAt(filaTodas, 0)
            cboSucursal.DataSource = dtSuc
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el catalogo de sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Try
            Dim dtLista As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_listas_precios", True)
            Dim filaTodas As DataRow = dtLista.NewRow()
            filaTodas("id") = 0
            filaTodas("nombre") = "Todas"
            dtLista.Rows.InsertAt(filaTodas, 0)
            cboLista.DataSource = dtLista
            cboLista.DisplayMember = "nombre"
            cboLista.ValueMember = "id"
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el catalogo de listas de precios: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The start date defaults to today, the same value LimpiarCabecera restores.
        dtpDesde.Value = DateTime.Today
    End Sub

    ''' <summary>
    ''' Avisa de las promociones SIN FECHA DE FIN que ya llevan mucho corriendo
    ''' (umbral de 90 dias). Una campaña olvidada sin fecha de fin regala
    ''' mercancia pa siempre; aqui se le avisa al cajero para que alguien la
    ''' revise.
    ''' </summary>
    Private Sub RevisarAvisosVigencia()
        Try
            ' Asks the server for the active company's promotions past the 90-day threshold.
            ' PintarRiesgo uses the same 90 for colouring rows.
            Dim dt As DataTable = ClienteApi.ObtenerAvisosVigenciaPromociones(Sesion.EmpresaActivaId, 90)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                lblAviso.Visible = False
                Exit Sub
            End If

            Dim partes As New List(Of String)()
            ' Each row becomes "code (N dias, amount regalado)". For example, two rows give two
            ' such pieces joined by "   |   " on the banner's first line.
            For Each r As DataRow In dt.Rows
                partes.Add(Convert.ToString(r("codigo")) & " (" & CStr(Convert.ToInt32(r("dias"))) & " dias, " & FormatoPos.Moneda(Convert.ToDecimal(r("regalado"))) & " regalado)")
            Next
            lblAviso.Text = "Promociones SIN FECHA DE FIN que ya llevan mucho corriendo: " & String.Join("   |   ", partes) & "." & vbCrLf &
                "Revisa si siguen vigentes: nadie las va a apagar solas."
            lblAviso.Visible = True
        Catch
            lblAviso.Visible = False
        End Try
    End Sub

    Private Sub SinLimiteCambio(sender As Object, e As EventArgs)
        ' The end date is disabled, not cleared. LeerCabecera ignores it while the box is checked,
        ' and the old date is used again once the box is unchecked.
        dtpHasta.Enabled = Not chkSinLimite.Checked
        lblRiesgoSinLimite.Visible = chkSinLimite.Checked
    End Sub

    Private Sub Cargar()
        Try
            Dim dt As DataTable = ClienteApi.ObtenerPromociones(Sesion.EmpresaActivaId, False)
            ' Captured before rebinding. Assigning DataSource can raise SelectionChanged, and
            ' PromocionSeleccionada would then overwrite promocionSeleccionadaId with whatever row
            ' the grid lands on.
            Dim idPrevio As Integer = promocionSeleccionadaId
            grid.DataSource = dt

            ' Columns the header panel reads but the list does not show. Each is checked with
            ' Contains, so a result without one of them does not throw.
            For Each colOculta As String In {"base_condicion", "vigente_desde", "vigente_hasta", "vigencia_indefinida",
                                             "dias_semana", "hora_desde", "hora_hasta", "sucursal_id", "lista_precio_id",
                                             "cliente_id", "max_aplicaciones_ticket", "acumulable"}
                If grid.Columns.Contains(colOculta) Then grid.Columns(colOculta).Visible = False
            Next

            Dim encabezados() As (col As String, titulo As String) = {
                ("id", "Id"), ("codigo", "Codigo"), ("nombre", "Nombre"), ("vigencia", "Vigencia"),
                ("dias_sin_limite", "Dias sin limite"), ("sucursal", "Sucursal"), ("prioridad", "Prio"),
                ("condiciones", "Cond."), ("premios", "Prem."), ("tope_usos", "Tope"), ("usos", "Usos"),
                ("activo", "Activa")}
            For Each enc In encabezados
                If grid.Columns.Contains(enc.col) Then grid.Columns(enc.col).HeaderText = enc.titulo
            Next
            ' id stays in the bound data because PromocionSeleccionada reads it; it is only hidden
            ' from view.
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            If idPrevio <> 0 Then
                For Each row As DataGridViewRow In grid.Rows
                    Dim dvFila As DataRowView = TryCast(row.DataBoundItem, DataRowView)
                    If dvFila IsNot Nothing AndAlso Convert.ToInt32(dvFila("id")) = idPrevio Then
                        ' Uses the visible codigo cell, because a hidden cell cannot become
                        ' current. Setting it raises SelectionChanged, which reloads the header
                        ' and detail for that promotion. If no row matches, the grid keeps
                        ' whatever row binding chose.
                        grid.CurrentCell = row.Cells("codigo")
                        Exit For
                    End If
                Next
            End If

            PintarRiesgo()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub PintarRiesgo()
        ' Las promociones sin fecha de fin que ya llevan un rato corriendo se
        ' pintan de ambar.
        If Not grid.Columns.Contains("dias_sin_limite") Then Return
        For Each row As DataGridViewRow In grid.Rows
            Dim dv As DataRowView = TryCast(row.DataBoundItem, DataRowView)
            If dv Is Nothing Then Continue For
            Dim dias = dv("dias_sin_limite")
            If Not IsDBNull(dias) AndAlso Convert.ToInt32(dias) >= 90 Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 224, 178)
            End If
        Next
    End Sub

    Private Sub PromocionSeleccionada(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing Then Exit Sub
        Dim dv As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If dv Is Nothing Then Exit Sub

        ' Stored first so that CargarDetalle, at the end, loads the lists of this promotion.
        promocionSeleccionadaId = Convert.ToInt32(dv("id"))

        txtCodigo.Text = Convert.ToString(dv("codigo"))
        txtNombre.Text = Convert.ToString(dv("nombre"))
        cboBase.Text = Convert.ToString(dv("base_condicion"))
        If Not IsDBNull(dv("vigente_desde")) Then dtpDesde.Value = Convert.ToDateTime(dv("vigente_desde"))
        ' Set before the end date because its CheckedChanged handler enables or disables dtpHasta.
        ' A null vigente_hasta or vigente_desde leaves that picker on its previous value.
        chkSinLimite.Checked = Convert.ToBoolean(dv("vigencia_indefinida"))
        If Not IsDBNull(dv("vigente_hasta")) Then dtpHasta.Value = Convert.ToDateTime(dv("vigente_hasta"))
        ' dias_semana holds one '1' or '0' per day, starting at Lu. For example, "1111100" checks
        ' Lu to Vi and clears Sa and Do. A shorter or null value (Convert.ToString gives "")
        ' leaves the missing days unchecked.
        Dim dias As String = Convert.ToString(dv("dias_semana"))
        For i As Integer = 0 To 6
            chkDias(i).Checked = (dias.Length > i AndAlso dias(i) = "1"c)
        Next
        ' A null id maps to 0, the "Todas" row CargarCombos inserted, for both sucursal and lista.
        cboSucursal.SelectedValue = If(IsDBNull(dv("sucursal_id")), 0, Convert.ToInt32(dv("sucursal_id")))
        cboLista.SelectedValue = If(IsDBNull(dv("lista_precio_id")), 0, Convert.ToInt32(dv("lista_precio_id")))
        txtPrioridad.Text = Convert.ToString(dv("prioridad"))
        txtMaxTicket.Text = Convert.ToString(dv("max_aplicaciones_ticket"))
        txtTopeUsos.Text = Convert.ToString(dv("tope_usos"))
        chkAcumulable.Checked = Convert.ToBoolean(dv("acumulable"))
        chkActivo.Checked = Convert.ToBoolean(dv("activo"))

        CargarDetalle()
    End Sub

    Private Sub CargarDetalle()
        ' With no promotion selected nothing is asked of the server; both grids are simply
        ' emptied.
        If promocionSeleccionadaId = 0 Then
            gridCondiciones.DataSource = Nothing
            gridPremios.DataSource = Nothing
            Exit Sub
        End If
        Try
            gridCondiciones.DataSource = ClienteApi.ObtenerCondicionesPromocion(promocionSeleccionadaId)
            ' These ids are hidden but kept in the bound rows, since QuitarCondicion and
            ' QuitarPremio read id from them.
            For Each colOculta As String In {"id", "articulo_id", "linea_id", "marca_id"}
                If gridCondiciones.Columns.Contains(colOculta) Then gridCondiciones.Columns(colOculta).Visible = False
            Next

            gridPremios.DataSource = ClienteApi.ObtenerPremiosPromocion(promocionSeleccionadaId)
            For Each colOculta As String In {"id", "articulo_id"}
                If gridPremios.Columns.Contains(colOculta) Then gridPremios.Columns(colOculta).Visible = False
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ------------------------------------------------------------------
    '  Cabecera
    ' ------------------------------------------------------------------
    Private Function LeerCabecera() As PromocionInfo
        ' One character per checkbox in Lu to Do order, '1' when checked. For example, only Sa and
        ' Do checked gives "0000011".
        Dim dias As String = String.Join("", chkDias.Select(Function(c) If(c.Checked, "1", "0")))

        ' VigenteHasta is Nothing when sin limite is checked, otherwise the date part of dtpHasta.
        ' The three counters fall back to 100, 0 and 0 when their text is not a whole number.
        ' SucursalId and ListaPrecioId stay unset here and are filled below only for a real
        ' catalog row.
        Dim info As New PromocionInfo() With {
            .Codigo = txtCodigo.Text.Trim(),
            .Nombre = txtNombre.Text.Trim(),
            .BaseCondicion = cboBase.Text,
            .VigenteDesde = dtpDesde.Value.Date,
            .VigenteHasta = If(chkSinLimite.Checked, CType(Nothing, DateTime?), dtpHasta.Value.Date),
            .VigenciaIndefinida = chkSinLimite.Checked,
            .DiasSemana = dias,
            .Prioridad = LeerEntero(txtPrioridad, 100),
            .MaxAplicacionesTicket = LeerEntero(txtMaxTicket, 0),
            .TopeUsos = LeerEntero(txtTopeUsos, 0),
            .Acumulable = chkAcumulable.Checked,
            .Activo = chkActivo.Checked
        }
        ' El combo cuelga de la misma tabla que el payload; el crudo "0 = todas"
        ' del grid no nos sirve directo.
        If cboSucursal.SelectedValue IsNot Nothing AndAlso Not TypeOf cboSucursal.SelectedValue Is DataRowView Then
            ' A bound id of 0 ("Todas") leaves SucursalId unset; only a positive id is sent. The
            ' same rule applies to the list below.
            Dim suc As Integer = CInt(cboSucursal.SelectedValue)
            If suc > 0 Then info.SucursalId = suc
        End If
        If cboLista.SelectedValue IsNot Nothing AndAlso Not TypeOf cboLista.SelectedValue Is DataRowView Then
            Dim lista As Integer = CInt(cboLista.SelectedValue)
            If lista > 0 Then info.ListaPrecioId = lista
        End If
        Return info
    End Function

    ''' <summary>
    ''' Current-culture TryParse. Empty, non-numeric or out-of-range text, such as "12a" or
    ''' "99999999999", gives porDefecto, while "0" gives 0.
    ''' </summary>
    Private Shared Function LeerEntero(txt As TextBox, porDefecto As Integer) As Integer
        Dim n As Integer
        If Integer.TryParse(txt.Text, n) Then Return n
        Return porDefecto
    End Function

    ''' <summary>
    ''' Decimal version, used for quantities, minimum amounts, prize values and the N x M numbers;
    ''' unparseable text gives porDefecto.
    ''' </summary>
    Private Shared Function LeerDecimal(txt As TextBox, porDefecto As Decimal) As Decimal
        Dim n As Decimal
        If Decimal.TryParse(txt.Text, n) Then Return n
        Return porDefecto
    End Function

    Private Sub GuardarCabecera(sender As Object, e As EventArgs)
        Try
            ' The returned id goes into the log entry and becomes the selection, so Cargar can
            ' find and reselect the saved row.
            Dim id As Integer = ClienteApi.GuardarPromocion(Sesion.EmpresaActivaId, LeerCabecera())
            ClienteApi.RegistrarBitacora("GUARDAR", "ven_promociones", id.ToString(), txtCodigo.Text.Trim())
            promocionSeleccionadaId = id
            ' Cargar reselects the row, and CargarDetalle then loads its lists. The banner is
            ' refreshed because saved vigencia values can change which promotions it lists.
            Cargar()
            CargarDetalle()
            RevisarAvisosVigencia()
            Avisar("Promocion " & txtCodigo.Text.Trim() & " guardada.")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Handler of Nueva; returns to a blank new promotion. With id 0, adding conditions or prizes
    ''' is refused until Guardar creates it. Unchecking chkSinLimite enables dtpHasta again through
    ''' SinLimiteCambio. The N x M, condition and prize inputs and the grid selection are left as
    ''' they are.
    ''' </summary>
    Private Sub LimpiarCabecera()
        promocionSeleccionadaId = 0
        txtCodigo.Clear()
        txtNombre.Clear()
        cboBase.SelectedIndex = 0
        dtpDesde.Value = DateTime.Today
        dtpHasta.Value = DateTime.Today.AddMonths(1)
        chkSinLimite.Checked = False
        For Each chk As CheckBox In chkDias
            chk.Checked = True
        Next
        ' SelectedValue 0 selects the "Todas" row in both combos.
        cboSucursal.SelectedValue = 0
        cboLista.SelectedValue = 0
        txtPrioridad.Text = "100"
        txtMaxTicket.Text = "0"
        txtTopeUsos.Text = "0"
        chkAcumulable.Checked = False
        chkActivo.Checked = True
        gridCondiciones.DataSource = Nothing
        gridPremios.DataSource = Nothing
    End Sub

    ' ------------------------------------------------------------------
    '  Atajo N x M: lleva N, paga M
    ' ------------------------------------------------------------------
    Private Sub AplicarArticuloNxM(articuloId As Integer)
        ' Callback of the N x M search button. When the lookup returns nothing, the article chosen
        ' earlier stays in place.
        Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If art Is Nothing Then Exit Sub
        nxmArticuloId = articuloId
        txtNxMArticulo.Text = art.Codigo
        lblNxMArticulo.Text = art.Codigo & " - " & art.Descripcion
    End Sub

    Private Sub CrearNxM(sender As Object, e As EventArgs)
        If Not nxmArticuloId.HasValue Then
            MessageBox.Show("Elige el articulo del N x M con F9.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Unreadable Lleva becomes 0 and unreadable Paga becomes -1; both are passed to the server
        ' as read.
        Dim lleva As Decimal = LeerDecimal(txtLleva, 0D)
        Dim paga As Decimal = LeerDecimal(txtPaga, -1D)

        Try
            ' Sends the whole header from LeerCabecera plus the article and both quantities. The
            ' returned id of the new promotion replaces the current selection.
            Dim id As Integer = ClienteApi.CrearPromocionNxM(Sesion.EmpresaActivaId, LeerCabecera(), nxmArticuloId.Value, lleva, paga)
            ClienteApi.RegistrarBitacora("GUARDAR", "ven_promociones", id.ToString(), txtCodigo.Text.Trim() & " " & lleva.ToString("0.##") & "x" & paga.ToString("0.##"))
            promocionSeleccionadaId = id
            Cargar()
            CargarDetalle()
            ' Worked example for 3 x 2: 3 - 2 = 1 unit is given from what the customer carries, so
            ' stock falls by 3, not 3 + 1 = 4 as if the gift were extra goods.
            Avisar("Listo: el cliente lleva " & lleva.ToString("0.##") & " y paga " & paga.ToString("0.##") & ". Se regala " & (lleva - paga).ToString("0.##") & " de lo que ya lleva, asi que el inventario baja " & lleva.ToString("0.##") & ", no " & (lleva + (lleva - paga)).ToString("0.##") & ".")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' ------------------------------------------------------------------
    '  Condiciones
    ' ------------------------------------------------------------------
    Private Sub LimpiarClaveCondicion()
        condArticuloId = Nothing
        condLineaId = Nothing
        condMarcaId = Nothing
        txtCondClave.Clear()
        Dim esArticulo As Boolean = (cboAlcance.Text = "ARTICULO")
        Dim esCatalogo As Boolean = (cboAlcance.Text = "LINEA" OrElse cboAlcance.Text = "MARCA")
        txtCondClave.Visible = esArticulo
        cboCondCatalogo.Visible = esCatalogo
        If esCatalogo Then
            Try
                cboCondCatalogo.DataSource = ClienteApi.ObtenerCatalogoGenerico(If(cboAlcance.Text = "LINEA", "cat_lineas_articulo", "cat_marcas"), True)
                cboCondCatalogo.DisplayMember = "descripcion"
                cboCondCatalogo.ValueMember = "id"
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        lblCondClave.Text = If(cboAlcance.Text = "TODOS", "Cualquier articulo del ticket cuenta para esta condicion.", "")
    End Sub

    ''' <summary>
    ''' Callback of the condition search button, and the only place condArticuloId gets a value.
    ''' Nothing changes when the lookup returns nothing.
    ''' </summary>
    Private Sub AplicarArticuloCondicion(id As Integer)
        Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(id)
        If art Is Nothing Then Exit Sub
        condArticuloId = id
        txtCondClave.Text = art.Codigo
        lblCondClave.Text = art.Codigo & " - " & art.Descripcion
    End Sub

    ''' <summary>
    ''' Reads the line or brand key right before saving; condArticuloId is not touched here. When
    ''' the combo is hidden, or its SelectedValue is still a DataRowView during binding, both stay
    ''' Nothing.
    ''' </summary>
    Private Sub TomarLlaveCondicion()
        condLineaId = Nothing
        condMarcaId = Nothing
        If cboCondCatalogo.Visible AndAlso cboCondCatalogo.SelectedValue IsNot Nothing AndAlso Not TypeOf cboCondCatalogo.SelectedValue Is DataRowView Then
            Dim idCat As Integer = CInt(cboCondCatalogo.SelectedValue)
            If cboAlcance.Text = "LINEA" Then
                condLineaId = idCat
            Else
                condMarcaId = idCat
            End If
        End If
    End Sub

    Private Sub AgregarCondicion(sender As Object, e As EventArgs)
        ' Conditions attach to a saved promotion. An id of 0 means the header was never saved or
        ' was cleared with Nueva.
        If promocionSeleccionadaId = 0 Then
            MessageBox.Show("Guarda primero la promocion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        TomarLlaveCondicion()
        Try
            ' The scope goes as text, and keys that don't match it stay Nothing. Empty or
            ' unreadable minimums become 0.
            ClienteApi.GuardarCondicionPromocion(promocionSeleccionadaId, New CondicionPromocionInfo() With {
                .Alcance = cboAlcance.Text,
                .ArticuloId = condArticuloId,
                .LineaId = condLineaId,
                .MarcaId = condMarcaId,
                .CantidadMinima = LeerDecimal(txtCantMinima, 0D),
                .ImporteMinimo = LeerDecimal(txtImpMinimo, 0D)})
            ' The detail reloads first, then the main list, which has per-promotion Cond. and
            ' Prem. columns. Cargar's reselection loads the detail once more.
            CargarDetalle()
            Cargar()
            Avisar("Condicion agregada.")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub QuitarCondicion(sender As Object, e As EventArgs)
        ' Deletes the selected condition at once by its hidden id, read as Int64. With no current
        ' row nothing happens.
        If gridCondiciones.CurrentRow Is Nothing Then Exit Sub
        Dim dv As DataRowView = TryCast(gridCondiciones.CurrentRow.DataBoundItem, DataRowView)
        If dv Is Nothing Then Exit Sub
        ClienteApi.EliminarCondicionPromocion(Convert.ToInt64(dv("id")))
        CargarDetalle()
        Cargar()
        Avisar("Condicion quitada.")
    End Sub

    ' ------------------------------------------------------------------
    '  Premios
    ' ------------------------------------------------------------------
    Private Sub AplicarArticuloPremio(articuloId As Integer)
        Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If art Is Nothing Then Exit Sub
        premioArticuloId = articuloId
        txtPremioArticulo.Text = art.Codigo
        lblPremioArticulo.Text = art.Codigo & " - " & art.Descripcion
    End Sub

    Private Sub AgregarPremio(sender As Object, e As EventArgs)
        If promocionSeleccionadaId = 0 Then
            MessageBox.Show("Guarda primero la promocion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' An emptied box discards an article chosen earlier, so Nothing (the triggering article)
        ' is sent. Text typed without the search keeps the last chosen id.
        If txtPremioArticulo.Text.Trim() = "" Then premioArticuloId = Nothing
        ' Following the hints on this form, a 3x2 prize has an empty article and this box checked.
        ' A checked box together with a chosen article is refused before anything is sent.
        If chkSaleDeLoLlevado.Checked AndAlso premioArticuloId.HasValue Then
            MessageBox.Show("Un premio que sale de lo que el cliente ya lleva no puede ser otro articulo." & Environment.NewLine & Environment.NewLine &
                            "Deja el articulo vacio (es el mismo que disparo la promocion), o desmarca la casilla si de verdad quieres regalar mercancia adicional.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ' TipoPremio comes from the fixed list, and the label beside Valor says it is read as
            ' a percentage or fixed price by type. Unreadable cantidad or valor become 0.
            ClienteApi.GuardarPremioPromocion(promocionSeleccionadaId, New PremioPromocionInfo() With {
                .TipoPremio = cboTipoPremio.Text,
                .ArticuloId = premioArticuloId,
                .Cantidad = LeerDecimal(txtPremioCantidad, 0D),
                .Valor = LeerDecimal(txtPremioValor, 0D),
                .SaleDeLoLlevado = chkSaleDeLoLlevado.Checked})
            CargarDetalle()
            Cargar()
            Avisar("Premio agregado.")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub QuitarPremio(sender As Object, e As EventArgs)
        ' Deletes the selected prize at once by its hidden id, then refreshes the detail and the
        ' main list as QuitarCondicion does.
        If gridPremios.CurrentRow Is Nothing Then Exit Sub
        Dim dv As DataRowView = TryCast(gridPremios.CurrentRow.DataBoundItem, DataRowView)
        If dv Is Nothing Then Exit Sub
        ClienteApi.EliminarPremioPromocion(Convert.ToInt64(dv("id")))
        CargarDetalle()
        Cargar()
        Avisar("Premio quitado.")
    End Sub

    Private Sub Avisar(mensaje As String)
        ' Adds an "OK" prefix and the time, for example "OK  Premio agregado.    (14:05:32)", so a
        ' repeated identical message still shows as new.
        lblEstado.Text = "OK  " & mensaje & "    (" & DateTime.Now.ToString("HH:mm:ss") & ")"
    End Sub
End Class
