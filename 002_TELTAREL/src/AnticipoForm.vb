''' <summary>
''' Registers and applies advance payments for either a customer (receivable) or a supplier
''' (payable), depending on the FamiliaCobranza passed to the constructor. The constructor builds
''' the anchored layout and fills the entity, concept, payment-method and account combos. Changing
''' the entity calls RecargarDeEntidad, which reads the entity's available advances and open
''' documents from ClienteApi into the anticipos and deuda lists. The grids and the summary are then
''' repainted from those lists. The user can register a new advance, fill the "aplicar" column by
''' hand or with RepartirTodo, apply it, or undo one application. Every successful write ends with
''' RecargarDeEntidad, so the grids always show the server's latest balances.
''' </summary>
Public Class AnticipoForm
    Inherits Form

    ''' <summary>
    ''' Chosen once in the constructor; every ClienteApi call in the form passes it so reads and
    ''' writes stay in the same receivable or payable family.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    ''' <summary>
    ''' True only for FamiliaCobranza.CXC; any other family value takes the supplier wording,
    ''' supplier combos and supplier document lookups.
    ''' </summary>
    Private ReadOnly esCliente As Boolean

    'el formulario se arma a mano y queda anclado: el panel de arriba captura
    'el anticipo nuevo y los dos paneles de abajo reparten el trabajo. al pie
    'va el resumen "cuanto queda por cobrar" que el cajero revisa antes de guardar
    Private ReadOnly grpNuevo As New GroupBox()
    ''' <summary>
    ''' Entity picker whose selection change drives RecargarDeEntidad; its values are entity ids.
    ''' </summary>
    Private ReadOnly cboEntidad As New ComboBox()
    Private ReadOnly txtImporte As New TextBox()
    Private ReadOnly cboFormaPago As New ComboBox()
    Private ReadOnly cboRepositorio As New ComboBox()
    Private ReadOnly cboConcepto As New ComboBox()
    Private ReadOnly txtConcepto As New TextBox()
    ''' <summary>
    ''' Shows whether the advance goes through the user's open cash session or a treasury account;
    ''' CargarCombosDinero sets its text.
    ''' </summary>
    Private ReadOnly lblCaja As New Label() With {.AutoSize = False, .ForeColor = Color.FromArgb(23, 42, 74)}
    Private ReadOnly grpDisponibles As New GroupBox()
    ''' <summary>
    ''' Read-only list of advances with unused credit; its current row decides which advance
    ''' AnticipoSeleccionado returns.
    ''' </summary>
    Private ReadOnly gridAnticipos As New DataGridView()
    ''' <summary>
    ''' Shows where the selected advance was applied; the hidden documento_cargo_id column
    ''' identifies the row that DeshacerAplicacion undoes.
    ''' </summary>
    Private ReadOnly gridAplicaciones As New DataGridView()
    Private ReadOnly lblTituloAplicaciones As New Label() With {.AutoSize = False, .Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)}
    Private ReadOnly grpAplicar As New GroupBox()
    ''' <summary>
    ''' Open documents of the entity; only the "aplicar" column is editable and holds the amount to
    ''' apply to each document.
    ''' </summary>
    Private ReadOnly gridDeuda As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Font = New Drawing.Font("Segoe UI", 10, FontStyle.Bold)}

    'se guardan los catalogos del ultimo refresco; el grid.DataSource siempre
    'es una copia diferente para que tocar aplicar no contamine el original
    Private anticipos As New List(Of DocumentoAbiertoDTO)
    ''' <summary>
    ''' Open documents of the current entity, refreshed together with anticipos; ActualizarResumen
    ''' sums their Saldo.
    ''' </summary>
    Private deuda As New List(Of DocumentoAbiertoDTO)
    ''' <summary>
    ''' Id of the user's open cash session, or Nothing when there is none or the lookup failed; it
    ''' decides whether a treasury account is required when registering.
    ''' </summary>
    Private sesionCajaId As Long? = Nothing

    ''' <summary>
    ''' The call order matters: Construir must create the controls before the Cargar methods bind
    ''' data to them, and the theme is applied last so it reaches every control already added.
    ''' </summary>
    Public Sub New(familiaCobranza As FamiliaCobranza)
        familia = familiaCobranza
        esCliente = (familia = FamiliaCobranza.CXC)

        Text = If(esCliente, "Anticipos de cliente", "Anticipos a proveedor")
        Width = 1500
        Height = 880
        MinimumSize = New Drawing.Size(1180, 640)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CargarEntidades()
        CargarConceptos()
        CargarCombosDinero()

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    'distribucion: arriba el anticipo nuevo, abajo dos paneles (anticipos con
    'credito sin aplicar a la izquierda, documentos con deuda a la derecha) y
    'al pie el total que queda pendiente de cobrar
    Private Sub Construir()
        ' --- Panel superior: alta del anticipo nuevo. ---
        grpNuevo.Text = If(esCliente, "Recibir anticipo", "Entregar anticipo")
        ' Sizes come from ClientSize at construction time, after Width and Height are set, so the
        ' starting layout matches the 1500x880 window and anchoring handles later resizes.
        grpNuevo.SetBounds(16, 12, ClientSize.Width - 32, 176)
        grpNuevo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpNuevo)

        Dim y As Integer = 30

        ' Renglon 1: entidad + importe.
        UiHelpers.AgregarCampo(grpNuevo, If(esCliente, "Cliente", "Proveedor"), 16, y, cboEntidad, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboEntidad.DropDownStyle = ComboBoxStyle.DropDownList
        ' The handler is attached before CargarEntidades binds the list, so the selection change
        ' from that first binding (and from any reload after a quick add) refills the grids.
        AddHandler cboEntidad.SelectedIndexChanged, AddressOf RecargarDeEntidad
        Dim botonAltaRapidaEntidad = modAltaRapidaCombo.CrearBotonAltaRapida(If(esCliente, "Agregar cliente nuevo", "Agregar proveedor nuevo"))
        modAltaRapidaCombo.AgregarJuntoA(botonAltaRapidaEntidad, cboEntidad)
        botonAltaRapidaEntidad.Location = New Point(cboEntidad.Right + 4, cboEntidad.Top)
        botonAltaRapidaEntidad.Size = New Size(26, cboEntidad.Height)
        If esCliente Then
            ' After the quick-add form closes, CargarEntidades is passed as the callback so the
            ' new entity appears in the combo.
            modAltaRapidaCombo.VincularAltaRapida(botonAltaRapidaEntidad, cboEntidad, "posClientes", Function() New ClientesForm(Nothing), AddressOf CargarEntidades)
        Else
            modAltaRapidaCombo.VincularAltaRapida(botonAltaRapidaEntidad, cboEntidad, "posProveedores", Function() New ProveedoresForm(Nothing, Nothing), AddressOf CargarEntidades)
        End If
        ' The search form is built on demand for the active company, and the id it returns goes to
        ' SeleccionarEntidadBuscada, which selects it in the combo.
        modBusquedaRapida.AgregarBotonBusqueda(Me, cboEntidad, If(esCliente, "Buscar cliente (F9)", "Buscar proveedor (F9)"),
            Function() If(esCliente, CType(New BuscarClienteForm("", Sesion.EmpresaActivaId, False), Form), New BuscarProveedorForm("", Sesion.EmpresaActivaId, False, Nothing, False, False)),
            Sub(id) SeleccionarEntidadBuscada(id), botonAltaRapidaEntidad)
        UiHelpers.AgregarCampo(grpNuevo, "Importe", 530, y, txtImporte, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        txtImporte.TextAlign = HorizontalAlignment.Right

        ' Renglon 2: concepto + forma de pago.
        y += 38
        UiHelpers.AgregarCampo(grpNuevo, "Concepto", 16, y, cboConcepto, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpNuevo, "Forma de pago", 530, y, cboFormaPago, 180, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList

        ' Renglon 3: cuenta de tesoreria + descripcion. La cuenta apunta al banco o efectivo por donde entro el dinero para que el flujo de caja lo reparta a la cuenta que sea.
        y += 38
        UiHelpers.AgregarCampo(grpNuevo, "Cuenta", 16, y, cboRepositorio, 330, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboRepositorio.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpNuevo, "Detalle", 530, y, txtConcepto, 260, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        ' Renglon abajo al alto del panel: en cajero aparece un mensaje que avisa que el anticipo entra por su caja abierta y no se necesita cuenta.
        lblCaja.SetBounds(16, y + 32, 800, 20)
        grpNuevo.Controls.Add(lblCaja)

        ' Boton Registrar a la derecha del panel.
        Dim btnRegistrar As New Button() With {.Text = If(esCliente, "Recibir anticipo", "Entregar anticipo"), .Width = 180, .Height = 32}
        btnRegistrar.Location = New Point(grpNuevo.Width - 200, 30)
        btnRegistrar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRegistrar.BackColor = Color.FromArgb(39, 174, 96)
        btnRegistrar.ForeColor = Color.White
        AddHandler btnRegistrar.Click, AddressOf RegistrarAnticipo
        grpNuevo.Controls.Add(btnRegistrar)

        ' --- Sección inferior: dos paneles lado a lado (anticipos disponibles / deuda). ---
        Dim mitadAncho As Integer = CInt((ClientSize.Width - 48) / 2)
        Dim topInferior As Integer = grpNuevo.Bottom + 12
        ' The 64 pixels kept below the panels hold the summary label placed at ClientSize.Height -
        ' 52.
        Dim altoBloque As Integer = ClientSize.Height - topInferior - 64

        grpDisponibles.Text = "Anticipos con credito sin aplicar"
        grpDisponibles.SetBounds(16, topInferior, mitadAncho, altoBloque)
        ' The right panel is anchored right at its width and the left one stretches sideways, so
        ' narrowing the form narrows the left panel instead of sliding the right one over it.
        grpDisponibles.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(grpDisponibles)

        ' The advances grid takes 55% of the panel height after 120 pixels are kept for the title,
        ' the applications grid and the button; a 500-pixel panel gives (500-120)*0.55 = 209.
        Dim alturaGridAnticipos As Integer = CInt((grpDisponibles.Height - 120) * 0.55)
        ConfigurarGrid(gridAnticipos)
        gridAnticipos.SetBounds(12, 24, grpDisponibles.Width - 24, alturaGridAnticipos)
        gridAnticipos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler gridAnticipos.SelectionChanged, AddressOf AnticipoSeleccionadoCambio
        grpDisponibles.Controls.Add(gridAnticipos)

        ' The title sits 8 pixels below the advances grid.
        lblTituloAplicaciones.SetBounds(12, 24 + alturaGridAnticipos + 8, grpDisponibles.Width - 24, 18)
        lblTituloAplicaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTituloAplicaciones.Text = "Aplicaciones del anticipo seleccionado"
        grpDisponibles.Controls.Add(lblTituloAplicaciones)

        ConfigurarGrid(gridAplicaciones)
        gridAplicaciones.ReadOnly = True
        ' The applications grid starts 30 pixels below the advances grid: 8 of gap, 18 of title
        ' and 4 more.
        Dim alturaArrancaAplicaciones As Integer = 24 + alturaGridAnticipos + 30
        ' Its height stops 46 pixels above the panel bottom, leaving room for the undo button
        ' placed at Height - 40.
        gridAplicaciones.SetBounds(12, alturaArrancaAplicaciones, grpDisponibles.Width - 24, grpDisponibles.Height - alturaArrancaAplicaciones - 46)
        gridAplicaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grpDisponibles.Controls.Add(gridAplicaciones)

        ' Boton para deshacer la aplicacion seleccionada del grid de aplicaciones.
        Dim btnDeshacerAplicacion As New Button() With {.Text = "Deshacer esta aplicacion", .Width = 220, .Height = 30}
        btnDeshacerAplicacion.Location = New Point(12, grpDisponibles.Height - 40)
        btnDeshacerAplicacion.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnDeshacerAplicacion.Click, AddressOf DeshacerAplicacion
        grpDisponibles.Controls.Add(btnDeshacerAplicacion)

        grpAplicar.Text = If(esCliente, "Aplicar a documentos por cobrar", "Aplicar a documentos por pagar")
        grpAplicar.SetBounds(24 + mitadAncho, topInferior, mitadAncho, altoBloque)
        grpAplicar.Anchor = AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(grpAplicar)

        ConfigurarGrid(gridDeuda)
        ' The 76 pixels kept at the bottom hold the two apply buttons at Height - 44.
        gridDeuda.SetBounds(12, 24, grpAplicar.Width - 24, grpAplicar.Height - 76)
        gridDeuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grpAplicar.Controls.Add(gridDeuda)

        Dim btnAplicar As New Button() With {.Text = "Aplicar el importe capturado", .Width = 240, .Height = 30}
        btnAplicar.Location = New Point(12, grpAplicar.Height - 44)
        btnAplicar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnAplicar.Click, AddressOf AplicarAnticipo
        grpAplicar.Controls.Add(btnAplicar)

        Dim btnRepartir As New Button() With {.Text = "Aplicar todo lo posible", .Width = 200, .Height = 30}
        ' Placed just right of the 240-pixel apply button, which starts at x = 12.
        btnRepartir.Location = New Point(262, grpAplicar.Height - 44)
        btnRepartir.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnRepartir.Click, AddressOf RepartirTodo
        grpAplicar.Controls.Add(btnRepartir)

        ' --- Resumen pegado al pie: el total que queda por cobrar en esta entidad. ---
        lblResumen.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 44)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)
    End Sub

    Private Sub SeleccionarEntidadBuscada(entidadId As Integer)
        ' Non-positive ids are ignored, so a search that returns no id leaves the current
        ' selection unchanged.
        If entidadId <= 0 Then Return
        cboEntidad.SelectedValue = entidadId
        ' Setting SelectedValue to an id that is not in the bound list does not select it, so
        ' reading the value back is how a missing entity is detected.
        If cboEntidad.SelectedValue Is Nothing OrElse Convert.ToInt32(cboEntidad.SelectedValue) <> entidadId Then
            MessageBox.Show((If(esCliente, "Ese cliente", "Ese proveedor")) & " no esta en la lista (puede estar inactivo o ser de otra empresa).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub ConfigurarGrid(grid As DataGridView)
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        ' Column auto-sizing is off so the widths set by Encabezado stay as given.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    'el combo de concepto solo ofrece los conceptos que aplican a esta bandeja.
    'el texto libre sigue existiendo para una glosa extra
    Private Sub CargarConceptos()
        ' Reads the collection-concept catalog. DataTable.Select keeps rows whose familia is
        ' 'AMBAS' or the current family, and orders them by nombre.
        Dim catalogoConceptos = ClienteApi.ObtenerCatalogoGenerico("cat_conceptos_cobranza", True)
        Dim etiquetaFamilia As String = If(esCliente, "CXC", "CXP")
        Dim filas = catalogoConceptos.Select("familia = 'AMBAS' OR familia = '" & etiquetaFamilia & "'", "nombre")
        ' Items show "codigo - nombre", and the concept id is the combo value.
        UiHelpers.PoblarCombo(cboConcepto, filas, "id", Function(r) r("codigo").ToString() & " - " & r("nombre").ToString())
    End Sub

    ''' <summary>
    ''' Joins the chosen concept and the free detail into one text; for "C01 - Anticipo" and "pedido
    ''' 55" it returns "C01 - Anticipo -- pedido 55", and either part alone is returned as is when
    ''' the other is blank.
    ''' </summary>
    Private Function ConceptoCapturado() As String
        Dim seleccionado As String = If(cboConcepto.SelectedIndex >= 0, cboConcepto.Text, "")
        Dim libre As String = txtConcepto.Text.Trim()
        If String.IsNullOrWhiteSpace(libre) Then
            ConceptoCapturado = seleccionado
        ElseIf String.IsNullOrWhiteSpace(seleccionado) Then
            ConceptoCapturado = libre
        Else
            ConceptoCapturado = seleccionado & " -- " & libre
        End If
    End Function

    ''' <summary>
    ''' Also used as the quick-add callback; rebinding the DataSource refreshes the list and raises
    ''' the selection change that reloads the grids.
    ''' </summary>
    Private Sub CargarEntidades()
        Dim fuente = If(esCliente, ClienteApi.ObtenerClientesParaCombo(), ClienteApi.ObtenerProveedoresParaCombo())
        cboEntidad.DisplayMember = "nombre"
        cboEntidad.ValueMember = "id"
        cboEntidad.DataSource = fuente
    End Sub

    Private Sub CargarCombosDinero()
        ' A diferencia de pagos y cobros el anticipo no se divide en partidas, asi que se carga la forma de pago normal (sin el ajuste a mixto).
        Dim formasPago = ClienteApi.ObtenerFormasPagoContadoParaCombo()
        cboFormaPago.DisplayMember = "nombre"
        cboFormaPago.ValueMember = "id"
        cboFormaPago.DataSource = formasPago

        Dim repositorios = ClienteApi.ObtenerRepositoriosParaCombo()
        cboRepositorio.DisplayMember = "etiqueta"
        cboRepositorio.ValueMember = "id"
        cboRepositorio.DataSource = repositorios

        ' Si el usuario tiene sesion de caja abierta el anticipo entra por su caja y la cuenta de tesoreria queda ligada, si no hay caja se permite que cobre contra la cuenta de tesoreria seleccionada como cualquier otro bandeja.
        Try
            ' Looks up the user's open session at the main branch; any exception is treated the
            ' same as having no session, so the form falls back to a treasury account.
            Dim sesionCaja As CajaSesionDTO = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            If sesionCaja IsNot Nothing Then
                sesionCajaId = sesionCaja.Id
            End If
        Catch
            sesionCajaId = Nothing
        End Try
        If sesionCajaId IsNot Nothing Then
            ' With an open session the account combo is locked, since RegistrarAnticipo then sends
            ' the session id and no account.
            cboRepositorio.Enabled = False
            lblCaja.Text = "El anticipo entra por tu caja abierta (sesion #" & sesionCajaId.Value & "), no por una cuenta de tesoreria."
        Else
            lblCaja.Text = "Sin caja abierta: el anticipo se registra contra la cuenta de tesoreria seleccionada."
        End If
    End Sub

    Private Function EntidadSeleccionada() As Integer?
        ' Returns Nothing when the combo has no selection or holds a DBNull value, so callers can
        ' tell when no entity is selected.
        If cboEntidad.SelectedValue Is Nothing OrElse IsDBNull(cboEntidad.SelectedValue) Then Return Nothing
        Return CInt(cboEntidad.SelectedValue)
    End Function

    'el grid de anticipos y el de deuda se vuelven a llenar cada que cambia
    'de entidad o despues de un cobro
    Private Sub RecargarDeEntidad()
        Dim entidadId = EntidadSeleccionada()
        ' With no entity selected the grids keep whatever they showed before.
        If entidadId Is Nothing Then Return

        ' Both lists are read before anything is painted; if either call fails, the error is shown
        ' and the previous grids and lists remain as they were.
        Try
            anticipos = ClienteApi.ObtenerAnticiposDisponibles(familia, entidadId.Value)
            deuda = If(esCliente, ClienteApi.ObtenerDocumentosAbiertosCliente(entidadId.Value), ClienteApi.ObtenerDocumentosAbiertosProveedor(entidadId.Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Advances are painted first, because ActualizarResumen and CargarAplicaciones find the
        ' selected advance through gridAnticipos' current row and the anticipos list.
        PintarAnticipos()
        PintarDeuda()
        ActualizarResumen()
        CargarAplicaciones()
    End Sub

    Private Sub PintarAnticipos()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("tipo", GetType(String))
        tabla.Columns.Add("folio", GetType(String))
        tabla.Columns.Add("fecha", GetType(Date))
        tabla.Columns.Add("recibido", GetType(Decimal))
        tabla.Columns.Add("disponible", GetType(Decimal))

        For Each anticipo In anticipos
            ' Total fills the "recibido" column and Saldo fills "disponible", so the grid shows
            ' the original amount next to the credit still unused.
            tabla.Rows.Add(anticipo.DocumentoId, anticipo.Tipo, anticipo.Folio, anticipo.Fecha, anticipo.Total, anticipo.Saldo)
        Next

        gridAnticipos.DataSource = tabla
        ' The id column is hidden but stays bound, because AnticipoSeleccionado reads it to find
        ' the DTO.
        gridAnticipos.Columns("id").Visible = False
        Encabezado(gridAnticipos, "tipo", "Tipo", 150)
        Encabezado(gridAnticipos, "folio", "Folio", 190)
        Encabezado(gridAnticipos, "fecha", "Fecha", 90)
        Encabezado(gridAnticipos, "recibido", If(esCliente, "Recibido", "Entregado"), 110)
        Encabezado(gridAnticipos, "disponible", "Disponible", 110)
        FormatoImportes(gridAnticipos, New String() {"recibido", "disponible"})
        gridAnticipos.ReadOnly = True
    End Sub

    ''' <summary>
    ''' Runs on every selection change of the advances grid, so the summary and the applications
    ''' list follow the chosen advance.
    ''' </summary>
    Private Sub AnticipoSeleccionadoCambio()
        ActualizarResumen()
        CargarAplicaciones()
    End Sub

    'carga las aplicaciones del anticipo elegido arriba. Muestra que documentos del cliente o proveedor tienen el dinero aplicado para que el cajero vea en que se uso antes de decidir si lo deshace.
    Private Sub CargarAplicaciones()
        Dim anticipo = AnticipoSeleccionado()
        ' With no advance selected the applications grid is emptied and the title goes back to its
        ' default text.
        If anticipo Is Nothing Then
            gridAplicaciones.DataSource = Nothing
            lblTituloAplicaciones.Text = "Aplicaciones del anticipo seleccionado"
            Return
        End If
        Dim aplicaciones As DataTable
        Try
            aplicaciones = ClienteApi.ObtenerAplicacionesDeAnticipo(familia, anticipo.DocumentoId)
        Catch ex As Exception
            gridAplicaciones.DataSource = Nothing
            lblTituloAplicaciones.Text = "No se pudieron leer las aplicaciones: " & ex.Message
            Return
        End Try
        gridAplicaciones.DataSource = aplicaciones
        ' The column is hidden only when the returned table has it; it stays bound for
        ' DeshacerAplicacion to read.
        If gridAplicaciones.Columns.Contains("documento_cargo_id") Then gridAplicaciones.Columns("documento_cargo_id").Visible = False
        Encabezado(gridAplicaciones, "tipo", "Tipo", 150)
        Encabezado(gridAplicaciones, "folio", "Folio", 150)
        Encabezado(gridAplicaciones, "fecha", "Aplicado el", 100)
        Encabezado(gridAplicaciones, "importe_aplicado", "Aplicado", 100)
        Encabezado(gridAplicaciones, "total_documento", "Total", 100)
        Encabezado(gridAplicaciones, "saldo_documento", "Saldo", 100)
        Encabezado(gridAplicaciones, "estatus", "Estatus", 90)
        Encabezado(gridAplicaciones, "aplico", "Lo aplico", 130)
        FormatoImportes(gridAplicaciones, New String() {"importe_aplicado", "total_documento", "saldo_documento"})
        If gridAplicaciones.Columns.Contains("fecha") Then gridAplicaciones.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFecha
        ' Adds up the applied amounts for the title; rows of 150 and 50 give "mostrando 2
        ' documento(s) por $200".
        Dim acumulado As Decimal = 0D
        For Each fila As DataRow In aplicaciones.Rows
            acumulado += Convert.ToDecimal(fila("importe_aplicado"))
        Next
        lblTituloAplicaciones.Text = "Aplicaciones del anticipo " & anticipo.Folio & " -- mostrando " & aplicaciones.Rows.Count & " documento(s) por $" & FormatoPos.Moneda(acumulado)
    End Sub

    'deshace un abono del anticipo elegido: le regresa el credito y reabre el saldo del documento donde se habia aplicado sin mover dinero (es un error de captura, no un reembolso).
    Private Sub DeshacerAplicacion(sender As Object, e As EventArgs)
        Dim anticipo = AnticipoSeleccionado()
        If anticipo Is Nothing Then
            MessageBox.Show("Selecciona primero el anticipo de la lista de arriba.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If gridAplicaciones.CurrentRow Is Nothing OrElse gridAplicaciones.CurrentRow.Index < 0 Then
            MessageBox.Show("Selecciona la aplicacion que vas a deshacer.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The charged document id, the amount and the folio all come from the current row of the
        ' applications grid, not from the deuda list.
        Dim documentoCargoId As Long = Convert.ToInt64(gridAplicaciones.CurrentRow.Cells("documento_cargo_id").Value)
        Dim importeAplicado As Decimal = Convert.ToDecimal(gridAplicaciones.CurrentRow.Cells("importe_aplicado").Value)
        Dim tituloDocumento As String = gridAplicaciones.CurrentRow.Cells("folio").Value.ToString()
        ' The default button is No, so pressing Enter cancels instead of confirming.
        Dim confirmacion As DialogResult = MessageBox.Show("Deshacer la aplicacion de $" & FormatoPos.Moneda(importeAplicado) &
                                                            " del anticipo " & anticipo.Folio & " sobre el documento " & tituloDocumento & "?" &
                                                            Environment.NewLine & Environment.NewLine &
                                                            "El credito regresa al anticipo y el documento vuelve a deber ese importe. No se mueve dinero.",
                                                            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Return
        ' InputBox returns an empty string on Cancel, so cancelling is handled the same as giving
        ' no reason.
        Dim motivo As String = InputBox("¿Por que se deshace esta aplicacion? (obligatorio, queda en la bitacora)", "Deshacer aplicacion de anticipo")
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Debes indicar un motivo para deshacer la aplicacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The returned value is the advance's balance after the credit is restored, and it is
            ' shown to the user.
            Dim saldoRestaurado = ClienteApi.DesaplicarAnticipo(familia, anticipo.DocumentoId, documentoCargoId, Sesion.UsuarioActualID, motivo)
            MessageBox.Show("Aplicacion deshecha. El anticipo vuelve a tener $" & FormatoPos.Moneda(saldoRestaurado) & " disponible.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' The grids are reloaded only on success; an error returns early and leaves the current
        ' view in place.
        RecargarDeEntidad()
    End Sub

    Private Sub PintarDeuda()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("folio", GetType(String))
        tabla.Columns.Add("fecha", GetType(Date))
        tabla.Columns.Add("total", GetType(Decimal))
        tabla.Columns.Add("saldo", GetType(Decimal))
        ' The "aplicar" column starts at zero for every document, so each reload clears any
        ' amounts typed earlier.
        tabla.Columns.Add("aplicar", GetType(Decimal))

        For Each documento As DocumentoAbiertoDTO In deuda
            tabla.Rows.Add(documento.DocumentoId, documento.Folio, documento.Fecha, documento.Total, documento.Saldo, 0D)
        Next

        gridDeuda.DataSource = tabla
        gridDeuda.Columns("id").Visible = False
        Encabezado(gridDeuda, "folio", "Folio", 180)
        Encabezado(gridDeuda, "fecha", "Fecha", 90)
        Encabezado(gridDeuda, "total", "Total", 100)
        Encabezado(gridDeuda, "saldo", "Saldo", 100)
        Encabezado(gridDeuda, "aplicar", "Aplicar", 100)
        FormatoImportes(gridDeuda, New String() {"total", "saldo", "aplicar"})
        ' Every column except "aplicar" is locked, so the user can only enter the amount to apply.
        For Each columna As String In {"folio", "fecha", "total", "saldo"}
            gridDeuda.Columns(columna).ReadOnly = True
        Next
        gridDeuda.Columns("aplicar").ReadOnly = False
    End Sub

    Private Sub Encabezado(grid As DataGridView, columna As String, encabezado As String, ancho As Integer)
        ' Columns that are missing are skipped silently; this matters for the applications table,
        ' whose columns come from ClienteApi.
        If grid.Columns.Contains(columna) Then
            grid.Columns(columna).HeaderText = encabezado
            grid.Columns(columna).Width = ancho
        End If
    End Sub

    Private Sub FormatoImportes(grid As DataGridView, columnas As String())
        For Each columna In columnas
            If grid.Columns.Contains(columna) Then
                ' Amount columns share the grid number format from FormatoPos and are
                ' right-aligned.
                grid.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(columna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    Private Function AnticipoSeleccionado() As DocumentoAbiertoDTO
        ' Returns Nothing when the grid has no current row, for example when the entity has no
        ' advances.
        If gridAnticipos.CurrentRow Is Nothing OrElse gridAnticipos.CurrentRow.Index < 0 Then Return Nothing
        Dim documentoId As Long = Convert.ToInt64(gridAnticipos.CurrentRow.Cells("id").Value)
        ' Finds the DTO by its id and not by row position, so the grid can be sorted without
        ' breaking the match; it returns Nothing if the id is not in the list.
        Return anticipos.FirstOrDefault(Function(a) a.DocumentoId = documentoId)
    End Function

    Private Sub ActualizarResumen()
        ' Both totals cover the whole lists, not only the selected advance; advances with balances
        ' of 300 and 200 show "Credito sin aplicar: $500 en 2 anticipo(s)".
        Dim creditoDisponible As Decimal = anticipos.Sum(Function(a) a.Saldo)
        Dim deudaTotal As Decimal = deuda.Sum(Function(d) d.Saldo)
        Dim anticipoSeleccionado = Me.AnticipoSeleccionado()

        Dim descripcionAnticipo As String = If(anticipoSeleccionado Is Nothing, "ninguno seleccionado", anticipoSeleccionado.Folio & " con $" & FormatoPos.Moneda(anticipoSeleccionado.Saldo) & " disponible")

        lblResumen.Text = "Credito sin aplicar: $" & FormatoPos.Moneda(creditoDisponible) & " en " & anticipos.Count & " anticipo(s)" &
                          "   -   " & If(esCliente, "Deuda del cliente", "Deuda con el proveedor") & ": $" & FormatoPos.Moneda(deudaTotal) & " en " & deuda.Count & " documento(s)" &
                          "   -   Anticipo activo: " & descripcionAnticipo
    End Sub

    Private Sub RegistrarAnticipo(sender As Object, e As EventArgs)
        ' Checks run in order (entity, amount, then account) and each stops at the first failure
        ' before any confirmation dialog appears.
        Dim entidadId = EntidadSeleccionada()
        If entidadId Is Nothing Then
            MessageBox.Show("Selecciona " & If(esCliente, "un cliente", "un proveedor") & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim importe As Decimal
        ' Parsing uses the current culture; text that is not a number, zero and negative values
        ' are all rejected.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0D Then
            MessageBox.Show("Captura un importe valido mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cuentaId As Integer? = Nothing
        ' An account is required only when there is no open cash session; with a session, cuentaId
        ' stays Nothing and the session id is sent instead.
        If sesionCajaId Is Nothing Then
            If cboRepositorio.SelectedValue Is Nothing OrElse IsDBNull(cboRepositorio.SelectedValue) Then
                MessageBox.Show("Sin caja abierta hay que indicar la cuenta de tesoreria por la que entra el dinero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            cuentaId = CInt(cboRepositorio.SelectedValue)
        End If
        Dim formaPagoId As Integer? = Nothing
        ' The payment method is optional and goes as Nothing when none is selected.
        If cboFormaPago.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboFormaPago.SelectedValue) Then formaPagoId = CInt(cboFormaPago.SelectedValue)

        Dim confirmacion As DialogResult = MessageBox.Show(
            (If(esCliente, "Recibir un anticipo de ", "Entregar un anticipo a ")) & cboEntidad.Text & Environment.NewLine &
            "Importe: $" & FormatoPos.Moneda(importe) & Environment.NewLine & Environment.NewLine &
            If(sesionCajaId IsNot Nothing, "Entra por tu caja abierta.", "Entra por: " & cboRepositorio.Text),
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Return

        Dim documentoId As Long
        Try
            ' The API returns the new advance's document id, which the receipt printing below
            ' uses.
            documentoId = ClienteApi.RegistrarAnticipo(familia, entidadId.Value, Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, importe, ConceptoCapturado(), formaPagoId, sesionCajaId, cuentaId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' A non-empty message from the print attempt is shown as a warning; an empty message means
        ' nothing is shown.
        Dim msgImpresion As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(documentoId))
        If msgImpresion <> "" Then
            MessageBox.Show("Anticipo registrado." & msgImpresion, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        ' Only the amount and the detail are cleared; the entity, concept, payment method and
        ' account stay for the next capture.
        txtImporte.Clear()
        txtConcepto.Clear()
        RecargarDeEntidad()
    End Sub

    ''' <summary>
    ''' Only fills the "aplicar" column and saves nothing. It replaces any typed amounts, giving
    ''' each document in grid order up to its saldo until the advance's balance is used up.
    ''' </summary>
    Private Sub RepartirTodo(sender As Object, e As EventArgs)
        Dim anticipo = AnticipoSeleccionado()
        If anticipo Is Nothing Then
            MessageBox.Show("Selecciona primero un anticipo de la lista de la izquierda.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' With a balance of 1000 and documents owing 600, 300 and 500, the rows get 600, 300 and
        ' 100, and any further rows get 0.
        Dim restante As Decimal = anticipo.Saldo
        For Each fila As DataGridViewRow In gridDeuda.Rows
            If restante <= 0D Then
                fila.Cells("aplicar").Value = 0D
                Continue For
            End If
            Dim aplicar As Decimal = Math.Min(Convert.ToDecimal(fila.Cells("saldo").Value), restante)
            fila.Cells("aplicar").Value = aplicar
            restante -= aplicar
        Next
    End Sub

    Private Sub AplicarAnticipo(sender As Object, e As EventArgs)
        Dim anticipo = AnticipoSeleccionado()
        If anticipo Is Nothing Then
            MessageBox.Show("Selecciona el anticipo que vas a aplicar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim aplicaciones As New List(Of Tuple(Of Long, Decimal))()
        ' Rows that are blank, DBNull, zero or negative are skipped; each remaining row becomes a
        ' pair of document id and amount.
        For Each fila As DataGridViewRow In gridDeuda.Rows
            Dim valor = fila.Cells("aplicar").Value
            ' The cell is checked for Nothing and DBNull first because a cleared edit can leave
            ' either value.
            If valor Is Nothing OrElse IsDBNull(valor) Then Continue For
            Dim importeAplicar As Decimal = Convert.ToDecimal(valor)
            If importeAplicar > 0D Then
                aplicaciones.Add(Tuple.Create(Convert.ToInt64(fila.Cells("id").Value), importeAplicar))
            End If
        Next
        If aplicaciones.Count = 0 Then
            MessageBox.Show("Captura cuanto aplicar en al menos un documento, o usa 'Aplicar todo lo posible'.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The total in the confirmation is the sum of the collected amounts; the amounts are sent
        ' to ClienteApi.AplicarAnticipo exactly as captured.
        Dim importeTotal As Decimal = aplicaciones.Sum(Function(a) a.Item2)
        Dim confirmacion As DialogResult = MessageBox.Show("Aplicar $" & FormatoPos.Moneda(importeTotal) & " del anticipo " & anticipo.Folio & " a " & aplicaciones.Count & " documento(s)?",
                                                            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Return

        Dim saldoRestante As Decimal
        Try
            ' The API returns the advance's balance left after applying, which is shown in the
            ' receipt notice.
            saldoRestante = ClienteApi.AplicarAnticipo(familia, anticipo.DocumentoId, Sesion.UsuarioActualID, aplicaciones)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' En lugar del MessageBox que bloquea, el dialogo de "guardado" con el recibo listo para imprimir (cada aplicacion del anticipo también es un comprobante para el cliente o proveedor, así lo entregan sin depender de imprimir al momento).
        Dim docIdAplicacion As Long = anticipo.DocumentoId
        Dim msgImpresion As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(docIdAplicacion))
        ' The notice uses an information icon when printing reported nothing and a warning icon
        ' when it returned a message, which is appended to the text.
        AvisoDocumentoGuardado.MostrarRecibo(Me, "Aplicado. Al anticipo le queda $" & FormatoPos.Moneda(saldoRestante) & " disponible." & msgImpresion, Text, If(msgImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), docIdAplicacion)
        ' Reloading rebuilds the debt grid, which resets every "aplicar" amount to zero and shows
        ' the new balances.
        RecargarDeEntidad()
    End Sub

End Class
