Partial Public Class DocumentoVentaForm
    Inherits Form

    ' Modo del margen de venta en la calculadora: hereda el ultimo elegido.
    ' Respaldo de los precios que el calculo del lote reemplazo: se restauran al cambiar de cliente.
    ' Anti-reentrada del vencimiento/dias de credito: el ajuste de la fecha recalcula
    '   los dias y recalcular estos vuelve a mover la fecha; y viceversa. Esta bandera
    '   deja que se calcule solo un lado cuando el operador mueve uno.
    ' Cambio de precio autorizado en la comprobacion previa al guardado.
    Private pendienteAutorizacionPrecio As (usuarioId As Integer, usuarioNombre As String, filas As List(Of DataRow))?
    ' Partidas jaladas cuyo precio de lista cambio desde el documento de origen.

    Public Sub New()
        Text = "Documentos de venta (Cotizacion / Pedido / Remision / Factura)"
        Width = 1040 : Height = 840
        ' Construir attaches the handlers before the Cargar calls fill the combos, so the first
        ' selections already run TipoCambio and ClienteCambio.
        Construir()
        CargarTipos()
        CargarClientes()
        CargarAlmacenes()
        CargarMonedas()
        CargarFormasPago()
        ' El borrador toma el tipo de documento y el cliente que el operador ve en este momento.
        BorradorDocumento.Vincular(Me, grid, Function() tipoActual?.Codigo,
            Function() If(cboCliente.Text, ""), Nothing, Nothing, Nothing)
        ' The theme is applied after every control exists.
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    ' Abre el documento con el tipo preseleccionado.
    Public Sub New(tipoDocumentoCodigo As String)
        Me.New()
        ' Setting SelectedValue runs TipoCambio again for the requested type.
        cboTipo.SelectedValue = tipoDocumentoCodigo
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Tipo de documento", .Left = 20, .Top = 20, .Width = 110})
        cboTipo.SetBounds(135, 17, 260, 24)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler cboTipo.SelectedIndexChanged, AddressOf TipoCambio
        Controls.Add(cboTipo)
        lblEfectos.SetBounds(410, 20, 610, 20)
        Controls.Add(lblEfectos)

        Controls.Add(New Label With {.Text = "Cliente", .Left = 20, .Top = 55, .Width = 70})
        cboCliente.SetBounds(135, 52, 220, 24)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler cboCliente.SelectedIndexChanged, AddressOf ClienteCambio
        Controls.Add(cboCliente)

        Dim btnAltaCliente = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cliente nuevo")
        btnAltaCliente.Location = New Point(cboCliente.Right + 4, cboCliente.Top)
        btnAltaCliente.Size = New Size(26, cboCliente.Height)
        modAltaRapidaCombo.AgregarJuntoA(btnAltaCliente, cboCliente)
        ' CargarClientes is passed in so the combo reloads after a quick add.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaCliente, cboCliente, "posClientes", Function() New ClientesForm(Nothing), AddressOf CargarClientes)

        modBusquedaRapida.AgregarBotonBusqueda(Me, cboCliente, "Buscar cliente (F9)", Function() New BuscarClienteForm("", 0, False), Sub(id As Integer) cboCliente.SelectedValue = id, btnAltaCliente)

        Controls.Add(New Label With {.Text = "RFC", .Left = 500, .Top = 55, .Width = 35})
        txtRFC.SetBounds(540, 52, 130, 24)
        Controls.Add(txtRFC)

        ' Uso del CFDI: campo compacto a la derecha del RFC; aparece solo cuando se factura.
        UiHelpers.AgregarCampo(Me, "Uso CFDI", 680, 55, txtUsoCfdi, 230, 24, 62, lblUsoCfdi)
        lblUsoCfdi.Visible = False
        btnUsoCfdi = modBusquedaRapida.CrearBotonBusqueda("Uso del CFDI de esta factura (F9)")
        btnUsoCfdi.SetBounds(txtUsoCfdi.Right + 4, txtUsoCfdi.Top, 26, txtUsoCfdi.Height)
        btnUsoCfdi.Visible = False
        Controls.Add(btnUsoCfdi)
        AddHandler btnUsoCfdi.Click, Sub() ElegirUsoCfdi()
        AddHandler txtUsoCfdi.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                           If e.KeyCode = Keys.F9 Then
                                               e.SuppressKeyPress = True
                                               ElegirUsoCfdi()
                                           End If
                                       End Sub

        ' Datos CRM del cliente: telefono, email, direccion y aviso de suspension
        '   (se llenan al elegir el cliente).
        Dim pnlCrm As New Panel With {.Left = 20, .Top = 80, .Width = 990, .Height = 20, .BorderStyle = BorderStyle.None}
        lblTelefono.SetBounds(0, 1, 220, 18)
        lblEmail.SetBounds(220, 1, 260, 18)
        lblDireccionCliente.SetBounds(480, 1, 500, 18)
        pnlCrm.Controls.AddRange({lblTelefono, lblEmail, lblDireccionCliente})
        Controls.Add(pnlCrm)
        lblSuspendido.SetBounds(20, 103, 400, 22)
        Controls.Add(lblSuspendido)

        Controls.Add(New Label With {.Text = "Almacen", .Left = 20, .Top = 133, .Width = 70})
        cboAlmacen.SetBounds(135, 130, 220, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAlmacen)

        Controls.Add(New Label With {.Text = "Vencimiento", .Left = 370, .Top = 133, .Width = 80})
        dtpVencimiento.SetBounds(450, 130, 110, 24)
        AddHandler dtpVencimiento.ValueChanged, AddressOf VencimientoCambio
        Controls.Add(dtpVencimiento)
        Controls.Add(New Label With {.Text = "Dias credito", .Left = 570, .Top = 133, .Width = 70})
        nudDiasCredito.SetBounds(642, 130, 55, 24)
        AddHandler nudDiasCredito.ValueChanged, AddressOf DiasCreditoCambio
        Controls.Add(nudDiasCredito)

        ' Forma de pago: solo se muestra en documentos que cobran de contado.
        lblFormaPago.SetBounds(710, 133, 90, 20)
        Controls.Add(lblFormaPago)
        cboFormaPago.SetBounds(805, 130, 170, 24)
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboFormaPago)

        ' Moneda del documento.
        Dim lblMoneda As Label = Nothing
        UiHelpers.AgregarCampo(Me, "Moneda", 20, 167, cboMoneda, 100, 24, 70, lblMoneda)
        cboMoneda.DropDownStyle = ComboBoxStyle.DropDownList

        Controls.Add(New Label With {.Text = "Observaciones", .Left = 250, .Top = 167, .Width = 100})
        txtObservaciones.SetBounds(355, 164, 600, 24)
        Controls.Add(txtObservaciones)

        ' Cupos de credito del cliente: limite / saldo / disponible.
        Dim pnlCupo As New Panel With {.Left = 20, .Top = 201, .Width = 620, .Height = 24, .BorderStyle = BorderStyle.None}
        lblLimite.SetBounds(0, 3, 190, 18)
        lblSaldo.SetBounds(190, 3, 190, 18)
        lblDisponible.SetBounds(380, 3, 190, 18)
        pnlCupo.Controls.AddRange({lblLimite, lblSaldo, lblDisponible})
        Controls.Add(pnlCupo)

        ' Envio a domicilio (embarque, modulo Logistica) con fecha de envio, y la
        '   casilla de apartado en la misma banda.
        chkEnviaDomicilio.SetBounds(20, 235, 320, 24)
        AddHandler chkEnviaDomicilio.CheckedChanged, AddressOf EnviaDomicilioCambio
        Controls.Add(chkEnviaDomicilio)
        chkApartar.SetBounds(600, 235, 330, 24)
        Controls.Add(chkApartar)
        Controls.Add(New Label With {.Text = "Fecha de envio", .Left = 360, .Top = 238, .Width = 100})
        dtpFechaEnvio.SetBounds(465, 235, 110, 24)
        Controls.Add(dtpFechaEnvio)
        Controls.Add(New Label With {.Text = "Direccion de entrega", .Left = 20, .Top = 265, .Width = 130})
        txtDireccionEntrega.SetBounds(155, 262, 855, 24)
        Controls.Add(txtDireccionEntrega)

        Controls.Add(New Label With {.Text = "Codigo / codigo de barras", .Left = 20, .Top = 299, .Width = 160})
        txtBuscarArticulo.SetBounds(190, 296, 220, 24)
        AddHandler txtBuscarArticulo.KeyDown, AddressOf AgregarPorCodigoKeyDown
        Controls.Add(txtBuscarArticulo)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtBuscarArticulo, "Buscar articulo por codigo, codigo de barras o descripcion (F9)", Function() New BuscarArticuloForm(txtBuscarArticulo.Text.Trim(), AlmacenSeleccionadoId(), False, Not ClienteApi.PermiteVenderSinExistencia(Sesion.EmpresaActivaId), False), Sub(id As Integer) AgregarArticuloPorId(id), Nothing)

        Dim btnAgregar As New Button With {.Text = "Agregar articulo...", .Left = 20, .Top = 333, .Width = 150}
        AddHandler btnAgregar.Click, AddressOf AgregarRenglon
        Controls.Add(btnAgregar)

        Dim btnQuitar As New Button With {.Text = "Quitar renglon", .Left = 180, .Top = 333, .Width = 130}
        AddHandler btnQuitar.Click, AddressOf QuitarRenglon
        Controls.Add(btnQuitar)

        btnJalar.SetBounds(320, 333, 220, 23)
        Controls.Add(btnJalar)
        AddHandler btnJalar.Click, AddressOf JalarDocumento

        ' Desglose de serie/lote/ubicacion/TMC del renglon seleccionado:
        ' el sufijo "..." indica que abre una ventana.
        Dim btnControl As New Button With {.Text = "Serie/lote/ubicacion...", .Left = 550, .Top = 333, .Width = 170}
        AddHandler btnControl.Click, AddressOf EditarControlAuxiliar
        Controls.Add(btnControl)

        ' Precio por margen de utilidad: abre una calculadora que, dado el costo
        ' promedio, calcula el precio de venta; el resultado va a la columna Precio
        ' del renglon seleccionado. F6 equivale a presionar este boton.
        btnPrecioMargen.SetBounds(730, 333, 175, 23)
        btnPrecioMargen.Text = "Precio x utilidad (F6)"
        ' Lo ve quien pueda ver el costo y tenga el permiso de fijar precio por utilidad.
        btnPrecioMargen.Visible = Sesion.TienePermiso("posVerCosto") AndAlso
                                  Sesion.TienePermiso("posPrecioMargen")
        ' -1 is passed when there is no row, and AbrirPrecioPorMargen then does nothing.
        ' The grid row is mapped to its table row, so a sorted grid still prices the row shown.
        AddHandler btnPrecioMargen.Click, Sub() AbrirPrecioPorMargen(If(TypeOf grid.CurrentRow?.DataBoundItem Is DataRowView,
            DirectCast(grid.DataSource, DataTable).Rows.IndexOf(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row), -1))
        Controls.Add(btnPrecioMargen)

        grid.SetBounds(20, 373, 990, 300)
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellEndEdit, AddressOf GridCellEndEdit
        ' Un renglon salido de un kit queda bloqueado: su precio incluye el reparto
        '   del descuento del paquete.
        AddHandler grid.CellBeginEdit, AddressOf GridCellBeginEdit
        AddHandler grid.KeyDown, AddressOf GridKeyDown
        AddHandler grid.EditingControlShowing, AddressOf GridEditingControlShowing
        AddHandler grid.DataError, AddressOf GridDataError
        Controls.Add(grid)
        ' The warning label is placed after the grid has its bounds, since it goes below the grid.
        lblBajoCosto = AvisoBajoCosto.ColocarBajo(grid)
        InicializarGrid()

        lblPeso.SetBounds(20, 683, 200, 22)
        Controls.Add(lblPeso)
        lblTotal.SetBounds(20, 709, 300, 28)
        Controls.Add(lblTotal)

        Dim btnGuardar As New Button With {.Text = "Guardar documento", .Left = 20, .Top = 754, .Width = 200, .Height = 36}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)
    End Sub

    ''' <summary>
    ''' Al marcar la casilla de envio a domicilio, activa la fecha de envio;
    ''' al desmarcarla la apaga.
    ''' </summary>
    Private Sub EnviaDomicilioCambio(sender As Object, e As EventArgs)
        ' The ship date is sent to Guardar only while the box is checked.
        dtpFechaEnvio.Enabled = chkEnviaDomicilio.Checked
    End Sub

    ''' <summary>
    ''' Prepara la cuadricula: crea el DataTable con las columnas y configura
    ''' el DataGridView para edicion.
    ''' </summary>
    Private Sub InicializarGrid()
        Dim dt As New DataTable()
        dt.Columns.Add("ArticuloId", GetType(Integer))
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Descripcion", GetType(String))
        dt.Columns.Add("Cantidad", GetType(Decimal))
        dt.Columns.Add("Precio", GetType(Decimal))
        dt.Columns.Add("Unidad", GetType(String))
        dt.Columns.Add("UnidadBaseId", GetType(Integer))
        dt.Columns.Add("UnidadBaseCodigo", GetType(String))
        dt.Columns.Add("UnidadAltId", GetType(Integer))
        dt.Columns.Add("UnidadAltCodigo", GetType(String))
        dt.Columns.Add("FactorConversion", GetType(Decimal))
        dt.Columns.Add("DescuentoPct", GetType(Decimal))
        dt.Columns.Add("Impuesto", GetType(Decimal))
        dt.Columns.Add("Impuesto2", GetType(Decimal))
        dt.Columns.Add("Importe", GetType(Decimal))
        dt.Columns.Add("DetalleReferenciaId", GetType(Long))
        dt.Columns.Add("Desglose", GetType(Object))     ' serie/lote/ubicacion/TMC del renglon
        dt.Columns.Add("PrecioLista", GetType(Decimal))  ' precio de lista base del renglon
        dt.Columns.Add("CostoPromedio", GetType(Decimal))  ' costo del renglon (solo visible con permiso)
        dt.Columns.Add("Impuesto3", GetType(Decimal))
        dt.Columns.Add("Impuesto4", GetType(Decimal))
        dt.Columns.Add("Impuesto5", GetType(Decimal))
        dt.Columns.Add("KitArticuloId", GetType(Integer))  ' kit al que pertenece el renglon
        dt.Columns.Add("KitGrupo", GetType(Integer))       ' renglones de un mismo surtido de kit
        dt.Columns.Add("KitDescuento", GetType(Decimal))   ' parte del descuento del kit en este renglon
        dt.Columns.Add("PromocionId", GetType(Integer))    ' renglon puesto por una promocion
        dt.Columns.Add("PromocionTomado", GetType(Decimal))   ' cantidad del carrito que la promocion tomo
        dt.Columns.Add("PromocionDescuento", GetType(Decimal)) ' descuento que la promocion da a este renglon
        dt.Columns.Add("Margen", GetType(Decimal))            ' margen de utilidad % (solo visible con permiso)
        ' Assigning the table creates the grid columns in Add order. Hiding and sizing must come
        ' after, and are repeated every time this method runs.
        grid.DataSource = dt

        ' Ocultar columnas internas
        For Each nombre In {"ArticuloId", "UnidadBaseId", "UnidadBaseCodigo", "UnidadAltId", "UnidadAltCodigo", "FactorConversion", "DetalleReferenciaId", "Desglose", "PrecioLista", "KitArticuloId", "KitGrupo", "KitDescuento", "PromocionId", "PromocionTomado", "PromocionDescuento"}
            ' The Contains guard keeps a missing column name from throwing.
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).Visible = False
        Next

        ConfigurarColumna("Codigo", "Codigo", 90, True)
        ConfigurarColumna("Descripcion", "Descripcion", 220, True)
        ConfigurarColumna("Cantidad", "Cantidad", 75, False)
        ConfigurarColumna("Precio", "Precio", 85, False)
        ConfigurarColumna("Unidad", "Unidad", 65, True)
        UnidadEnGrid.Vincular(grid, AddressOf AbrirSelectorUnidad, "Unidad", "UnidadBaseCodigo", "UnidadAltCodigo", "FactorConversion", "", Nothing)
        ConfigurarColumna("DescuentoPct", "Desc. %", 65, True)
        ConfigurarColumna("Impuesto", "IVA", 75, True)
        ConfigurarColumna("Impuesto2", "IEPS", 75, True)
        ConfigurarColumna("Impuesto3", "Imp.3", 75, True)
        ConfigurarColumna("Impuesto4", "Imp.4", 75, True)
        ConfigurarColumna("Impuesto5", "Imp.5", 75, True)
        ConfigurarColumna("Importe", "Importe", 95, True)
        ConfigurarColumna("CostoPromedio", "Costo", 85, True)
        ConfigurarColumna("Margen", "Margen %", 80, True)

        ' Alinear Costo y Margen a la derecha (numericos, de solo lectura)
        For Each nombre In {"CostoPromedio", "Margen"}
            grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next

        AplicarVisibilidadCosto()
        AplicarConfiguracionImpuestosEmpresa()
    End Sub

    ''' <summary>
    ''' Muestra el costo y el margen en el grid solo si el usuario tiene el permiso
    ''' posVerCosto; en caso contrario las columnas se ocultan. Con el permiso carga
    ''' el modo de margen vigente.
    ''' </summary>
    Private Sub AplicarVisibilidadCosto()
        Dim verCosto = Sesion.TienePermiso("posVerCosto")
        grid.Columns("CostoPromedio").Visible = verCosto
        grid.Columns("Margen").Visible = verCosto
        ' The margin mode is loaded only for users who can see the margin.
        If verCosto Then modoMargen = ClienteApi.ObtenerModoMargen()
    End Sub

    Private Sub AplicarConfiguracionImpuestosEmpresa()
        Dim nombresColumnas = {"Impuesto", "Impuesto2", "Impuesto3", "Impuesto4", "Impuesto5"}
        Dim conf = ClienteApi.ObtenerConfiguracionImpuestosEmpresaArticulos(Sesion.EmpresaActivaId)

        For Each drConf As DataRow In conf.Rows
            Dim slot = Convert.ToInt32(drConf("slot"))
            ' Only slots 1 to 5 exist; anything else is ignored.
            If slot < 1 OrElse slot > 5 Then Continue For

            Dim nombre = drConf("nombre").ToString()
            Dim activo = Convert.ToBoolean(drConf("activo"))
            ' Example: slot 2 maps to column Impuesto2.
            Dim nombreColumna = nombresColumnas(slot - 1)

            If grid.Columns.Contains(nombreColumna) Then
                If Not String.IsNullOrWhiteSpace(nombre) Then
                    grid.Columns(nombreColumna).HeaderText = nombre
                End If
                ' This runs after ConfigurarColumna, so company settings override the default
                ' headers and visibility.
                grid.Columns(nombreColumna).Visible = activo
            End If
        Next
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer, soloLectura As Boolean)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
            grid.Columns(nombre).ReadOnly = soloLectura
        End If
    End Sub

    ' Un renglon salido de un kit queda BLOQUEADO: su precio incluye el reparto del
    '   descuento del paquete; para cambiarlo se quita el paquete y se vuelve a agregar.
    Private Sub GridCellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        ' Header clicks arrive with row index -1.
        If e.RowIndex < 0 Then Return
        Dim rv = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If rv IsNot Nothing AndAlso EsFilaDeKit(rv.Row) Then
            e.Cancel = True
            MessageBox.Show("Este renglon viene de un paquete y su precio ya trae repartido el descuento del paquete." & Environment.NewLine & Environment.NewLine &
                            "Para cambiarlo, quita el paquete y vuelve a agregarlo con la cantidad que necesites.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub GridCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso grid.Columns(e.ColumnIndex).Name = "Cantidad" Then
            ' Al cambiar la cantidad el precio de lista se vuelve a leer con la escala
            ' que corresponde a la nueva cantidad.
            Dim rvCant = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If rvCant IsNot Nothing Then
                ' Only the Cantidad column reprices; every other edit just recalculates totals.
                RecalcularPrecioPorCantidad(rvCant.Row)
            End If
        End If
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Vuelve a calcular el precio de lista de un renglon: lo consulta a la API con la
    ''' cantidad en la unidad BASE y lo deja en el Precio y el PrecioLista del renglon,
    ''' escalado a la unidad capturada.
    ''' </summary>
    Private Sub RecalcularPrecioPorCantidad(fila As DataRow)
        ' A pulled row keeps the price of its source document.
        If fila.IsNull("ArticuloId") OrElse EsFilaJalada(fila) Then Return
        Dim articuloId = CInt(fila("ArticuloId"))
        Dim cantidad = ConvertirDecimal(fila("Cantidad"))
        ' A zero or negative quantity keeps the current price; Guardar rejects such quantities
        ' later.
        If cantidad <= 0 Then Return

        Dim factor = ConvertirDecimal(fila("FactorConversion"))
        ' A missing or non-positive factor counts as 1, so prices are never multiplied or divided
        ' by zero.
        If factor <= 0 Then factor = 1

        ' Si se vende por la unidad alterna (p.ej. caja), la cantidad de la lista base
        ' equivale a cantidad * factor.
        Dim unidadAlt = String.Equals(Convert.ToString(fila("Unidad")), Convert.ToString(fila("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase)
        Dim cantidadBase = If(unidadAlt, cantidad * factor, cantidad)

        ' Example: 2 boxes with factor 12 query the list at quantity 24, so a quantity break at 24
        ' pieces applies. A base price of 10.00 then becomes 120.00 per box.
        Dim precioLista = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidadBase)
        ' En unidad alterna el precio de lista se escala a la unidad alterna.
        Dim precioEnUnidad = If(unidadAlt, Math.Round(precioLista * factor, 4), precioLista)
        ' Precio and PrecioLista are both overwritten. A price typed by hand is lost when the
        ' quantity is edited, and the row stops counting as a price change.
        fila("Precio") = precioEnUnidad
        fila("PrecioLista") = precioEnUnidad
    End Sub

    Private Sub GridEditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Dim tb = TryCast(e.Control, TextBox)
        If tb Is Nothing Then Return
        ' Cantidad y Precio solo aceptan digitos (y un punto decimal).
        RemoveHandler tb.KeyPress, AddressOf GridEditingKeyPressNumerico
        Dim columna = grid.CurrentCell?.OwningColumn?.Name
        If columna = "Cantidad" OrElse columna = "Precio" Then AddHandler tb.KeyPress, AddressOf GridEditingKeyPressNumerico
    End Sub

    Private Sub GridEditingKeyPressNumerico(sender As Object, e As KeyPressEventArgs)
        If Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) Then Return
        ' El punto solo si aun no hay uno (decimal). Los demas caracteres se bloquean.
        Dim tb = DirectCast(sender, TextBox)
        ' Example: once "12.5" is typed, a second '.' is rejected, as are the minus sign and the
        ' comma.
        If e.KeyChar <> "."c OrElse tb.Text.Contains(".") Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Cancela el dato invalido sin mostrar el dialogo de error del grid.
    ''' </summary>
    Private Sub GridDataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' The bad value is dropped and the cell keeps its previous value.
        e.ThrowException = False
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Resalta las filas en las que el precio se aparto del precio de lista, las jaladas
    ''' cuyo precio de lista cambio desde el documento de origen y las que estan por
    ''' debajo del costo, y actualiza el aviso de bajo costo.
    ''' </summary>
    Private Sub ActualizarResaltadoGrid()
        ' Las filas reales del grid: sobre ellas se pintan los avisos.
        Dim filas As New List(Of DataGridViewRow)
        ' New-row placeholders and rows not bound to a DataRowView are skipped, so filas, drs and
        ' both evaluation results stay aligned by index.
        For Each r As DataGridViewRow In grid.Rows
            If Not r.IsNewRow AndAlso TypeOf r.DataBoundItem Is DataRowView Then filas.Add(r)
        Next
        Dim drs = filas.Select(Function(r) DirectCast(r.DataBoundItem, DataRowView).Row).ToList()
        Dim alertas = EvaluarCandadoPrecio(drs)
        ' Here EvaluarBajoCosto gets every row, promotions included, so its indexes match the grid
        ' rows. Promotion rows are skipped only when painting and adding warning lines.
        Dim bajoCosto = EvaluarBajoCosto(drs)
        ' Lineas del aviso de bajo costo, en el orden del grid.
        Dim mensajes As New List(Of String)
        For i = 0 To filas.Count - 1
            filas(i).DefaultCellStyle.BackColor =
                If(alertas(i), Color.FromArgb(&HFF, &HEB, &HA0), grid.DefaultCellStyle.BackColor)
            filas(i).DefaultCellStyle.ForeColor = grid.DefaultCellStyle.ForeColor
            ' Tooltip limpio antes de la revision del renglon.
            For Each c As DataGridViewCell In filas(i).Cells
                c.ToolTipText = ""
            Next
            ' Renglon jalado cuyo precio de lista cambio desde la emision del documento.
            Dim cambiada = PartidaCambiadaDeFila(drs(i))
            If cambiada IsNot Nothing Then
                filas(i).DefaultCellStyle.BackColor = Color.FromArgb(&HCD, &HE4, &HFF)
                Dim h = "El precio de lista cambio desde que se emitio el documento." & Environment.NewLine &
                        "En el documento: " & FormatoPos.Moneda(cambiada.PrecioDocumento) & Environment.NewLine &
                        If(cambiada.SinPrecioHoy, "Hoy: sin precio en la lista del cliente", "Hoy: " & FormatoPos.Moneda(cambiada.PrecioHoy))
                For Each c As DataGridViewCell In filas(i).Cells
                    c.ToolTipText = h
                Next
            End If
            ' Venta bajo costo: pinta la fila y agrega una linea al aviso. Los renglones
            '   de promocion quedan fuera.
            If bajoCosto IsNot Nothing AndAlso bajoCosto.Aplica AndAlso
               Not EsFilaDePromocion(drs(i)) AndAlso i < bajoCosto.Renglones.Count AndAlso
               bajoCosto.Renglones(i).BajoCosto Then
                Dim linea = AvisoBajoCosto.Linea(drs(i)("Descripcion").ToString(), bajoCosto.Renglones(i))
                AvisoBajoCosto.PintarFila(filas(i), linea)
                mensajes.Add(linea)
            End If
        Next
        AvisoBajoCosto.Mostrar(lblBajoCosto, mensajes)
    End Sub

    ''' <summary>
    ''' Evalua si los renglones se venden por debajo del costo con el precio efectivo
    ''' de cada uno y el cliente elegido. Devuelve Nothing si no hay renglones o la
    ''' evaluacion falla.
    ''' </summary>
    Private Function EvaluarBajoCosto(filas As List(Of DataRow)) As EvaluacionBajoCostoDTO
        If filas.Count = 0 Then Return Nothing
        Try
            Dim sucursal = Sesion.SucursalPrincipalID
            Dim lineasBajoCosto = filas.Select(Function(f) New RenglonBajoCostoDTO With {
                                    .ArticuloId = If(IsDBNull(f("ArticuloId")), 0, CInt(f("ArticuloId"))),
                                    .UnidadId = UnidadIdDeFila(f),
                                    .Precio = PrecioEfectivo(f)}).ToList()
            ' Publico en general (0) and a combo still binding are sent as no client.
            Dim clienteBajoCosto = If(cboCliente.SelectedValue IsNot Nothing AndAlso
                                      Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso
                                      CInt(cboCliente.SelectedValue) <> 0,
                                      CInt(cboCliente.SelectedValue), CType(Nothing, Integer?))
            Return ClienteApi.EvaluarBajoCosto(sucursal, lineasBajoCosto, clienteBajoCosto)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Candado de bajo costo para guardar: una sola autorizacion que lista los
    ''' renglones por debajo del costo; la ficha queda en fichaBajoCosto. False cancela
    ''' el guardado. Los renglones de promocion quedan fuera de la evaluacion.
    ''' </summary>
    Private Function ValidarVentaBajoCosto(dt As DataTable) As Boolean
        ' Cleared on every call so only a ticket granted in this save is sent.
        fichaBajoCosto = Nothing
        If tipoActual Is Nothing OrElse Not tipoActual.AfectaInventario Then
            Return True  ' solo aplica cuando sale mercancia
        End If
        ' Same filtered indexing as the price lock: bajoCosto.Renglones(i) belongs to filas(i),
        ' not to dt.Rows(i).
        Dim filas = dt.Rows.Cast(Of DataRow)().Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim bajoCosto = EvaluarBajoCosto(filas)
        ' A failed evaluation returns Nothing, and the save then continues without a below-cost
        ' ticket.
        If bajoCosto Is Nothing OrElse Not bajoCosto.Aplica Then Return True
        ' Un solo aviso de autorizacion sobre todos los renglones bajo costo.
        Dim idx = Enumerable.Range(0, filas.Count).
            Where(Function(i) i < bajoCosto.Renglones.Count AndAlso bajoCosto.Renglones(i).BajoCosto).ToList()
        ' When no row is flagged, no authorization is requested even if Aplica is true.
        If idx.Count = 0 Then Return True
        Dim contexto = AvisoBajoCosto.Contexto(idx.Select(Function(i) (filas(i)("Codigo").ToString() & " " & filas(i)("Descripcion").ToString(), bajoCosto.Renglones(i))).ToList())
        Dim auto As ResultadoAutorizacion = MotorAutorizacionesPos.SolicitarAutorizacion(
                True, "VENTA_BAJO_COSTO", contexto, tipoActual.Id, tipoActual.Codigo,
                Nothing, Nothing, Nothing, Nothing, "VENTA_BAJO_COSTO", Sesion.SucursalPrincipalID, False)
        If Not auto.Autorizado Then
            MessageBox.Show("No se autorizo vender abajo del costo." & Environment.NewLine &
                "Quita esos renglones, cambia su precio o vuelve a pedir la autorizacion.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        fichaBajoCosto = auto.Ficha
        Return True
    End Function

    ''' <summary>
    ''' Evalua, para los renglones del grid, si el precio se separa del precio de lista.
    ''' Es la misma evaluacion que al guardar, asi que la pinta del grid avisa lo mismo
    ''' que el candado pediria al guardar.
    ''' </summary>
    Private Function EvaluarCandadoPrecio(filas As List(Of DataRow)) As List(Of Boolean)
        If filas.Count = 0 Then Return New List(Of Boolean)()
        ' The returned list is read by position against filas by both ActualizarResaltadoGrid and
        ' ValidarCambiosPrecioPendientes. It must hold one entry per row, in the same order.
        Return ClienteApi.EvaluarCambiosPrecio(filas.Select(Function(f)
                                                                ' El kit y la partida jalada no evaluan el candado:
                                                                '   se les pasa el precio efectivo en ambos lados.
                                                                Dim exento = EsFilaDeKit(f) OrElse EsFilaJalada(f)
                                                                Return New RenglonPrecioDTO With {
                                                                    .ArticuloId = If(IsDBNull(f("ArticuloId")), 0, CInt(f("ArticuloId"))),
                                                                    .UnidadId = UnidadIdDeFila(f),
                                                                    .PrecioLista = If(exento, PrecioEfectivo(f), ConvertirDecimal(f("PrecioLista"))),
                                                                    .PrecioVenta = If(exento, PrecioEfectivo(f), ConvertirDecimal(f("Precio")))}
                                                            End Function).ToList())
    End Function

    ''' <summary>
    ''' Unidad elegida del renglon como id: la alterna solo cuando el codigo de la fila
    ''' coincide con la unidad alterna; cualquier otro caso resuelve a la base.
    ''' </summary>
    Private Shared Function UnidadIdDeFila(fila As DataRow) As Integer?
        If String.Equals(Convert.ToString(fila("Unidad")), Convert.ToString(fila("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase) Then
            Dim alt = If(IsDBNull(fila("UnidadAltId")), 0, CInt(fila("UnidadAltId")))
            ' An alternate id of 0 falls back to the base unit, and a null base gives Nothing.
            If alt > 0 Then Return alt
        End If
        Return If(IsDBNull(fila("UnidadBaseId")), New Integer?(), CInt(fila("UnidadBaseId")))
    End Function

    ''' <summary>
    ''' Al cambiar la unidad del renglon entre la base y la alterna, escala el precio,
    ''' el precio de lista y el costo por el factor de conversion; una unidad que no es
    ''' ninguna de las dos se rechaza y se regresa a la anterior.
    ''' </summary>
    Private Sub RecalcularPorCambioUnidad(rowIndex As Integer, unidadAnterior As String)
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dt.Rows.Count Then Return
        Dim fila = dt.Rows(rowIndex)
        Dim unidadNueva = Convert.ToString(fila("Unidad")).Trim()
        Dim baseCod = Convert.ToString(fila("UnidadBaseCodigo"))
        Dim altCod = Convert.ToString(fila("UnidadAltCodigo"))
        ' Nothing changes when the unit stays the same, compared without regard to case. Callers
        ' run ActualizarTotal afterwards.
        If String.Equals(unidadNueva, unidadAnterior, StringComparison.OrdinalIgnoreCase) Then Return
        Dim factor = ConvertirDecimal(fila("FactorConversion"))
        If factor <= 0 Then factor = 1
        If String.Equals(unidadAnterior, baseCod, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(unidadNueva, altCod, StringComparison.OrdinalIgnoreCase) Then
            ' Base->alterna: 1 alterna = factor base (precio, costo y precio de lista
            ' se multiplican).
            fila("Precio") = ConvertirDecimal(fila("Precio")) * factor
            fila("PrecioLista") = ConvertirDecimal(fila("PrecioLista")) * factor
            fila("CostoPromedio") = ConvertirDecimal(fila("CostoPromedio")) * factor
        ElseIf String.Equals(unidadAnterior, altCod, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(unidadNueva, baseCod, StringComparison.OrdinalIgnoreCase) Then
            ' Alterna->base: el precio unitario baja por el factor (la cantidad no se
            ' convierte, el unitario si).
            fila("Precio") = ConvertirDecimal(fila("Precio")) / factor
            fila("PrecioLista") = ConvertirDecimal(fila("PrecioLista")) / factor
            fila("CostoPromedio") = ConvertirDecimal(fila("CostoPromedio")) / factor
        ElseIf Not String.Equals(unidadNueva, baseCod, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(unidadNueva, altCod, StringComparison.OrdinalIgnoreCase) Then
            ' Unidad que no es del articulo: se rechaza y se regresa a la anterior.
            fila("Unidad") = unidadAnterior
            Dim permitidas = baseCod & (If(String.IsNullOrEmpty(altCod), "", " o " & altCod))
            MessageBox.Show("Unidad invalida. Usa: " & permitidas & ".",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Teclas sobre el renglon actual del grid: F9 abre el selector de unidad y F6 la
    ''' calculadora de precio por utilidad. La tecla se marca como atendida.
    ''' </summary>
    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F9 OrElse e.KeyCode = Keys.F6 Then
            ' CurrentCell is preferred over CurrentRow; -1 means there is no row to act on.
            Dim rowIndex As Integer = If(grid.CurrentCell IsNot Nothing, grid.CurrentCell.RowIndex, If(grid.CurrentRow IsNot Nothing, grid.CurrentRow.Index, -1))
            If rowIndex >= 0 AndAlso Not grid.Rows(rowIndex).IsNewRow Then
                ' The key is marked handled only on a real row, so F6 and F9 pass through
                ' otherwise.
                e.Handled = True
                ' The grid row is mapped to its table row, so a sorted grid still reaches the row shown.
                Dim drvTecla = TryCast(grid.Rows(rowIndex).DataBoundItem, DataRowView)
                If drvTecla IsNot Nothing Then rowIndex = drvTecla.Row.Table.Rows.IndexOf(drvTecla.Row)
                If e.KeyCode = Keys.F6 Then
                    ' F6: precio por utilidad del renglon.
                    AbrirPrecioPorMargen(rowIndex)
                    Return
                End If
                AbrirSelectorUnidad(rowIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Abre, sobre el renglon indicado del grid, la calculadora de precio por
    ''' margen de utilidad. Exige los permisos de ver el costo y de fijar precio por
    ''' utilidad, y un costo promedio positivo. Deja el precio resultante en la
    ''' columna Precio del renglon y recalcula el total. La usan el boton
    ''' "Precio x utilidad" y la tecla F6.
    ''' </summary>
    Private Sub AbrirPrecioPorMargen(rowIndex As Integer)
        ' Permissions are checked again because F6 reaches this method without the button.
        If Not Sesion.TienePermiso("posVerCosto") OrElse
           Not Sesion.TienePermiso("posPrecioMargen") Then Return
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dt.Rows.Count Then Return
        Dim drF As DataRow = dt.Rows(rowIndex)
        ' Un paquete o una promocion ya repartieron su descuento entre los
        ' renglones: su precio no se fija por margen.
        If EsFilaDePromocion(drF) OrElse EsFilaDeKit(drF) Then
            MessageBox.Show("Ese renglon lo puso una promocion o un paquete: su precio ya viene" &
                " repartido y no se fija por margen." & Environment.NewLine & Environment.NewLine &
                "Para cambiarlo, quitalo y vuelve a agregarlo.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim costo = ConvertirDecimal(drF("CostoPromedio"))
        If costo <= 0 Then
            MessageBox.Show("Este articulo no tiene costo promedio capturado:" &
                " no se puede calcular un precio por utilidad.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using dlg As New PrecioPorMargenForm(Convert.ToString(drF("Codigo")),
               Convert.ToString(drF("Descripcion")), costo,
               ConvertirDecimal(drF("Precio")), ConvertirDecimal(drF("PrecioLista")),
               modoMargen, Nothing, "", "", 0D, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The chosen mode is remembered for the next opening and for the Margen column.
            modoMargen = dlg.ModoElegido
            ' Only Precio changes, not PrecioLista, so the row now counts as a price change for
            ' the lock at save time.
            drF("Precio") = dlg.PrecioResultante
            ActualizarTotal()
        End Using
    End Sub

    Private Sub AbrirSelectorUnidad(rowIndex As Integer)
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dt.Rows.Count Then Return
        Dim drSel = dt.Rows(rowIndex)
        Dim baseId As Integer = CInt(drSel("UnidadBaseId"))
        Dim baseCodigo As String = Convert.ToString(drSel("UnidadBaseCodigo"))
        Dim altId As Integer = CInt(drSel("UnidadAltId"))
        Dim altCodigo As String = Convert.ToString(drSel("UnidadAltCodigo"))
        Dim factor As Decimal = ConvertirDecimal(drSel("FactorConversion"))
        ' Descripcion completa del catalogo de unidades a partir de
        ' los ids guardados en el renglon
        Dim baseDescripcion = baseCodigo
        Dim altDescripcion = altCodigo
        Dim cat = ClienteApi.ObtenerCatalogoGenerico("cat_unidades_medida", False)
        Dim fila = cat.Select($"id={baseId}")
        If fila.Length > 0 Then baseDescripcion = fila(0)("descripcion").ToString()
        If altId > 0 Then
            fila = cat.Select($"id={altId}")
            If fila.Length > 0 Then altDescripcion = fila(0)("descripcion").ToString()
        End If
        ' Without an alternate unit (altId 0), an empty alternate code is passed.
        Using sel As New SeleccionarUnidadForm(baseCodigo, baseDescripcion, If(altId > 0, altCodigo, ""), altDescripcion, factor)
            If sel.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim unidadAnterior As String = Convert.ToString(drSel("Unidad"))
            ' Cambiar a la misma unidad no recalcula nada.
            If String.Equals(unidadAnterior, sel.SelectedCodigo, StringComparison.OrdinalIgnoreCase) Then Return
            drSel("Unidad") = sel.SelectedCodigo
            ' unidadAnterior is captured before the new code is written because the recalculation
            ' compares the two.
            RecalcularPorCambioUnidad(rowIndex, unidadAnterior)
            ActualizarTotal()
        End Using
    End Sub

    ''' <summary>
    ''' Carga los tipos de documento del proceso de negocio de venta.
    ''' </summary>
    Private Sub CargarTipos()
        ' VS0201 (venta expres) queda fuera como tipo elegible en esta pantalla.
        Dim dtTipos = ClienteApi.ObtenerTiposPorProcesoNegocio(PROCESO_NEGOCIO).Select("codigo<>'VS0201'").CopyToDataTable()
        cboTipo.DataSource = dtTipos
        cboTipo.DisplayMember = "etiqueta"
        cboTipo.ValueMember = "codigo"
    End Sub

    ''' <summary>
    ''' Muestra los efectos del tipo elegido (inventario, CxC, apartado, caja). Muestra
    ''' el boton "jalar de documento anterior" solo cuando el tipo tiene un orden de
    ''' proceso mayor a 1, y la forma de pago solo cuando el tipo cobra de contado.
    ''' </summary>
    Private Sub TipoCambio(sender As Object, e As EventArgs)
        ' SelectedValue is a DataRowView while the combo is being bound; that case waits for a
        ' real code.
        If cboTipo.SelectedValue Is Nothing OrElse TypeOf cboTipo.SelectedValue Is DataRowView Then
            Return
        End If
        tipoActual = ClienteApi.ObtenerTipoDocumento(cboTipo.SelectedValue.ToString())

        Dim efectos As New List(Of String)
        If tipoActual.AfectaInventario Then efectos.Add("afecta inventario")
        If tipoActual.AfectaCxCCxP Then efectos.Add("abre saldo CxC")
        If tipoActual.AfectaApartados Then efectos.Add("puede apartar existencia (casilla)")
        chkApartar.Visible = tipoActual.AfectaApartados
        If tipoActual.AfectaCaja Then efectos.Add("cobra de contado")
        If efectos.Count = 0 Then efectos.Add("solo informativo, sin efectos")
        lblEfectos.Text = "Este tipo: " & String.Join(", ", efectos) & "."

        ' The pull button needs a process and an OrdenProceso above 1; the first step has no
        ' earlier document to pull from.
        btnJalar.Visible = tipoActual.ProcesoNegocio IsNot Nothing AndAlso
            tipoActual.OrdenProceso.HasValue AndAlso tipoActual.OrdenProceso.Value > 1
        ' Forma de pago: solo aplica a documentos que cobran de contado.
        lblFormaPago.Visible = tipoActual.AfectaCaja
        cboFormaPago.Visible = tipoActual.AfectaCaja
        ' Uso CFDI: solo si el tipo se factura y hay un cliente elegido.
        ActualizarUsoCfdi()
    End Sub

    ''' <summary>
    ''' Indica si el tipo de documento se factura: genero VENTA con naturaleza CARGO
    ''' o que requiere documento de referencia.
    ''' </summary>
    Private Function TipoSeFactura() As Boolean
        If tipoActual Is Nothing Then Return False
        Return String.Equals(tipoActual.Genero, "VENTA", StringComparison.OrdinalIgnoreCase) AndAlso
               (String.Equals(tipoActual.Naturaleza, "CARGO", StringComparison.OrdinalIgnoreCase) OrElse
                tipoActual.RequiereDocumentoReferencia)
    End Function

    Private Function ClienteSeleccionadoId() As Integer?
        If cboCliente.SelectedValue Is Nothing OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then
            Return Nothing
        End If
        Dim id = CInt(cboCliente.SelectedValue)
        ' Id 0 (Publico en general) gives Nothing, as does a combo still being bound.
        Return If(id > 0, id, CType(Nothing, Integer?))
    End Function

    ''' <summary>
    ''' Muestra el uso CFDI solo cuando se factura a un cliente elegido (Publico en
    ''' general no lleva uso). Pre-carga el uso del cliente; el operador lo cambia con F9.
    ''' </summary>
    Private Sub ActualizarUsoCfdi()
        Dim cliId = ClienteSeleccionadoId()
        Dim mostrar = TipoSeFactura() AndAlso cliId.HasValue
        If lblUsoCfdi IsNot Nothing Then lblUsoCfdi.Visible = mostrar
        txtUsoCfdi.Visible = mostrar
        If btnUsoCfdi IsNot Nothing Then btnUsoCfdi.Visible = mostrar
        ' The default is loaded only while nothing has been picked, so changing the type keeps the
        ' operator's choice.
        If mostrar AndAlso usoCfdiElegido = "" Then
            txtUsoCfdi.Text = "(sin uso en la ficha del cliente)"
            Try
                For Each dr As DataRow In ClienteApi.ObtenerUsosCfdi(cliId).Rows
                    If Not dr.IsNull("del_cliente") AndAlso Convert.ToBoolean(dr("del_cliente")) Then
                        txtUsoCfdi.Text = dr("clave").ToString() & " - " & dr("descripcion").ToString() & " (el del cliente)"
                        Exit For
                    End If
                Next
            Catch ex As Exception
                txtUsoCfdi.Text = "(no se pudo leer: " & ex.Message & ")"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Cambio del uso CFDI (F9 o boton): abre el buscador de usos y guarda el elegido.
    ''' </summary>
    Private Sub ElegirUsoCfdi()
        Dim cliId = ClienteSeleccionadoId()
        ' F9 on a hidden field, or with no client selected, does nothing.
        If Not cliId.HasValue OrElse Not txtUsoCfdi.Visible Then Return
        Using sel As New BuscarUsoCfdiForm(cliId, usoCfdiElegido, "")
            ' Cancelling or returning an empty key keeps the previous choice.
            If sel.ShowDialog(Me) <> DialogResult.OK OrElse sel.SelectedClave = "" Then Return
            usoCfdiElegido = sel.SelectedClave
            txtUsoCfdi.Text = sel.SelectedClave & " - " & sel.SelectedDescripcion
        End Using
    End Sub

    ''' <summary>
    ''' Carga el combo de clientes. La fila id=0 representa "Publico en general" con la
    ''' lista de precios 1 y va primero, antes de los clientes del catalogo.
    ''' </summary>
    Private Sub CargarClientes()
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("nombre", GetType(String))
        tabla.Columns.Add("lista_precio_id", GetType(Integer))

        ' Row 0 is added before the catalog so it is always first; the catalog follows sorted by
        ' name.
        tabla.Rows.Add(0, "Publico en general", 1)

        For Each dr In ClienteApi.ObtenerCatalogoGenerico("cat_clientes", True).Select("", "nombre")
            ' A client without a price list uses list 1, the same as Publico en general.
            tabla.Rows.Add(dr("id"), dr("nombre"),
                If(IsDBNull(dr("lista_precio_id")), 1, dr("lista_precio_id")))
        Next

        cboCliente.DataSource = tabla
        cboCliente.DisplayMember = "nombre"
        cboCliente.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Lista de precios del cliente seleccionado en el combo (1 si no hay seleccion).
    ''' </summary>
    Private Function ObtenerListaPrecioActual() As Integer
        Dim row = TryCast(cboCliente.SelectedItem, DataRowView)
        If row Is Nothing Then Return 1
        ' Every row carries lista_precio_id because CargarClientes fills nulls with 1.
        Return Convert.ToInt32(row("lista_precio_id"))
    End Function

    Private Sub CargarAlmacenes()
        Dim dt = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True).Select("", "nombre")
        Dim tabla As New DataTable
        ' id is typed Object so it keeps whatever type the catalog returns.
        tabla.Columns.Add("id", GetType(Object))
        tabla.Columns.Add("etiqueta", GetType(String))
        For Each dr In dt
            Dim nr = tabla.NewRow()
            nr("id") = dr("id")
            nr("etiqueta") = $"{dr("nombre")} ({dr("codigo")})"
            tabla.Rows.Add(nr)
        Next
        ' Only warehouses the session may use stay in the combo.
        tabla = Sesion.FiltrarAlmacenesPermitidos(tabla, "id")
        cboAlmacen.DataSource = tabla
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Carga el combo de moneda del documento desde la tabla de monedas; la moneda
    ''' base queda primera.
    ''' </summary>
    Private Sub CargarMonedas()
        ' Sorting es_base descending puts the base currency first, so it is the default selection.
        Dim dt = ClienteApi.ObtenerCatalogoGenerico("sis_monedas", True).Select("", "es_base DESC, codigo")
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Object))
        tabla.Columns.Add("etiqueta", GetType(String))
        For Each dr As DataRow In dt
            Dim nr = tabla.NewRow()
            nr("id") = dr("id")
            nr("etiqueta") = $"{dr("codigo")} - {dr("nombre")}"
            tabla.Rows.Add(nr)
        Next
        cboMoneda.DataSource = tabla
        cboMoneda.DisplayMember = "etiqueta"
        cboMoneda.ValueMember = "id"
    End Sub

    Private Sub CargarFormasPago()
        cboFormaPago.DataSource = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True)
        cboFormaPago.DisplayMember = "nombre"
        cboFormaPago.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Fija los dias de credito del cliente y el vencimiento resultante desde hoy,
    ''' con la bandera para que el ajuste no se reaplique por la liga entre los dos
    ''' controles.
    ''' </summary>
    Private Sub FijarDiasYVencimiento(diasCredito As Integer)
        ' While the flag is up, neither change handler reacts to these two assignments.
        actualizandoFechaCredito = True
        ' NumericUpDown throws when Value is outside Minimum..Maximum, so days are clamped to
        ' 0..3650.
        nudDiasCredito.Value = Math.Max(nudDiasCredito.Minimum, Math.Min(nudDiasCredito.Maximum, diasCredito))
        dtpVencimiento.Value = Date.Today.AddDays(diasCredito)
        actualizandoFechaCredito = False
    End Sub

    ''' <summary>
    ''' El operador ajusta el vencimiento: recalcula los dias de credito desde hoy
    ''' (nunca menos de cero).
    ''' </summary>
    Private Sub VencimientoCambio(sender As Object, e As EventArgs)
        If actualizandoFechaCredito Then Return
        ' Example: a due date 15 days ahead gives 15 days; a past date gives 0.
        Dim dias = CInt(Math.Max(0, (dtpVencimiento.Value.Date - Date.Today).TotalDays))
        actualizandoFechaCredito = True
        nudDiasCredito.Value = Math.Max(nudDiasCredito.Minimum, Math.Min(nudDiasCredito.Maximum, dias))
        actualizandoFechaCredito = False
    End Sub

    ''' <summary>
    ''' El operador ajusta los dias de credito: recalcula el vencimiento desde hoy.
    ''' </summary>
    Private Sub DiasCreditoCambio(sender As Object, e As EventArgs)
        If actualizandoFechaCredito Then Return
        actualizandoFechaCredito = True
        ' Example: 30 days sets the due date to today plus 30.
        dtpVencimiento.Value = Date.Today.AddDays(CDbl(nudDiasCredito.Value))
        actualizandoFechaCredito = False
    End Sub

    Private Sub ClienteCambio(sender As Object, e As EventArgs)
        ' El uso CFDI elegido no aplica al cambiar de cliente: se blanquea y, si hay
        ' un cliente elegido, se carga el suyo.
        usoCfdiElegido = ""
        ActualizarUsoCfdi()
        ' Los precios que el calculo del lote reemplazo vuelven a su valor previo.
        Dim hermanoAplicado As Boolean
        ' Prices are restored before the new client's data is read, so the next ActualizarTotal
        ' starts from the operator's own prices. Deleted or detached rows are skipped because
        ' writing a field on them throws.
        For Each esp In precioAntesDeHermana
            If esp.Key.RowState <> DataRowState.Deleted AndAlso
               esp.Key.RowState <> DataRowState.Detached Then esp.Key("Precio") = esp.Value
        Next
        ' The flag is taken before the backup is cleared. It decides whether the no-client branch
        ' must recalculate totals; the client branch recalculates once it has the client's data.
        hermanoAplicado = precioAntesDeHermana.Count > 0
        precioAntesDeHermana.Clear()
        Dim cliId As Integer = If(cboCliente.SelectedValue Is Nothing OrElse
                                  TypeOf cboCliente.SelectedValue Is DataRowView, 0, CInt(cboCliente.SelectedValue))
        If cliId <= 0 Then
            If hermanoAplicado Then ActualizarTotal()
            txtRFC.Text = ""
            lblTelefono.Text = "Tel: -" : lblEmail.Text = "Email: -" : lblDireccionCliente.Text = "Direccion: -"
            lblSuspendido.Visible = False
            lblLimite.Text = "Limite: -"
            lblSaldo.Text = "Saldo: -"
            lblDisponible.Text = "Disponible: -"
            txtDireccionEntrega.Text = ""
            Return
        End If
        Dim ficha = ClienteApi.ObtenerClienteInfoParaDocumento(cliId, 0)
        ' RFC y cupos de credito del cliente, como referencia.
        If ficha IsNot Nothing Then
            txtRFC.Text = ficha.Rfc
            lblLimite.Text = "Limite: " & ficha.LimiteCredito.ToString("N2")
            lblSaldo.Text = "Saldo: " & ficha.Saldo.ToString("N2")
            lblDisponible.Text = "Disponible: " & (ficha.LimiteCredito - ficha.Saldo).ToString("N2")
            ' Dias de credito del cliente; el vencimiento parte de hoy.
            FijarDiasYVencimiento(ficha.PlazoCreditoDias)
            ' Datos CRM: telefono, correo electronico y direccion para el operador.
            lblTelefono.Text = "Tel: " & If(String.IsNullOrEmpty(ficha.Telefono), "-", ficha.Telefono)
            lblEmail.Text = "Email: " & If(String.IsNullOrEmpty(ficha.Email), "-", ficha.Email)
            lblDireccionCliente.Text = "Direccion: " & If(String.IsNullOrWhiteSpace(ficha.Direccion), "-", ficha.Direccion)
            ' La direccion de entrega toma el lugar de entrega del cliente si esta
            '   capturado; si no, su direccion. El operador la puede editar.
            txtDireccionEntrega.Text = If(Not String.IsNullOrWhiteSpace(ficha.LugarEntrega), ficha.LugarEntrega, ficha.Direccion)
            lblSuspendido.Visible = ficha.BloqueaVenta
            ActualizarTotal()
        End If
    End Sub

    Private Function AlmacenSeleccionadoId() As Integer?
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            Return Nothing
        End If
        Return CInt(cboAlmacen.SelectedValue)
    End Function

    Private Sub AgregarRenglon(sender As Object, e As EventArgs)
        Using frm As New BuscarArticuloForm("", AlmacenSeleccionadoId(), False, Not ClienteApi.PermiteVenderSinExistencia(Sesion.EmpresaActivaId), False)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            AgregarArticuloPorId(frm.SelectedArticuloId, frm.SelectedUnidadId, frm.SelectedCantidadUnidadBase)
        End Using
    End Sub

    ''' <summary>
    ''' Campo de codigo / codigo de barras: Flecha abajo lleva al grid. Enter busca el
    ''' articulo exacto y lo agrega; si no lo hay y el texto parece un precio, lo aplica
    ''' al renglon seleccionado; en otro caso abre la busqueda.
    ''' </summary>
    Private Sub AgregarPorCodigoKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Down Then
            e.SuppressKeyPress = True
            EnfocarGrid()
        ElseIf e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim texto = txtBuscarArticulo.Text.Trim()
            If texto.Length = 0 Then Return  ' campo vacio: no abre la busqueda
            Dim exacto = BuscarArticuloExacto(texto)
            Dim precio As Decimal
            If exacto.HasValue Then
                AgregarArticuloPorId(exacto.Value)
                txtBuscarArticulo.Clear()
            ElseIf EsPrecioProbable(texto) AndAlso Decimal.TryParse(texto, precio) AndAlso precio > 0 Then
                CambiarPrecioRenglonSeleccionado(precio)
                txtBuscarArticulo.Clear()
            Else
                Using frm As New BuscarArticuloForm(texto, AlmacenSeleccionadoId(), False, Not ClienteApi.PermiteVenderSinExistencia(Sesion.EmpresaActivaId), False)
                    If frm.ShowDialog(Me) = DialogResult.OK Then AgregarArticuloPorId(frm.SelectedArticuloId, frm.SelectedUnidadId, frm.SelectedCantidadUnidadBase)
                End Using
                txtBuscarArticulo.Clear()
                txtBuscarArticulo.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lleva el foco al grid; si no hay celda actual, se enfoca la Cantidad del
    ''' primer renglon.
    ''' </summary>
    Private Sub EnfocarGrid()
        If grid.Rows.Count = 0 Then Return
        grid.Focus()
        ' With no current cell, focus lands on Cantidad of the first row; an empty grid is left
        ' alone.
        If grid.CurrentCell Is Nothing Then grid.CurrentCell = grid.Rows(0).Cells("Cantidad")
    End Sub

    ''' <summary>
    ''' Texto que puede ser un precio: lleva punto decimal o tiene seis caracteres o
    ''' menos; una cadena mas larga se trata como codigo.
    ''' </summary>
    Private Shared Function EsPrecioProbable(texto As String) As Boolean
        ' Examples: "12.5" and "1234" are read as prices, while "7501234567890" is a code. This is
        ' only reached after the exact lookup fails, and TryParse must still give a value above 0.
        Return texto.Contains(".") OrElse texto.Length <= 6
    End Function

    ''' <summary>
    ''' Aplica un precio nuevo al renglon seleccionado del grid; sin renglon
    ''' seleccionado avisa y no hace nada.
    ''' </summary>
    Private Sub CambiarPrecioRenglonSeleccionado(precioNuevo As Decimal)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un renglon en la tabla para cambiarle el precio.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The row is read from the grid row's bound item, so it matches whatever the grid order.
        Dim fila = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row
        ' Un renglon de kit queda bloqueado, igual que al editar la celda.
        If EsFilaDeKit(fila) Then
            MessageBox.Show("Este renglon viene de un paquete y su precio ya trae repartido el descuento del paquete." & Environment.NewLine & Environment.NewLine &
                            "Para cambiarlo, quita el paquete y vuelve a agregarlo con la cantidad que necesites.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Prices are compared at 4 decimals, so entering the same price again triggers no
        ' recalculation.
        If Math.Round(ConvertirDecimal(fila("Precio")), 4) = Math.Round(precioNuevo, 4) Then Return
        fila("Precio") = precioNuevo
        ActualizarTotal()
    End Sub

    Private Function BuscarArticuloExacto(texto As String) As Integer?
        Return ClienteApi.BuscarArticuloExacto(texto)
    End Function

    Private Sub AgregarArticuloPorId(articuloId As Integer, Optional unidadIdSeleccionada As Integer? = Nothing, Optional cantidadUnidadBase As Decimal = 1D)
        Dim dt = TryCast(grid.DataSource, DataTable)
        ' Cada articulo se agrega con cantidad 1.
        Dim cantidad = 1D
        Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If art Is Nothing Then Return

        ' The kit check comes before any price lookup; the kit is unfolded for one kit.
        If art.EsKit Then
            ' Un kit no entra como renglon: se despliega en sus componentes.
            AgregarKit(articuloId, cantidad)
            Return
        End If

        Dim precio = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidad)
        ' Descuento en cascada del cliente elegido (Publico en general no lleva).
        Dim descPct As Decimal = 0D
        ' Publico en general (id 0) gets no cascade discount.
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso CInt(cboCliente.SelectedValue) > 0 Then
            descPct = ClienteApi.CalcularDescuentoCascadaCliente(CInt(cboCliente.SelectedValue))
        End If
        ' Unidad elegida al seleccionar el articulo: con la alterna, precio y costo se
        ' escalan por la cantidad en unidad base.
        Dim unidadCod As String = art.UnidadBaseCodigo
        Dim precioUnidad As Decimal = precio
        Dim costoRenglon As Decimal = art.CostoPromedio
        ' Only the alternate id switches the unit; any other id, or none, keeps the base unit.
        If unidadIdSeleccionada.HasValue AndAlso unidadIdSeleccionada.Value = art.UnidadAltId Then
            unidadCod = art.UnidadAltCodigo
            ' Example: a box of 12 pieces at 10.00 each enters at 120.00, and its cost is scaled
            ' the same way.
            precioUnidad = Math.Round(precio * cantidadUnidadBase, 4)
            costoRenglon = Math.Round(art.CostoPromedio * cantidadUnidadBase, 4)
        End If
        ' Un articulo con control auxiliar pide el desglose antes de agregar el renglon.
        Dim desgloseRenglon As List(Of DesgloseAuxiliarDTO) = Nothing
        If ClienteApi.RequiereControlAuxiliar(articuloId) Then
            Using ctrl As New ControlAuxiliarForm(art.Descripcion,
                    ControlAuxiliarForm.ObjetivoEnBase(cantidad, unidadCod, art.UnidadAltCodigo, art.FactorConversion), Nothing)
                ' Cancelling the breakdown dialog adds nothing.
                If ctrl.ShowDialog(Me) <> DialogResult.OK Then Return
                desgloseRenglon = ctrl.Resultado
            End Using
        End If
        ' PrecioLista conserva el precio de lista para el reprecio y el candado de precio.
        dt.Rows.Add(articuloId, art.Codigo, art.Descripcion, cantidad, precioUnidad, unidadCod, art.UnidadBaseId, art.UnidadBaseCodigo,
                    art.UnidadAltId, art.UnidadAltCodigo, art.FactorConversion, descPct, 0D, 0D, precioUnidad, 0L, desgloseRenglon, precioUnidad, costoRenglon, 0D, 0D, 0D)
        ' The positional Rows.Add just before must follow the column order created in
        ' InicializarGrid. Importe starts at the unit price until this call fills it. The kit,
        ' promotion and margin columns stay DBNull, which marks a plain row.
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Despliega un kit en sus componentes y los agrega al grid: cada renglon toma el
    ''' precio, el descuento y el costo que devuelve la explosion del kit. Los renglones
    ''' de un mismo surtido comparten un numero de grupo.
    ''' </summary>
    Private Sub AgregarKit(kitArticuloId As Integer, cantidadKits As Decimal)
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return
        Dim expl As ExplosionKitDTO
        Try
            expl = ClienteApi.ExplotarKit(kitArticuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidadKits)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' One group number is shared by all components added in this call; QuitarRenglon uses it
        ' to remove them together.
        Dim grupo As Integer = SiguienteGrupoKit(dt)
        For Each comp In expl.Renglones
            Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(comp.ArticuloId)
            ' A component whose article info can't be read is skipped, and the rest still enter.
            If art Is Nothing Then Continue For
            Dim unidadCod As String = If(comp.UnidadId.HasValue AndAlso comp.UnidadId.Value = art.UnidadAltId,
                                         art.UnidadAltCodigo, art.UnidadBaseCodigo)
            Dim dr = dt.NewRow()
            dr("ArticuloId") = comp.ArticuloId
            dr("Codigo") = comp.Codigo
            dr("Descripcion") = comp.Descripcion & "  [" & expl.KitCodigo & "]"
            dr("Cantidad") = comp.Cantidad
            dr("Precio") = comp.PrecioUnitario
            dr("Unidad") = unidadCod
            dr("UnidadBaseId") = art.UnidadBaseId
            dr("UnidadBaseCodigo") = art.UnidadBaseCodigo
            dr("UnidadAltId") = art.UnidadAltId
            dr("UnidadAltCodigo") = art.UnidadAltCodigo
            dr("FactorConversion") = art.FactorConversion
            dr("DescuentoPct") = comp.DescuentoPct
            dr("Impuesto") = 0D
            dr("Impuesto2") = 0D
            dr("Impuesto3") = 0D
            dr("Impuesto4") = 0D
            dr("Impuesto5") = 0D
            dr("Importe") = 0D
            dr("DetalleReferenciaId") = 0L
            ' List price is the component's kit price; kit rows are exempt from the price lock
            ' anyway.
            dr("PrecioLista") = comp.PrecioUnitario
            dr("CostoPromedio") = comp.CostoPromedio
            dr("KitArticuloId") = expl.KitArticuloId
            dr("KitGrupo") = grupo
            dr("KitDescuento") = comp.DescuentoImporte
            dt.Rows.Add(dr)
        Next
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Siguiente numero de grupo de kit en el grid (renglones de un mismo surtido).
    ''' </summary>
    Private Shared Function SiguienteGrupoKit(dt As DataTable) As Integer
        Dim maximo As Integer = 0
        For Each dr As DataRow In dt.Rows
            ' Deleted rows are skipped because reading their fields throws.
            If dr.RowState = DataRowState.Deleted Then Continue For
            If Not IsDBNull(dr("KitGrupo")) Then maximo = Math.Max(maximo, CInt(dr("KitGrupo")))
        Next
        ' Example: groups 1 and 3 present give 4; an empty grid gives 1.
        Return maximo + 1
    End Function

    Private Shared Function EsFilaDeKit(fila As DataRow) As Boolean
        ' DBNull or 0 means a normal row; rows added one at a time leave this column DBNull.
        Return Not IsDBNull(fila("KitArticuloId")) AndAlso CInt(fila("KitArticuloId")) > 0
    End Function

    Private Shared Function EsFilaDePromocion(fila As DataRow) As Boolean
        Return Not IsDBNull(fila("PromocionId")) AndAlso CInt(fila("PromocionId")) > 0
    End Function

    ''' <summary>
    ''' Descuento en importe que carga un renglon: el de la promocion en su renglon, o
    ''' la parte del descuento del kit; cualquier otra linea no carga descuento.
    ''' </summary>
    Private Shared Function DescuentoKitDeFila(fila As DataRow) As Decimal?
        ' Promotion is checked before kit, so a promotion row returns its own discount. Nothing,
        ' rather than 0, means the line carries no explicit discount amount.
        If EsFilaDePromocion(fila) AndAlso Not IsDBNull(fila("PromocionDescuento")) Then
            Return Convert.ToDecimal(fila("PromocionDescuento"))
        End If
        If Not EsFilaDeKit(fila) OrElse IsDBNull(fila("KitDescuento")) Then Return Nothing
        Return Convert.ToDecimal(fila("KitDescuento"))
    End Function

    ''' <summary>
    ''' Vuelve a correr las promociones vigentes sobre el contenido del documento:
    ''' retira los renglones que promociones anteriores agregaron y agrega los premios
    ''' que resulten.
    ''' </summary>
    ''' <returns>False si la revision falla y el operador no quiere guardar sin aplicarlas.</returns>
    Private Function AplicarPromociones() As Boolean
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return True
        ' Rows from earlier promotions are undone first. Running this on every save then never
        ' stacks rewards or takes the same units from the cart twice.
        DeshacerPromociones(dt)
        Dim lineas As New List(Of LineaCarritoPromoDTO)
        For Each fil As DataRow In dt.Rows
            If Not IsDBNull(fil("ArticuloId")) Then
                lineas.Add(New LineaCarritoPromoDTO With {
                    .ArticuloId = CInt(fil("ArticuloId")),
                    .Cantidad = ConvertirDecimal(fil("Cantidad")),
                    .PrecioUnitario = ConvertirDecimal(fil("Precio")),
                    .EsPromocion = EsFilaDePromocion(fil)})
            End If
        Next
        ' Rows without ArticuloId are not sent. An empty cart skips the call and counts as
        ' success.
        If lineas.Count = 0 Then Return True
        Dim clienteId As Integer? = Nothing
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso CInt(cboCliente.SelectedValue) > 0 Then clienteId = CInt(cboCliente.SelectedValue)
        Dim premios As List(Of PremioCalculadoDTO)
        Try
            premios = ClienteApi.EvaluarPromociones(Sesion.EmpresaActivaId, New ContextoPromocionDTO With {.SucursalId = Sesion.SucursalPrincipalID, .ListaPrecioId = ObtenerListaPrecioActual(), .ClienteId = clienteId}, lineas)
        Catch ex As Exception
            ' The answer to the question is returned, so Guardar continues without promotions only
            ' when the operator says Yes.
            Return MessageBox.Show("No se pudieron revisar las promociones: " & ex.Message &
                Environment.NewLine & Environment.NewLine &
                "¿Guardar sin aplicarlas?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
        End Try
        ' With no rewards, ActualizarTotal is not run here.
        If premios Is Nothing OrElse premios.Count = 0 Then Return True
        For Each premio In premios
            ' Si el carrito no alcanza para lo que la promocion toma, el premio no se agrega.
            If premio.TomadoDelCarrito > 0 AndAlso Not RestarDelCarrito(dt, premio.ArticuloId, premio.TomadoDelCarrito) Then Continue For
            Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(premio.ArticuloId)
            If art Is Nothing Then Continue For
            Dim dr = dt.NewRow()
            dr("ArticuloId") = premio.ArticuloId
            dr("Codigo") = premio.Codigo
            dr("Descripcion") = premio.Descripcion & "  [" & premio.PromocionCodigo & "]"
            dr("Cantidad") = premio.Cantidad
            dr("Precio") = premio.PrecioUnitario
            ' Reward rows always enter in the base unit.
            dr("Unidad") = art.UnidadBaseCodigo
            dr("UnidadBaseId") = art.UnidadBaseId
            dr("UnidadBaseCodigo") = art.UnidadBaseCodigo
            dr("UnidadAltId") = art.UnidadAltId
            dr("UnidadAltCodigo") = art.UnidadAltCodigo
            dr("FactorConversion") = art.FactorConversion
            dr("DescuentoPct") = 0D
            dr("Impuesto") = 0D
            dr("Impuesto2") = 0D
            dr("Impuesto3") = 0D
            dr("Impuesto4") = 0D
            dr("Impuesto5") = 0D
            dr("Importe") = 0D
            dr("DetalleReferenciaId") = 0L
            dr("PrecioLista") = premio.PrecioUnitario
            dr("CostoPromedio") = premio.CostoPromedio
            dr("PromocionId") = premio.PromocionId
            ' PromocionTomado is what DeshacerPromociones gives back to the cart on the next run.
            dr("PromocionTomado") = premio.TomadoDelCarrito
            dr("PromocionDescuento") = premio.DescuentoImporte  ' el descuento de la promocion cae en su renglon
            dt.Rows.Add(dr)
        Next
        ActualizarTotal()
        Return True
    End Function

    ''' <summary>
    ''' Retira los renglones que las promociones agregaron antes y regresa al renglon
    ''' del articulo las unidades que habian tomado del carrito.
    ''' </summary>
    Private Sub DeshacerPromociones(dt As DataTable)
        ' The ToList snapshot lets rows be removed inside the loop without breaking the
        ' enumeration.
        For Each promo In dt.Rows.Cast(Of DataRow)().Where(Function(f) EsFilaDePromocion(f)).ToList()
            Dim tomado = If(IsDBNull(promo("PromocionTomado")), 0D, ConvertirDecimal(promo("PromocionTomado")))
            If tomado > 0 Then
                ' Taken units go back to the first non-promotion row of the same article. Example:
                ' a promotion took 2 and that row now shows 1, so it returns to 3.
                Dim pago = dt.Rows.Cast(Of DataRow)().FirstOrDefault(
                    Function(f) Not EsFilaDePromocion(f) AndAlso Not IsDBNull(f("ArticuloId")) AndAlso
                                CInt(f("ArticuloId")) = CInt(promo("ArticuloId")))
                If pago IsNot Nothing Then
                    pago("Cantidad") = ConvertirDecimal(pago("Cantidad")) + tomado
                Else
                    ' Sin renglon de pago, las unidades tomadas vuelven como renglon propio.
                    Dim nuevo = dt.NewRow()
                    nuevo.ItemArray = promo.ItemArray
                    Dim precioHoy = ClienteApi.ObtenerPrecioVenta(CInt(promo("ArticuloId")), Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), tomado)
                    Dim artPago = ClienteApi.ObtenerInfoParaRenglonVenta(CInt(promo("ArticuloId")))
                    If artPago IsNot Nothing Then nuevo("Descripcion") = artPago.Descripcion
                    nuevo("Cantidad") = tomado
                    nuevo("Precio") = precioHoy
                    nuevo("PrecioLista") = precioHoy
                    nuevo("PromocionId") = DBNull.Value
                    nuevo("PromocionTomado") = DBNull.Value
                    nuevo("PromocionDescuento") = DBNull.Value
                    dt.Rows.Add(nuevo)
                End If
            End If
            dt.Rows.Remove(promo)
        Next
    End Sub

    ''' <summary>
    ''' Resta del renglon del articulo del carrito las unidades que una promocion consume;
    ''' devuelve True solo si alcanzo para cubrirla entera.
    ''' </summary>
    Private Shared Function RestarDelCarrito(dt As DataTable, articuloId As Integer, cantidad As Decimal) As Boolean
        Dim porTomar = cantidad
        Dim disponible = dt.Rows.Cast(Of DataRow)().Where(Function(f) Not EsFilaDePromocion(f) AndAlso Not IsDBNull(f("ArticuloId")) AndAlso CInt(f("ArticuloId")) = articuloId).Sum(Function(f) ConvertirDecimal(f("Cantidad")))
        If disponible < cantidad Then Return False
        ' ToList again allows removal while iterating. Example: taking 5 from rows holding 3 and 4
        ' removes the first row and leaves 2 in the second.
        For Each fila In dt.Rows.Cast(Of DataRow)().ToList()
            If porTomar <= 0 Then Exit For
            If Not EsFilaDePromocion(fila) AndAlso Not IsDBNull(fila("ArticuloId")) AndAlso CInt(fila("ArticuloId")) = articuloId Then
                Dim tomar = Math.Min(porTomar, ConvertirDecimal(fila("Cantidad")))
                fila("Cantidad") = ConvertirDecimal(fila("Cantidad")) - tomar
                porTomar -= tomar
                If ConvertirDecimal(fila("Cantidad")) <= 0 Then dt.Rows.Remove(fila)
            End If
        Next
        Return porTomar <= 0
    End Function

    ''' <summary>
    ''' Precio real de cada unidad: en un renglon de kit, el precio capturado menos la
    ''' parte del descuento del kit repartida entre las unidades; en los demas, el precio.
    ''' </summary>
    Private Shared Function PrecioEfectivo(fila As DataRow) As Decimal
        Dim precio = ConvertirDecimal(fila("Precio"))
        If Not EsFilaDeKit(fila) Then Return precio
        Dim cant = ConvertirDecimal(fila("Cantidad"))
        ' A zero quantity returns the captured price so the division never runs on zero.
        If cant = 0 Then Return precio
        ' Example: 3 units at 100.00 with a kit discount of 30.00 give (300 - 30) / 3 = 90.00. The
        ' result is rounded to 4 decimals.
        Return Math.Round((cant * precio - DescuentoKitDeFila(fila).GetValueOrDefault()) / cant, 4)
    End Function

    ''' <summary>
    ''' Abre el buscador de documentos anteriores del proceso para traer sus renglones
    ''' disponibles al documento actual, filtrando por el cliente elegido.
    ''' </summary>
    Private Sub JalarDocumento(sender As Object, e As EventArgs)
        If tipoActual Is Nothing OrElse Not tipoActual.OrdenProceso.HasValue Then Return
        ' Sin cliente elegido (Publico en general o nada) no se filtra.
        Dim clienteId As Integer? = If(cboCliente.SelectedValue IsNot Nothing AndAlso
            Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso
            CInt(cboCliente.SelectedValue) <> 0,
            CInt(cboCliente.SelectedValue), CType(Nothing, Integer?))
        Using frm As New BuscarDocumentoCadenaForm(PROCESO_NEGOCIO, tipoActual.OrdenProceso.Value,
                "cliente_id", clienteId, False, False, False, Nothing)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Only the last pulled document is kept as the reference. Pulling twice keeps the
            ' lines of both but references the second.
            documentoReferenciaSeleccionado = frm.SelectedDocumentoId
            Dim dt = TryCast(grid.DataSource, DataTable)
            ' Los renglones del documento elegido vienen con la cantidad que aun queda disponible.
            Dim lineas = ClienteApi.ObtenerLineasDisponiblesParaJalarVenta(
                frm.SelectedDocumentoId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual())
            If lineas.Count = 0 Then
                MessageBox.Show("Ese documento ya no tiene renglones disponibles para jalar.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            For Each lin In lineas
                ' Pulled rows start in the base unit and carry DetalleReferenciaId > 0, which
                ' exempts them from the price lock.
                dt.Rows.Add(lin.ArticuloId, lin.Codigo, lin.Descripcion, lin.CantidadDisponible, lin.PrecioUnitario,
                            lin.UnidadBaseCodigo, lin.UnidadBaseId, lin.UnidadBaseCodigo, lin.UnidadAltId, lin.UnidadAltCodigo,
                            lin.FactorConversion, 0D, 0D, 0D, 0D, lin.DetalleReferenciaId, Nothing, lin.PrecioLista, lin.CostoPromedio, 0D, 0D, 0D)
            Next
            ' Partidas cuyo precio de lista cambio desde que se emitio el documento de origen.
            CargarPartidasCambiadas(frm.SelectedDocumentoId)
            ActualizarTotal()
        End Using
    End Sub

    Private Sub QuitarRenglon(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim drv = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        ' Un renglon de un kit retira el surtido entero.
        If drv IsNot Nothing AndAlso EsFilaDeKit(drv.Row) Then
            Dim dtQuitar = TryCast(grid.DataSource, DataTable)
            ' Every kit row gets a KitGrupo in AgregarKit, which is why it can be read with CInt.
            Dim grupoQuitar As Integer = CInt(drv.Row("KitGrupo"))
            Dim renglonesKit = dtQuitar.Rows.Cast(Of DataRow)().
                Where(Function(fKit) fKit.RowState <> DataRowState.Deleted AndAlso EsFilaDeKit(fKit) AndAlso CInt(fKit("KitGrupo")) = grupoQuitar).ToList()
            ' Confirmation is asked only for kits with more than one row; a single-component kit
            ' is removed at once.
            If renglonesKit.Count > 1 AndAlso MessageBox.Show("Ese renglon es parte de un paquete de " &
                renglonesKit.Count & " articulos." & Environment.NewLine & Environment.NewLine &
                "¿Quitar el paquete completo?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            For Each fKit In renglonesKit
                dtQuitar.Rows.Remove(fKit)
            Next
            ActualizarTotal()
            Return
        End If
        ' Removing the grid row also removes its bound DataRow from the table.
        grid.Rows.Remove(grid.CurrentRow)
        ActualizarTotal()
    End Sub

    Private Sub EditarControlAuxiliar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim fila = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row
        If Not ClienteApi.RequiereControlAuxiliar(CInt(fila("ArticuloId"))) Then
            MessageBox.Show("Este articulo no tiene control auxiliar (serie/lote/ubicacion/TMC) configurado.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim cantidad = ConvertirDecimal(fila("Cantidad"))
        Dim actual = TryCast(fila("Desglose"), List(Of DesgloseAuxiliarDTO))

        Using frm As New ControlAuxiliarForm(fila("Descripcion").ToString(),
                ControlAuxiliarForm.ObjetivoEnBase(cantidad, Convert.ToString(fila("Unidad")),
                    Convert.ToString(fila("UnidadAltCodigo")),
                    If(IsDBNull(fila("FactorConversion")), 0D, Convert.ToDecimal(fila("FactorConversion")))), actual)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            fila("Desglose") = frm.Resultado
        End Using
    End Sub

    Private Sub ActualizarTotal()
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return

        ' Los renglones entran a la API con su descuento; la API calcula impuestos y totales.
        Dim lineas As New List(Of LineaVentaDTO)
        Dim filasLinea As New List(Of DataRow)
        For Each fLin In dt.Rows.Cast(Of DataRow)()
            If IsDBNull(fLin("ArticuloId")) Then Continue For
            lineas.Add(New LineaVentaDTO With {
                .ArticuloId = CInt(fLin("ArticuloId")),
                .Cantidad = ConvertirDecimal(fLin("Cantidad")),
                .PrecioUnitario = ConvertirDecimal(fLin("Precio")),
                .DescuentoPct = ConvertirDecimal(fLin("DescuentoPct")),
                .DescuentoImporteExplicito = DescuentoKitDeFila(fLin)
            })
            filasLinea.Add(fLin)
        Next
        Dim total As Decimal = 0D
        Dim pesoTotal As Decimal = 0D
        If lineas.Count > 0 Then
            ' detalles(i) is matched to filasLinea(i) by position. The lot calculation must return
            ' one result per line sent, in the same order. Rows without ArticuloId are left out of
            ' both lists and keep their previous Importe.
            Dim detalles = ClienteApi.CalcularDetalleVentaLote(lineas, 0, Nothing, ClienteSeleccionadoId())
            ' ToDictionary throws if the same ArticuloId comes back twice; the ids requested are
            ' made distinct.
            Dim pesos = ClienteApi.ObtenerPesosUnitarios(lineas.Select(Function(l) l.ArticuloId).Distinct().ToList()).ToDictionary(Function(p) p.ArticuloId, Function(p) p.Peso)
            For i = 0 To filasLinea.Count - 1
                Dim det = detalles(i)
                Dim fila = filasLinea(i)
                If det.Linea IsNot Nothing AndAlso det.Linea.PrecioUnitario <> ConvertirDecimal(fila("Precio")) Then
                    ' El precio calculado reemplaza al capturado; el anterior se respalda
                    ' para restaurarlo al cambiar de cliente.
                    If Not precioAntesDeHermana.ContainsKey(fila) Then
                        precioAntesDeHermana(fila) = ConvertirDecimal(fila("Precio"))
                    End If
                    fila("Precio") = det.Linea.PrecioUnitario
                End If
                fila("Impuesto") = det.ImpuestoImporte
                fila("Impuesto2") = det.Impuesto2Importe
                fila("Impuesto3") = det.Impuesto3Importe
                fila("Impuesto4") = det.Impuesto4Importe
                fila("Impuesto5") = det.Impuesto5Importe
                fila("Importe") = det.TotalLinea
                total += det.TotalLinea
                ' La utilidad por renglon parte del costo y el precio efectivo.
                fila("Margen") = AutorizacionCambiosPrecioPos.MargenDesdePrecio(
                    ConvertirDecimal(fila("CostoPromedio")), PrecioEfectivo(fila), modoMargen)
                ' Peso por unidad base; en la unidad alterna la cantidad se convierte con el factor.
                Dim pesoUnitario As Decimal = 0D
                ' Articles missing from pesos leave pesoUnitario at 0 and add no weight. Example:
                ' 2 boxes with factor 12 and 0.5 kg per base unit add 2 x 12 x 0.5 = 12 kg.
                pesos.TryGetValue(CInt(fila("ArticuloId")), pesoUnitario)
                If pesoUnitario > 0 Then
                    Dim cantidad = ConvertirDecimal(fila("Cantidad"))
                    Dim cantidadBase = cantidad
                    If String.Equals(Convert.ToString(fila("Unidad")), Convert.ToString(fila("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase) Then
                        Dim factor = ConvertirDecimal(fila("FactorConversion"))
                        If factor > 0 Then cantidadBase = cantidad * factor
                    End If
                    pesoTotal += cantidadBase * pesoUnitario
                End If
            Next
        End If
        lblTotal.Text = "Total: $" & total.ToString("N2")
        ' Peso calculado por unidad base; se muestra y se conserva para el envio a domicilio.
        lblPeso.Text = "Peso: " & pesoTotal.ToString("N2") & " kg"
        ' pesoTotalActual is the weight Guardar sends for the shipment, so every change to the
        ' rows has to pass through ActualizarTotal before saving.
        pesoTotalActual = pesoTotal
        ' Highlighting runs last because it reads the Precio values the lot calculation may just
        ' have replaced.
        ActualizarResaltadoGrid()
    End Sub

    Private Shared Function ConvertirDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim salida As Decimal = 0D
        ' Text that does not parse becomes 0.
        Decimal.TryParse(valor.ToString(), salida)
        Return salida
    End Function

    ''' <summary>
    ''' La fila del grid viene de un documento anterior (DetalleReferenciaId > 0).
    ''' </summary>
    Private Shared Function EsFilaJalada(fila As DataRow) As Boolean
        ' DBNull or 0 marks a row typed in this document rather than pulled.
        Return Not fila.IsNull("DetalleReferenciaId") AndAlso CLng(fila("DetalleReferenciaId")) > 0
    End Function

    ''' <summary>
    ''' Cambio de precio de lista registrado para una partida jalada; Nothing si la
    ''' fila no es jalada o su articulo no cambio.
    ''' </summary>
    Private Function PartidaCambiadaDeFila(fila As DataRow) As PartidaPrecioCambiadoDTO
        ' Only pulled rows can show a change, and only while the last pull reported any.
        If partidasCambiadas.Count = 0 OrElse Not EsFilaJalada(fila) OrElse IsDBNull(fila("ArticuloId")) Then Return Nothing
        Dim partida As PartidaPrecioCambiadoDTO = Nothing
        Return If(partidasCambiadas.TryGetValue(CInt(fila("ArticuloId")), partida), partida, Nothing)
    End Function

    ''' <summary>
    ''' Consulta que partidas del documento de origen tienen hoy otro precio de lista
    ''' y avisa al operador; el precio del documento se respeta.
    ''' </summary>
    Private Sub CargarPartidasCambiadas(documentoOrigenId As Long)
        ' Cleared on each pull, so only changes from the last pulled document are highlighted.
        partidasCambiadas.Clear()
        Dim cambios As List(Of PartidaPrecioCambiadoDTO)
        Try
            cambios = ClienteApi.ObtenerCambiosDesdeDocumento(documentoOrigenId)
        Catch ex As Exception
            MessageBox.Show("No se pudo comprobar si algun precio cambio desde ese documento: " & ex.Message,
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If cambios Is Nothing OrElse cambios.Count = 0 Then Return
        For Each cambio In cambios
            ' Keyed by ArticuloId: pulled rows of the same article share one entry, and a later
            ' change for that article replaces the earlier one.
            partidasCambiadas(cambio.ArticuloId) = cambio
        Next
        MessageBox.Show("Se respeta el precio del documento. Cambio el precio de lista de " & cambios.Count & " partida(s):" &
                        Environment.NewLine &
                        String.Join(Environment.NewLine, cambios.Select(Function(p) "  " & p.Codigo & " " & p.Descripcion & ": documento " &
                            FormatoPos.Moneda(p.PrecioDocumento) & " -> hoy " &
                            If(p.SinPrecioHoy, "sin precio de lista", FormatoPos.Moneda(p.PrecioHoy)))),
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Candado de cambio de precio para guardar: si la caja lo exige, pide una sola
    ''' autorizacion por los renglones cuyo precio se aparto del de lista. Sin
    ''' autorizacion restaura los precios de lista y cancela el guardado.
    ''' </summary>
    Private Function ValidarCambiosPrecioPendientes(dt As DataTable, cajaId As Integer?) As Boolean
        ' Both results are cleared on every call, so a cancelled or repeated save never sends a
        ' ticket from an earlier attempt.
        pendienteAutorizacionPrecio = Nothing
        fichaCambioPrecio = Nothing
        ' With no caja (cajaId Nothing), the API alone decides whether authorization is needed.
        If Not ClienteApi.ExigeAutorizacionCambioPrecio(cajaId) Then Return True
        ' Promotion rows are dropped first, so alertas indexes this filtered list and not dt.Rows.
        Dim filas = dt.Rows.Cast(Of DataRow)().Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim alertas = EvaluarCandadoPrecio(filas)
        ' The indexed Where pairs each row with its own alert from the filtered list.
        Dim cambiadas = filas.Where(Function(f, i) alertas(i)).ToList()
        If cambiadas.Count = 0 Then Return True
        Dim contexto = "Cambios de precio en el documento:" & Environment.NewLine &
            String.Join(Environment.NewLine, cambiadas.Select(Function(f) "  " & f("Codigo").ToString() & " " & f("Descripcion").ToString() &
                ": lista " & ConvertirDecimal(f("PrecioLista")).ToString("N2") &
                " -> venta " & ConvertirDecimal(f("Precio")).ToString("N2") &
                If(ConvertirDecimal(f("CostoPromedio")) > 0, " (costo " & ConvertirDecimal(f("CostoPromedio")).ToString("N2") & ")", "")))
        Dim auto As ResultadoAutorizacion = MotorAutorizacionesPos.SolicitarAutorizacion(
                True, "CAMBIO_PRECIO", contexto, tipoActual?.Id, tipoActual?.Codigo,
                Nothing, Nothing, Nothing, Nothing, "CAMBIO_PRECIO_VENTA", Sesion.SucursalPrincipalID, False)
        If Not auto.Autorizado Then
            For Each f In cambiadas
                ' Refused rows go back to PrecioLista. Kit and pulled rows never appear here
                ' because they are exempt from the lock.
                f("Precio") = f("PrecioLista")
            Next
            ActualizarTotal()
            MessageBox.Show("Cambios de precio no autorizados. Se restauraron los precios de lista.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        fichaCambioPrecio = auto.Ficha
        ' An authorized result is read with UsuarioAutorizoId.Value, so it must carry the id of
        ' the authorizing user.
        pendienteAutorizacionPrecio = (auto.UsuarioAutorizoId.Value, auto.UsuarioAutorizoNombre, cambiadas)
        Return True
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        If tipoActual Is Nothing Then
            MessageBox.Show("Selecciona el tipo de documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el almacen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If cboMoneda.SelectedValue Is Nothing OrElse TypeOf cboMoneda.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona la moneda del documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("Agrega al menos un articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Promotions are applied before either lock, so the locks see the final rows and can leave
        ' out the promotion rows. The second count check covers a cart emptied when a promotion
        ' took a row's whole quantity.
        If Not AplicarPromociones() OrElse dt.Rows.Count = 0 Then Return

        ' The cash session is looked up before the price lock because
        ' ExigeAutorizacionCambioPrecio depends on the caja. Types that don't touch the cash box
        ' pass Nothing.
        Dim caja = If(tipoActual.AfectaCaja, ClienteApi.ObtenerSesionAbierta(Sesion.SucursalPrincipalID, Nothing), Nothing)
        Dim cajaId As Integer? = If(caja Is Nothing, Nothing, caja.CajaId)
        ' The price lock runs before the below-cost lock. A refusal in the first one restores list
        ' prices and stops before the second is asked.
        If Not ValidarCambiosPrecioPendientes(dt, cajaId) OrElse Not ValidarVentaBajoCosto(dt) Then Return

        Dim clienteId As Integer? = If(cboCliente.SelectedValue IsNot Nothing AndAlso
            Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso
            CInt(cboCliente.SelectedValue) <> 0,
            CInt(cboCliente.SelectedValue), CType(Nothing, Integer?))

        Dim lineas As New List(Of LineaVentaDTO)
        For Each fila As DataRow In dt.Rows
            Dim cantidad = ConvertirDecimal(fila("Cantidad"))
            ' This check runs after the authorizations. A save stopped here starts over next time,
            ' and both tickets are cleared by the validations then.
            If cantidad <= 0 Then
                MessageBox.Show("Todas las cantidades deben ser mayores a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim detalleReferenciaId As Long? = Nothing
            If Not fila.IsNull("DetalleReferenciaId") AndAlso CLng(fila("DetalleReferenciaId")) > 0 Then
                detalleReferenciaId = CLng(fila("DetalleReferenciaId"))
            End If
            Dim unidadCod = Convert.ToString(fila("Unidad"))
            Dim unidadId As Integer? = Nothing
            ' The unit is resolved as in UnidadIdDeFila. A base id of 0 leaves UnidadId as
            ' Nothing.
            If String.Equals(unidadCod, Convert.ToString(fila("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase) AndAlso CInt(fila("UnidadAltId")) > 0 Then
                unidadId = CInt(fila("UnidadAltId"))
            ElseIf CInt(fila("UnidadBaseId")) > 0 Then
                unidadId = CInt(fila("UnidadBaseId"))
            End If
            lineas.Add(New LineaVentaDTO With {
                .ArticuloId = CInt(fila("ArticuloId")),
                .AlmacenId = CInt(cboAlmacen.SelectedValue),
                .Cantidad = cantidad,
                .PrecioUnitario = ConvertirDecimal(fila("Precio")),
                .PrecioListaBase = ConvertirDecimal(fila("PrecioLista")),
                .PrecioListaCotizado = ConvertirDecimal(fila("PrecioLista")),
                .DescuentoPct = ConvertirDecimal(fila("DescuentoPct")),
                .UnidadId = unidadId,
                .DetalleReferenciaId = detalleReferenciaId,
                .Desglose = TryCast(fila("Desglose"), List(Of DesgloseAuxiliarDTO)),
                .DescuentoImporteExplicito = DescuentoKitDeFila(fila),
                .KitArticuloId = If(Not IsDBNull(fila("KitArticuloId")), Convert.ToInt32(fila("KitArticuloId")), CType(Nothing, Integer?)),
                .KitGrupo = If(Not IsDBNull(fila("KitGrupo")), Convert.ToInt32(fila("KitGrupo")), CType(Nothing, Integer?)),
                .PromocionId = If(Not IsDBNull(fila("PromocionId")), Convert.ToInt32(fila("PromocionId")), CType(Nothing, Integer?)),
                .PromocionTomado = If(IsDBNull(fila("PromocionTomado")), 0D, ConvertirDecimal(fila("PromocionTomado")))})
        Next

        Dim pagos As List(Of PagoDTO) = Nothing
        Dim sesionCajaId As Long? = Nothing
        Dim cajaTicketId As Integer? = Nothing
        If tipoActual.AfectaCaja Then
            If cboFormaPago.SelectedValue Is Nothing OrElse TypeOf cboFormaPago.SelectedValue Is DataRowView Then
                MessageBox.Show("Selecciona la forma de pago.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            If caja Is Nothing Then
                MessageBox.Show("No hay una caja abierta en esta sucursal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' caja.Id is the cash session, and caja.CajaId is the box used for printing the
            ' ticket.
            sesionCajaId = caja.Id
            cajaTicketId = caja.CajaId
            ' The single payment covers the sum of Importe as left by the last ActualizarTotal.
            Dim importe = dt.AsEnumerable().Sum(Function(f) ConvertirDecimal(f("Importe")))
            pagos = New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = CInt(cboFormaPago.SelectedValue), .Importe = importe}}
        End If

        Dim documentoId As Long
        Try
            ' Apartado is sent only for types that reserve stock. The uso CFDI is sent only when
            ' the operator picked one and the field is showing; the client's preloaded default
            ' shown in the text box is not sent.
            documentoId = ClienteApi.RegistrarDocumentoVenta(tipoActual.Codigo, Sesion.SucursalPrincipalID, CInt(cboAlmacen.SelectedValue),
                clienteId, Sesion.UsuarioActualID, sesionCajaId, CInt(cboMoneda.SelectedValue), lineas, pagos,
                txtObservaciones.Text.Trim(), False, documentoReferenciaSeleccionado, dtpVencimiento.Value.Date,
                chkEnviaDomicilio.Checked, txtDireccionEntrega.Text.Trim(),
                If(chkEnviaDomicilio.Checked, dtpFechaEnvio.Value.Date, CType(Nothing, Date?)),
                pesoTotalActual, Nothing, fichaBajoCosto, Nothing, fichaCambioPrecio, Nothing, Nothing,
                If(tipoActual.AfectaApartados, chkApartar.Checked, CType(Nothing, Boolean?)), Nothing,
                If(txtUsoCfdi.Visible AndAlso usoCfdiElegido <> "", usoCfdiElegido, Nothing), Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' With a cash session, the sale tickets print for that box; otherwise a text ticket is
        ' built. An empty avisoTicket means printing succeeded and selects the information icon.
        Dim avisoTicket = If(sesionCajaId.HasValue,
            TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeVenta(documentoId, cajaTicketId, Nothing)),
            TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(documentoId, Nothing, False)))
        AvisoDocumentoGuardado.Mostrar(Me, tipoActual.Nombre & " registrado (documento " & documentoId & ")." & avisoTicket, Text,
            If(avisoTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), documentoId)
        ' A new DataTable replaces the old one, so rows, kit groups and promotion marks all go at
        ' once.
        InicializarGrid()
        txtObservaciones.Clear()
        lblTotal.Text = ""
        lblPeso.Text = "Peso: 0.00 kg"
        pesoTotalActual = 0D
        chkEnviaDomicilio.Checked = False
        CasillasIniciales.Restablecer(Me, {chkApartar})
        documentoReferenciaSeleccionado = Nothing
        ' usoCfdiElegido is cleared before ActualizarUsoCfdi, so the client's default loads again.
        usoCfdiElegido = ""
        ActualizarUsoCfdi()
    End Sub

End Class
