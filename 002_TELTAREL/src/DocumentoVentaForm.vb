' Builds a capture screen for sales documents: header fields for type, client, warehouse,
' currency, credit and payment; delivery and SAT payment controls; an article grid; and
' observations and totals. The constructor must first run Construir, which creates, positions and
' wires every control, and then fill the combos with the Cargar methods. Only after that are the
' draft binding, the visual theme and CambiosEnVivo applied to the finished control tree. The
' event handlers and the save path share the form-level fields that follow, such as tipoActual,
' the nullable document ids and the price-change dictionaries, rather than passing values between
' themselves.
Imports TELTAREL.Core

Partial Public Class DocumentoVentaForm
    Inherits Form

    Private Const PROCESO_NEGOCIO As String = "VENTA_CICLO"
    Private ReadOnly cboTipo As New ComboBox()
    Private ReadOnly lblEfectos As New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly cboCliente As New ComboBox()
    ''' <summary>
    ''' Read-only because the RFC is filled from the selected client, not typed by the user.
    ''' </summary>
    Private ReadOnly txtRFC As New TextBox() With {.[ReadOnly] = True}
    Private lblUsoCfdi As Label
    ''' <summary>
    ''' Hidden and read-only at start; the chosen code is kept in usoCfdiElegido, which starts as an
    ''' empty string.
    ''' </summary>
    Private ReadOnly txtUsoCfdi As New TextBox() With {.[ReadOnly] = True, .Visible = False}
    Private btnUsoCfdi As Button
    Private usoCfdiElegido As String = ""
    Private ReadOnly lblTelefono As New Label() With {.Text = "Tel: -", .Width = 220}
    Private ReadOnly lblEmail As New Label() With {.Text = "Email: -", .Width = 260}
    Private ReadOnly lblDireccionCliente As New Label() With {.Text = "Direccion: -", .Width = 480, .AutoEllipsis = True}
    Private ReadOnly lblSuspendido As New Label() With {
        .Text = "CLIENTE SUSPENDIDO POR FALTA DE PAGO",
        .ForeColor = Color.White,
        .BackColor = Color.Firebrick,
        .TextAlign = ContentAlignment.MiddleCenter,
        .Visible = False,
        .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
    }
    ''' <summary>
    ''' Uses the same text and background colours as the low-cost warning, so both warnings look
    ''' alike.
    ''' </summary>
    Private ReadOnly lblFaltaFiscal As New Label() With {
        .ForeColor = AvisoBajoCosto.ColorTexto,
        .BackColor = AvisoBajoCosto.ColorFondo,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Visible = False,
        .AutoEllipsis = True,
        .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
    }
    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly cboMoneda As New ComboBox()
    Private ReadOnly dtpVencimiento As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short]}
    ''' <summary>
    ''' The range is 0 to 3650 days; typed values outside it are clamped by the control, but
    ''' assigning Value outside it in code throws ArgumentOutOfRangeException.
    ''' </summary>
    Private ReadOnly nudDiasCredito As New NumericUpDown() With {.Minimum = 0, .Maximum = 3650}
    Private ReadOnly cboFormaPago As New ComboBox()
    Private ReadOnly lblFormaPago As New Label() With {.Text = "Forma de pago", .Width = 90}
    Private ReadOnly lblMetodoSat As New Label() With {.Text = "Método", .Visible = False}
    ''' <summary>
    ''' Both SAT combos start disabled and hidden, and DropDownList means the user can only pick
    ''' listed items, never free text.
    ''' </summary>
    Private ReadOnly cboMetodoSat As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Enabled = False, .Visible = False}
    Private ReadOnly lblFormaSat As New Label() With {.Text = "Forma SAT", .Visible = False}
    Private ReadOnly cboFormaSat As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Enabled = False, .Visible = False}
    ''' <summary>
    ''' Not created here; it stays Nothing until code elsewhere assigns a dictionary.
    ''' </summary>
    Private formasSat As Dictionary(Of String, String)
    ''' <summary>
    ''' Backing field of CerrarAlGuardar; it defaults to False, so the form stays open after saving
    ''' unless a caller sets the property.
    ''' </summary>
    Private _CerrarAlGuardar As Boolean

    ''' <summary>Indica si el formulario se cierra al guardar.</summary>
    Public Property CerrarAlGuardar As Boolean
        Get
            Return _CerrarAlGuardar
        End Get
        Set(value As Boolean)
            Me._CerrarAlGuardar = value
        End Set
    End Property

    ''' <summary>True si el usuario eligio el metodo SAT a mano.</summary>
    Private satElegidoAMano As Boolean
    Private pintandoSat As Boolean
    ''' <summary>
    ''' These two cobro flags start False and are kept as form state, so they carry whatever value
    ''' was last set.
    ''' </summary>
    Private cobroElegibleActual As Boolean = False
    Private cobroSoloLecturaActual As Boolean = False
    Private ReadOnly lblLimite As New Label() With {.Text = "Limite: -", .Width = 190}
    Private ReadOnly lblSaldo As New Label() With {.Text = "Saldo: -", .Width = 190}
    Private ReadOnly lblDisponible As New Label() With {.Text = "Disponible: -", .Width = 190}
    Private ReadOnly chkEnviaDomicilio As New CheckBox() With {.Text = "Enviar a domicilio (embarque, modulo Logistica)"}
    Private ReadOnly chkApartar As New CheckBox() With {.Text = "Apartar existencia (reservarla para este pedido)", .Visible = False}
    ''' <summary>
    ''' Starts hidden but already checked, so making it visible shows the option as on unless the
    ''' user clears it.
    ''' </summary>
    Private ReadOnly chkSinAfectarRepositorios As New CheckBox() With {.Text = "Ya cobrada en el sistema anterior: no afectar repositorios (caja, banco)", .Visible = False, .Checked = True, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .ForeColor = Color.DarkGreen}
    ''' <summary>
    ''' Disabled to match the unchecked delivery box; EnviaDomicilioCambio keeps the two in step.
    ''' </summary>
    Private ReadOnly dtpFechaEnvio As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Enabled = False}
    Private ReadOnly txtDireccionEntrega As New TextBox()
    Private ReadOnly lblPeso As New Label() With {.Text = "Peso: 0.00 kg", .Width = 200}
    Private ReadOnly txtBuscarArticulo As New TextBox()
    Private ReadOnly btnPrecioMargen As New Button()
    Private modoMargen As String = "VENTA"
    Private ReadOnly txtObservaciones As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}
    ''' <summary>
    ''' Disabled at start; it edits the observations of the current grid row rather than the whole
    ''' document.
    ''' </summary>
    Private ReadOnly txtObsPartida As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True, .Enabled = False}
    Private ReadOnly lblObsPartida As New Label() With {.Text = "Observaciones de la partida"}
    Private pintandoObsPartida As Boolean
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTotal As New Label() With {.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)}
    Private ReadOnly btnJalar As New Button() With {.Text = "Jalar de documento anterior...", .Width = 220}
    Private tipoActual As TipoDocumentoInfo
    Private btnGuardar As Button
    Private lblBajoCosto As Label
    Private fichaBajoCosto As String = Nothing
    ''' <summary>
    ''' The three nullable Long ids below use Nothing to mean that no reference, edited or corrected
    ''' document is set.
    ''' </summary>
    Private documentoReferenciaSeleccionado As Long?
    Private documentoAModificar As Long?
    Private pesoTotalActual As Decimal = 0D
    Private efectosBase As String = ""
    ''' <summary>
    ''' Keys are DataRow objects, so entries match by row reference; a rebuilt row with the same
    ''' values will not find its old price.
    ''' </summary>
    Private ReadOnly precioAntesDeHermana As New Dictionary(Of DataRow, Decimal)()
    Private actualizandoFechaCredito As Boolean = False
    Private corrigeDocumentoId As Long?
    Private fichaCambioPrecio As String = Nothing
    ''' <summary>
    ''' Not ReadOnly, so the whole dictionary can be replaced; it is keyed by an Integer per row.
    ''' </summary>
    Private partidasCambiadas As New Dictionary(Of Integer, PartidaPrecioCambiadoDTO)()

    ''' <summary>
    ''' Builds and fills the form. Construir must come before the Cargar calls, because those fill
    ''' combos that Construir creates and wires.
    ''' </summary>
    Public Sub New()
        Text = "Documentos de venta (Cotizacion / Pedido / Remision / Factura)"
        Width = 1040
        Height = 840
        Construir()
        CargarTipos()
        CargarClientes()
        CargarAlmacenes()
        CargarMonedas()
        CargarFormasPago()
        ' Borrador del documento mientras se captura.
        BorradorDocumento.Vincular(Me, grid, AddressOf CodigoTipoSeleccionado, Function() If(cboCliente.Text, ""), Nothing, Nothing, Nothing)
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    ''' <summary>
    ''' Opens the form already set to one document type; the chained Me.New() must run first so that
    ''' the type list exists.
    ''' </summary>
    Public Sub New(tipoDocumentoCodigo As String)
        Me.New()
        ' Changing the selection raises cboTipo.SelectedIndexChanged, so TipoCambio runs just as
        ' if the user had picked that type.
        cboTipo.SelectedValue = tipoDocumentoCodigo
    End Sub

    ''' <summary>
    ''' Creates every control with fixed pixel bounds, arranged as rows on a 1040 by 840 form, and
    ''' attaches their handlers.
    ''' </summary>
    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Tipo de documento", .Left = 20, .Top = 20, .Width = 110})
        cboTipo.SetBounds(135, 17, 260, 24)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The handler is attached before CargarTipos fills the list, so any selection made while
        ' the list loads already reaches TipoCambio.
        AddHandler cboTipo.SelectedIndexChanged, AddressOf TipoCambio
        ' The lambda drops the sender and event arguments because FormaPagoCambio takes none.
        AddHandler cboFormaPago.SelectedIndexChanged, Sub() FormaPagoCambio()
        Controls.Add(cboTipo)
        lblEfectos.SetBounds(410, 20, 610, 20)
        Controls.Add(lblEfectos)

        Controls.Add(New Label() With {.Text = "Cliente", .Left = 20, .Top = 55, .Width = 70})
        cboCliente.SetBounds(135, 52, 220, 24)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler cboCliente.SelectedIndexChanged, AddressOf ClienteCambio
        Controls.Add(cboCliente)

        ' Alta rapida de cliente nuevo sin salir del documento.
        Dim btnAltaCliente As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cliente nuevo")
        ' The button sits 4 pixels to the right of the client combo, 26 pixels wide and as tall as
        ' the combo.
        btnAltaCliente.Location = New Point(cboCliente.Right + 4, cboCliente.Top)
        btnAltaCliente.Size = New Size(26, cboCliente.Height)
        modAltaRapidaCombo.AgregarJuntoA(btnAltaCliente, cboCliente)
        ' Links the button to a ClientesForm under the key "posClientes" and passes CargarClientes
        ' so the list can be reloaded after a new client is added.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaCliente, cboCliente, "posClientes",
            Function() New ClientesForm(Nothing), AddressOf CargarClientes)

        ' An id picked in the search dialog is assigned to SelectedValue; when it changes the
        ' selection, ClienteCambio runs.
        modBusquedaRapida.AgregarBotonBusqueda(Me, cboCliente, "Buscar cliente (F9)",
            Function() New BuscarClienteForm("", 0, False),
            Sub(id) cboCliente.SelectedValue = id, btnAltaCliente)

        Controls.Add(New Label() With {.Text = "RFC", .Left = 500, .Top = 55, .Width = 35})
        txtRFC.SetBounds(540, 52, 130, 24)
        Controls.Add(txtRFC)

        ' Uso del CFDI de la factura.
        UiHelpers.AgregarCampo(Me, "Uso CFDI", 680, 55, txtUsoCfdi, 230, 24, 62, lblUsoCfdi)
        lblUsoCfdi.Visible = False
        btnUsoCfdi = modBusquedaRapida.CrearBotonBusqueda("Uso del CFDI de esta factura (F9)")
        btnUsoCfdi.SetBounds(txtUsoCfdi.Right + 4, txtUsoCfdi.Top, 26, txtUsoCfdi.Height)
        btnUsoCfdi.Visible = False
        Controls.Add(btnUsoCfdi)
        AddHandler btnUsoCfdi.Click, Sub() UsoCfdiBotonClic()
        ' F9 on the Uso CFDI box opens the same chooser as the button, matching the F9 hint used
        ' on the other search buttons.
        AddHandler txtUsoCfdi.KeyDown, Sub(s, e)
                                           ' SuppressKeyPress keeps the F9 key from reaching the
                                           ' read-only text box.
                                           If e.KeyCode = Keys.F9 Then
                                               e.SuppressKeyPress = True
                                               ElegirUsoCfdi()
                                           End If
                                       End Sub

        ' The panel holds three labels side by side at offsets 0, 220 and 480; the address is
        ' widened to 500 here, and AutoEllipsis cuts off long addresses.
        Dim pnlCliente As New Panel() With {
            .Left = 20, .Top = 80, .Width = 990, .Height = 20, .BorderStyle = BorderStyle.None}
        lblTelefono.SetBounds(0, 1, 220, 18)
        lblEmail.SetBounds(220, 1, 260, 18)
        lblDireccionCliente.SetBounds(480, 1, 500, 18)
        pnlCliente.Controls.AddRange(New Control() {lblTelefono, lblEmail, lblDireccionCliente})
        Controls.Add(pnlCliente)

        ' Aviso de servicio suspendido por falta de pago.
        lblSuspendido.SetBounds(20, 103, 400, 22)
        Controls.Add(lblSuspendido)

        ' Aviso fiscal.
        lblFaltaFiscal.SetBounds(430, 103, 580, 22)
        Controls.Add(lblFaltaFiscal)

        Controls.Add(New Label() With {.Text = "Almacen", .Left = 20, .Top = 133, .Width = 70})
        cboAlmacen.SetBounds(135, 130, 220, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAlmacen)

        Controls.Add(New Label() With {.Text = "Vencimiento", .Left = 370, .Top = 133, .Width = 80})
        dtpVencimiento.SetBounds(450, 130, 110, 24)
        AddHandler dtpVencimiento.ValueChanged, AddressOf VencimientoCambio
        Controls.Add(dtpVencimiento)

        Controls.Add(New Label() With {.Text = "Dias credito", .Left = 570, .Top = 133, .Width = 70})
        nudDiasCredito.SetBounds(642, 130, 55, 24)
        AddHandler nudDiasCredito.ValueChanged, AddressOf DiasCreditoCambio
        Controls.Add(nudDiasCredito)

        ' Forma de pago.
        lblFormaPago.SetBounds(710, 133, 90, 20)
        Controls.Add(lblFormaPago)
        cboFormaPago.SetBounds(805, 130, 170, 24)
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboFormaPago)

        Dim lblMoneda As Label = Nothing
        ' lblMoneda receives the created label through AgregarCampo and is not used again in this
        ' method.
        UiHelpers.AgregarCampo(Me, "Moneda", 20, 167, cboMoneda, 100, 24, UiHelpers.AnchoLabelCompacto, lblMoneda)
        cboMoneda.DropDownStyle = ComboBoxStyle.DropDownList

        ' Barra de credito: limite, saldo y disponible del cliente.
        Dim pnlCredito As New Panel() With {
            .Left = 20, .Top = 201, .Width = 620, .Height = 24, .BorderStyle = BorderStyle.None}
        lblLimite.SetBounds(0, 3, 190, 18)
        lblSaldo.SetBounds(190, 3, 190, 18)
        lblDisponible.SetBounds(380, 3, 190, 18)
        pnlCredito.Controls.AddRange(New Control() {lblLimite, lblSaldo, lblDisponible})
        Controls.Add(pnlCredito)

        ' Metodo y forma de pago del SAT.
        lblMetodoSat.SetBounds(650, 204, 50, 20)
        cboMetodoSat.SetBounds(700, 201, 105, 24)
        lblFormaSat.SetBounds(815, 204, 65, 20)
        cboFormaSat.SetBounds(880, 201, 130, 24)
        Controls.AddRange(New Control() {lblMetodoSat, cboMetodoSat, lblFormaSat, cboFormaSat})
        ' La lista despliega mas ancha que el combo para que se vean los textos largos.
        cboFormaSat.DropDownWidth = 300
        ' SelectionChangeCommitted fires only when the user picks an item, not when code sets the
        ' selection, so filling or setting these combos never runs MarcarSatAMano.
        AddHandler cboMetodoSat.SelectionChangeCommitted, Sub() MarcarSatAMano()
        AddHandler cboFormaSat.SelectionChangeCommitted, Sub() MarcarSatAMano()

        chkEnviaDomicilio.SetBounds(20, 235, 320, 24)
        AddHandler chkEnviaDomicilio.CheckedChanged, AddressOf EnviaDomicilioCambio
        Controls.Add(chkEnviaDomicilio)
        ' Reserving stock starts hidden.
        chkApartar.SetBounds(600, 235, 330, 24)
        Controls.Add(chkApartar)
        ' Sits at the right end of the article search row, beside txtBuscarArticulo, which ends at
        ' x 410.
        chkSinAfectarRepositorios.SetBounds(460, 293, 550, 28)
        Controls.Add(chkSinAfectarRepositorios)
        Controls.Add(New Label() With {.Text = "Fecha de envio", .Left = 360, .Top = 238, .Width = 100})
        dtpFechaEnvio.SetBounds(465, 235, 110, 24)
        Controls.Add(dtpFechaEnvio)
        Controls.Add(New Label() With {.Text = "Direccion de entrega", .Left = 20, .Top = 265, .Width = 130})
        txtDireccionEntrega.SetBounds(155, 262, 855, 24)
        Controls.Add(txtDireccionEntrega)

        Controls.Add(New Label() With {.Text = "Codigo / codigo de barras", .Left = 20, .Top = 299, .Width = 160})
        txtBuscarArticulo.SetBounds(190, 296, 220, 24)
        AddHandler txtBuscarArticulo.KeyDown, AddressOf AgregarPorCodigoKeyDown
        Controls.Add(txtBuscarArticulo)
        ' The dialog opens with the trimmed search text and the current warehouse. The fourth
        ' argument is True when the active company does not allow selling without stock. The
        ' chosen id is added with quantity 1.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtBuscarArticulo,
            "Buscar articulo por codigo, codigo de barras o descripcion (F9)",
            Function() New BuscarArticuloForm(txtBuscarArticulo.Text.Trim(),
                AlmacenSeleccionadoId(),
                False,
                Not ClienteApi.PermiteVenderSinExistencia(Sesion.EmpresaActivaId),
                False, False),
            Sub(id) AgregarArticuloPorId(id, Nothing, 1D), Nothing)

        Dim btnAgregar As New Button() With {.Text = "Agregar articulo...", .Left = 20, .Top = 333, .Width = 150}
        AddHandler btnAgregar.Click, AddressOf AgregarRenglon
        Controls.Add(btnAgregar)
        Dim btnQuitar As New Button() With {.Text = "Quitar renglon", .Left = 180, .Top = 333, .Width = 130}
        AddHandler btnQuitar.Click, AddressOf QuitarRenglon
        Controls.Add(btnQuitar)
        ' Jalar renglones de otro documento.
        btnJalar.SetBounds(320, 333, 220, 23)
        Controls.Add(btnJalar)
        AddHandler btnJalar.Click, AddressOf JalarDocumento
        Dim btnAux As New Button() With {.Text = "Serie/lote/ubicacion...", .Left = 550, .Top = 333, .Width = 170}
        AddHandler btnAux.Click, AddressOf EditarControlAuxiliar
        Controls.Add(btnAux)
        btnPrecioMargen.SetBounds(730, 333, 175, 23)
        btnPrecioMargen.Text = "Precio x utilidad (F6)"
        ' Shown only when the session has both the cost-view permission and the margin-pricing
        ' permission.
        btnPrecioMargen.Visible = Sesion.TienePermiso("posVerCosto") AndAlso Sesion.TienePermiso("posPrecioMargen")
        AddHandler btnPrecioMargen.Click, Sub() PrecioMargenClic()
        Controls.Add(btnPrecioMargen)

        ' Rows cannot be added by the user (AllowUserToAddRows is False), so every row enters
        ' through the add, search or pull paths.
        grid.SetBounds(20, 373, 990, 222)
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellEndEdit, AddressOf GridCellEndEdit
        AddHandler grid.CellBeginEdit, AddressOf GridCellBeginEdit
        AddHandler grid.KeyDown, AddressOf GridKeyDown
        AddHandler grid.EditingControlShowing, AddressOf GridEditingControlShowing
        ' Because a DataError handler is attached, the grid does not show its own default error
        ' dialog when a cell value fails to convert.
        AddHandler grid.DataError, AddressOf GridDataError
        Controls.Add(grid)

        ' Aviso de bajo costo bajo el grid.
        lblBajoCosto = AvisoBajoCosto.ColocarBajo(grid)

        ' Runs after the grid handlers are attached, so any edit events raised while the columns
        ' are set up already reach them.
        InicializarGrid()

        ' Observaciones por partida y observaciones generales.
        lblObsPartida.SetBounds(20, 600, 490, 18)
        Controls.Add(lblObsPartida)
        txtObsPartida.SetBounds(20, 618, 490, 60)
        Controls.Add(txtObsPartida)
        Controls.Add(New Label() With {.Text = "Observaciones del documento", .Left = 520, .Top = 600, .Width = 490, .Height = 18})
        txtObservaciones.SetBounds(520, 618, 490, 60)
        Controls.Add(txtObservaciones)
        ' Attached only after txtObsPartida exists, since moving between cells refreshes that box
        ' for the current row.
        AddHandler grid.CurrentCellChanged, Sub() CeldaActualCambio()
        AddHandler txtObsPartida.TextChanged, AddressOf ObsPartidaCambio

        lblPeso.SetBounds(20, 683, 200, 22)
        Controls.Add(lblPeso)
        lblTotal.SetBounds(20, 712, 300, 28)
        Controls.Add(lblTotal)

        btnGuardar = New Button() With {.Text = "Guardar documento", .Left = 20, .Top = 754, .Width = 200, .Height = 36}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)
        ' Si el tipo elegido se timbra al guardar, el boton lo indica.
        If tipoActual IsNot Nothing AndAlso TiposDocumento.SeTimbraAlGuardar(tipoActual.Codigo) Then
            btnGuardar.Text = "Guardar y timbrar"
        End If
    End Sub

    ''' <summary>
    ''' Keeps the shipping date usable only while home delivery is checked; unchecking disables the
    ''' picker but keeps its value.
    ''' </summary>
    Private Sub EnviaDomicilioCambio(sender As Object, e As EventArgs)
        dtpFechaEnvio.Enabled = chkEnviaDomicilio.Checked
    End Sub
End Class
