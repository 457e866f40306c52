' Records the receipt of finished goods from an outside processor (maquilador). The user picks the
' processor, the produced article and the quantity, then fills a consumption grid of inputs taken
' from pending shipments, a recipe proposal or manual entries. The form prices materials plus the
' per-unit service fee and the resulting payable (CxP). Several products can be staged in
' agregados; RegistrarClick sends the staged ones plus the current capture in a single ClienteApi
' call and then resets the form. Shared state is maquiladorActual, the loaded product and insumo
' ids with their last loaded codes, and the DataTable behind grid. Every edit ends in Recalcular,
' which refreshes row amounts, totals, IVA text and warnings.
Imports TELTAREL.Core

Public Class RecepcionMaquilaForm

    ''' <summary>
    ''' Name of the only editable grid column. It is used as both the DataTable column name and its
    ''' header, so changing it renames both.
    ''' </summary>
    Private Const ColumnaDeclarado As String = "Declarado"

    ''' <summary>
    ''' Products already captured and staged for the receipt, kept in the same order as the rows of
    ''' gridProductos. QuitarProducto depends on that order to remove by row index. Cleared only by
    ''' LimpiarTodo or by a successful registration.
    ''' </summary>
    Private ReadOnly agregados As List(Of ProductoRecibido) = New List(Of ProductoRecibido)()

    ''' <summary>
    ''' Processor loaded by MaquiladorCambio, or Nothing when none is selected or the lookup failed.
    ''' Its AlmacenId is the warehouse that inputs are consumed from. Its IVA settings, tolerance
    ''' and default cost drive the calculations.
    ''' </summary>
    Private maquiladorActual As MaquiladorInfoDTO
    ''' <summary>
    ''' Id of the produced article currently loaded; 0 means none. Checked before proposing, pricing
    ''' or capturing, and in the warning about an input that is the same article as the product.
    ''' </summary>
    Private productoId As Integer = 0
    ''' <summary>
    ''' Trimmed code of the last loaded product. Lets ResolverCodigoProducto skip a new lookup when
    ''' the box is left with the same code.
    ''' </summary>
    Private codigoProductoCargado As String = ""
    ''' <summary>
    ''' Id of the input chosen in the "add an insumo" row; 0 means none. AgregarInsumo refuses to
    ''' add while it is 0 and resets it after adding.
    ''' </summary>
    Private insumoSeleccionadoId As Integer = 0
    Private codigoInsumoCargado As String = ""
    ''' <summary>
    ''' Re-entry guard for Recalcular. RecalcularInterno writes grid cells, which raises
    ''' CellValueChanged, which would otherwise call Recalcular again.
    ''' </summary>
    Private recalculando As Boolean = False

    ''' <summary>
    ''' One staged product: the article, the received quantity, the per-unit service cost at the
    ''' moment it was staged, the materials total (declared × unit cost over its lines) and its own
    ''' consumption lines.
    ''' </summary>
    Private Class ProductoRecibido
        Public ArticuloId As Integer
        Public Codigo As String
        Public Descripcion As String
        Public Cantidad As Decimal
        Public Costo As Decimal
        Public Materiales As Decimal
        Public Consumo As List(Of LineaConsumoMaquilaDTO)
    End Class

    ''' <summary>
    ''' Construir must run first because the other calls fill controls it places. CargarMaquiladores
    ''' fills the processor combo and runs MaquiladorCambio, and LimpiarTodo builds empty tables for
    ''' both grids. The theme is applied last so it reaches every control already added.
    ''' </summary>
    Public Sub New()
        Me.Text = "Recepcion de maquila"
        Me.Width = 1500 ' ancho inicial holgado: el GroupBox "Servicio de maquila" crece con el
        Me.Height = 880
        Me.MinimumSize = New Size(1220, 760)
        Me.StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarMaquiladores()
        modMaquilaUi.EnlazarCombo(cboAlmacenPt, modMaquilaUi.TablaAlmacenesPropios())
        LimpiarTodo()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code with absolute positions. It adds four regions: a product
    ''' group, a service group, an input row, and two grids with a summary and buttons at the
    ''' bottom. It wires each handler that feeds the calculation: Leave on the quantity and cost
    ''' boxes, cell edits on grid, and the capture buttons.
    ''' </summary>
    Private Sub Construir()
        ' --- Producto terminado recibido ---
        Dim gbProducto As GroupBox = New GroupBox() With {.Text = "Producto terminado recibido", .Left = 16, .Top = 12, .Width = 740, .Height = 230, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Me.Controls.Add(gbProducto)
        cboMaquilador.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbProducto, "Maquilador", 16, 34, cboMaquilador, 400, 24, 160, Nothing)
        ' The "+" button opens MaquiladoresForm and then reloads the combo through
        ' CargarMaquiladores, so a newly created processor appears without reopening this form.
        modMaquilaUi.AgregarBotonMas(cboMaquilador, "Dar de alta un maquilador", Function() New MaquiladoresForm(), AddressOf CargarMaquiladores, "maqMaquiladores")
        AddHandler cboMaquilador.SelectedIndexChanged, AddressOf MaquiladorCambio
        lblAlmacenMaquila.SetBounds(182, 64, 540, 20)
        gbProducto.Controls.Add(lblAlmacenMaquila)
        ' Fila con lupa embebida a la derecha del codigo (F9)
        UiHelpers.AgregarCampo(gbProducto, "Articulo producido", 16, 94, txtCodigoProducto, 220, 24, 160, Nothing)
        ' The F9 search returns an article id, which goes through CargarProductoPorId just like a
        ' code typed into the box.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCodigoProducto, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtCodigoProducto.Text, Nothing, False, False, False, False),
            Sub(id As Integer) CargarProductoPorId(id), Nothing)
        ' Typing a code and tabbing out triggers an exact-code lookup, which is the alternative to
        ' the search window.
        AddHandler txtCodigoProducto.Leave, AddressOf ResolverCodigoProducto
        lblProducto.SetBounds(182, 124, 540, 20)
        gbProducto.Controls.Add(lblProducto)
        txtCantidadRecibida.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(gbProducto, "Cantidad recibida", 16, 154, txtCantidadRecibida, 120, 24, 160, Nothing)
        ' Changing the received quantity only updates the totals. The grid is not rescaled until
        ' ProponerConsumo is pressed again.
        AddHandler txtCantidadRecibida.Leave, AddressOf Recalcular
        ' Productos adicionales de la recepcion
        btnAgregarProducto.SetBounds(310, 150, btnAgregarProducto.Width, btnAgregarProducto.Height)
        btnQuitarProducto.SetBounds(520, 150, btnQuitarProducto.Width, btnQuitarProducto.Height)
        gbProducto.Controls.AddRange(New Control() {btnAgregarProducto, btnQuitarProducto})
        AddHandler btnAgregarProducto.Click, AddressOf AgregarProducto
        AddHandler btnQuitarProducto.Click, AddressOf QuitarProducto
        cboAlmacenPt.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbProducto, "Almacen destino", 16, 192, cboAlmacenPt, 400, 24, 160, Nothing)

        ' --- Servicio de maquila ---
        Dim gbMaquila As GroupBox = New GroupBox() With {.Text = "Servicio de maquila", .Left = 772, .Top = 12, .Height = 230, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' The service group fills whatever width is left to the right of the product group, 16 px
        ' short of the edge, but never drops below 420 px. Its right anchor then lets it keep
        ' growing with the window.
        gbMaquila.Width = Math.Max(420, Me.ClientSize.Width - gbMaquila.Left - 16)
        Me.Controls.Add(gbMaquila)
        txtCostoMaquila.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(gbMaquila, "Costo por unidad", 16, 34, txtCostoMaquila, 120, 24, 150, Nothing)
        AddHandler txtCostoMaquila.Leave, AddressOf Recalcular
        lblIva.SetBounds(166, 64, gbMaquila.Width - 190, 40)
        lblIva.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gbMaquila.Controls.Add(lblIva)
        UiHelpers.AgregarCampo(gbMaquila, "Observaciones", 16, 112, txtObservaciones, gbMaquila.Width - 190, 24, 150, Nothing)
        txtObservaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Renglon de botones de captura
        btnJalar.SetBounds(16, 150, btnJalar.Width, btnJalar.Height)
        btnProponer.SetBounds(16 + btnJalar.Width + 8, 150, btnProponer.Width, btnProponer.Height)
        gbMaquila.Controls.AddRange(New Control() {btnJalar, btnProponer})
        AddHandler btnJalar.Click, AddressOf JalarDeLoEnviado
        AddHandler btnProponer.Click, AddressOf ProponerConsumo
        gbMaquila.Controls.Add(New Label() With {.Text = "El IVA entra en la CxP, no en el costo del producto.", .Left = 166, .Top = 190, .AutoSize = True, .ForeColor = Color.DimGray})

        ' --- Fila de agregar un insumo ---
        Dim gbInsumo As GroupBox = New GroupBox() With {.Text = "Agregar un insumo que la receta no traia", .Left = 16, .Top = 252, .Height = 76, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        gbInsumo.Width = Me.ClientSize.Width - 32
        Me.Controls.Add(gbInsumo)
        ' Codigo con lupa embebida: busca en el almacen del maquilador
        UiHelpers.AgregarCampo(gbInsumo, "Codigo", 16, 32, txtCodigoInsumo, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Unlike the product search, this search is passed the processor's warehouse, so the
        ' results relate to stock held by the maquilador. When no processor is selected,
        ' AlmacenMaquilaActual gives Nothing.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCodigoInsumo, "Buscar insumo en el almacen de maquila (F9)",
            Function() New BuscarArticuloForm(txtCodigoInsumo.Text, AlmacenMaquilaActual(), False, True, False, False),
            Sub(id As Integer) CargarInsumoPorId(id), Nothing)
        AddHandler txtCodigoInsumo.Leave, AddressOf ResolverCodigoInsumo
        txtCantidadInsumo.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(gbInsumo, "Cantidad", 340, 32, txtCantidadInsumo, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        btnAgregarInsumo.SetBounds(530, 28, btnAgregarInsumo.Width, btnAgregarInsumo.Height)
        btnQuitarInsumo.SetBounds(680, 28, btnQuitarInsumo.Width, btnQuitarInsumo.Height)
        gbInsumo.Controls.AddRange(New Control() {btnAgregarInsumo, btnQuitarInsumo})
        AddHandler btnAgregarInsumo.Click, AddressOf AgregarInsumo
        AddHandler btnQuitarInsumo.Click, AddressOf QuitarInsumo
        ' The description label starts at x=840 and takes the group width minus 870, leaving 30 px
        ' on the right.
        lblInsumo.SetBounds(840, 34, gbInsumo.Width - 870, 20)
        lblInsumo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gbInsumo.Controls.Add(lblInsumo)

        ' Grilla de los productos ya agregados a la recepcion
        gridProductos.SetBounds(16, 336, Me.ClientSize.Width - 32, 96)
        gridProductos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        modMaquilaUi.ConfigurarGridLectura(gridProductos)
        Me.Controls.Add(gridProductos)

        ' grid takes the height between y=440 and 130 px above the bottom. That strip is kept for
        ' lblResumen, lblAvisos and the two buttons, which are anchored to the bottom edge.
        grid.SetBounds(16, 440, Me.ClientSize.Width - 32, Me.ClientSize.Height - 440 - 130)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modMaquilaUi.ConfigurarGridLectura(grid)
        grid.ReadOnly = False
        Me.Controls.Add(grid)
        ' La edicion de la celda confirma al instante, sin tener que sacar el
        ' foco de la celda (si no, el recalculo no refleja el cambio).
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        ' RowIndex below 0 is a header change, so it is ignored. Any real cell change, including
        ' the writes Recalcular makes itself, comes through here, and the recalculando flag stops
        ' those writes from looping.
        AddHandler grid.CellValueChanged, Sub(s, e) If e.RowIndex >= 0 Then Recalcular()
        InicializarGrid()

        lblResumen.SetBounds(16, Me.ClientSize.Height - 116, Me.ClientSize.Width - 380, 52)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(lblResumen)
        lblAvisos.SetBounds(16, Me.ClientSize.Height - 60, Me.ClientSize.Width - 460, 40)
        lblAvisos.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(lblAvisos)
        btnRegistrar.SetBounds(Me.ClientSize.Width - 440, Me.ClientSize.Height - 62, btnRegistrar.Width, btnRegistrar.Height)
        btnLimpiar.SetBounds(Me.ClientSize.Width - 130, Me.ClientSize.Height - 62, btnLimpiar.Width, btnLimpiar.Height)
        btnRegistrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnLimpiar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.Controls.AddRange(New Control() {btnRegistrar, btnLimpiar})
        AddHandler btnRegistrar.Click, AddressOf RegistrarClick
        ' Clearing throws away the staged products as well as the current capture, not only the
        ' product being entered.
        AddHandler btnLimpiar.Click, Sub() LimpiarTodo()
    End Sub

    ''' <summary>
    ''' Replaces grid's DataSource with a brand-new empty table, so any consumption lines shown
    ''' before are discarded. The column order here is the positional order that
    ''' AgregarRenglonDeEnvio and AgregarInsumo use with Rows.Add.
    ''' </summary>
    Private Sub InicializarGrid()
        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("InsumoArticuloId", GetType(Integer))
        dt.Columns.Add("UnidadId", GetType(Integer))
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Insumo", GetType(String))
        dt.Columns.Add("Teorico", GetType(Decimal))
        dt.Columns.Add(ColumnaDeclarado, GetType(Decimal))
        dt.Columns.Add("Diferencia", GetType(Decimal))
        dt.Columns.Add("Unidad", GetType(String))
        dt.Columns.Add("Disponible", GetType(Decimal))
        dt.Columns.Add("Costo", GetType(Decimal))
        dt.Columns.Add("Importe", GetType(Decimal))
        ' Vinculo oculto con el envio (si el consumo se jalo de lo enviado)
        dt.Columns.Add("EnvioDetalleId", GetType(Integer)).DefaultValue = 0
        dt.Columns.Add("EnvioId", GetType(Integer)).DefaultValue = 0
        dt.Columns.Add("Pendiente", GetType(Decimal)).DefaultValue = 0D
        dt.Columns.Add("DeEnvio", GetType(String)).DefaultValue = ""
        grid.DataSource = dt
        modMaquilaUi.OcultarColumnas(grid, "InsumoArticuloId", "UnidadId", "EnvioDetalleId", "EnvioId")
        modMaquilaUi.Encabezado(grid, "Pendiente", "Pendiente del envio")
        modMaquilaUi.Encabezado(grid, "DeEnvio", "Del envio")
        modMaquilaUi.Encabezado(grid, "Codigo", "Codigo")
        modMaquilaUi.Encabezado(grid, "Insumo", "Insumo")
        modMaquilaUi.Encabezado(grid, "Teorico", "Teorico (receta)")
        modMaquilaUi.Encabezado(grid, ColumnaDeclarado, ColumnaDeclarado)
        modMaquilaUi.Encabezado(grid, "Diferencia", "Diferencia")
        modMaquilaUi.Encabezado(grid, "Unidad", "Unidad")
        modMaquilaUi.Encabezado(grid, "Disponible", "Disponible")
        modMaquilaUi.Encabezado(grid, "Costo", "Costo unitario")
        modMaquilaUi.Encabezado(grid, "Importe", "Importe")
        modMaquilaUi.FormatoNumerico(grid, "Teorico", ColumnaDeclarado, "Diferencia", "Disponible", "Costo", "Importe", "Pendiente")
        For Each col As DataGridViewColumn In grid.Columns
            ' Only Declarado can be edited. Teorico, Costo and Disponible come from the server,
            ' and Diferencia and Importe are recomputed on every change.
            col.ReadOnly = Not col.Name = ColumnaDeclarado
        Next
        If grid.Columns.Contains(ColumnaDeclarado) Then
            grid.Columns(ColumnaDeclarado).DefaultCellStyle.BackColor = Color.FromArgb(255, 251, 224)
        End If
        Recalcular()
    End Sub

    ' ---------------- Carga y cambios ----------------

    Private Sub CargarMaquiladores()
        ' Rebinding the combo can leave a different selection or none, so MaquiladorCambio runs
        ' explicitly to reload maquiladorActual and the labels to match.
        modMaquilaUi.EnlazarCombo(cboMaquilador, ClienteApi.ObtenerMaquiladoresParaCombo())
        MaquiladorCambio()
    End Sub

    Private Sub MaquiladorCambio()
        ' Cleared first so that when the lookup throws or nothing is selected, the form works with
        ' no processor rather than the previous one.
        maquiladorActual = Nothing
        Dim id As Integer? = modMaquilaUi.ValorCombo(cboMaquilador)
        If id.HasValue Then
            Try
                maquiladorActual = ClienteApi.ObtenerMaquilador(id.Value)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        If maquiladorActual Is Nothing Then
            lblAlmacenMaquila.Text = "Selecciona el maquilador: su almacen sale de su ficha, no se elige."
        Else
            lblAlmacenMaquila.Text = "Almacen de maquila: " & maquiladorActual.AlmacenNombre
            ' The processor's default fee is filled in only when the cost box reads 0, so a cost
            ' typed by the user survives a change of processor. PrecioDeLista may still override
            ' it with a list price.
            If modMaquilaUi.ConvertirDecimal(txtCostoMaquila.Text) = 0D Then
                txtCostoMaquila.Text = FormatoPos.Moneda(maquiladorActual.CostoMaquilaDefault)
            End If
            PrecioDeLista()
        End If
        ' Always recalculated, because the IVA rate, the tolerance and the IVA label all depend on
        ' the processor.
        Recalcular()
    End Sub

    Private Function AlmacenMaquilaActual() As Integer?
        Return If(maquiladorActual Is Nothing, CType(Nothing, Integer?), maquiladorActual.AlmacenId)
    End Function

    ''' <summary>
    ''' Runs on Leave. A code that matches no article exactly clears productoId, so a stale product
    ''' can't be captured under a new code.
    ''' </summary>
    Private Sub ResolverCodigoProducto()
        Dim codigo As String = txtCodigoProducto.Text.Trim()
        ' A loaded product (productoId > 0) is not looked up again on leaving the box unless its
        ' code was changed. LimpiarProducto resets it.
        If codigo = "" OrElse (productoId > 0 AndAlso codigo = codigoProductoCargado) Then Return
        Dim id As Integer? = ClienteApi.BuscarArticuloExacto(codigo, False)
        If id.HasValue Then
            CargarProductoPorId(id.Value)
        Else
            productoId = 0
            lblProducto.Text = "No hay un articulo con ese codigo exacto. Usa la lupa o F9."
        End If
    End Sub

    Private Sub CargarProductoPorId(ByVal articuloId As Integer)
        Dim art As ArticuloParaVentaDTO = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If art Is Nothing Then
            lblProducto.Text = "Articulo no encontrado."
            productoId = 0
            Return
        End If
        productoId = articuloId
        txtCodigoProducto.Text = art.Codigo
        ' The stored code is read back from the text box after assignment, so it compares equal to
        ' what ResolverCodigoProducto will trim from the same box.
        codigoProductoCargado = txtCodigoProducto.Text.Trim()
        lblProducto.Text = art.Descripcion
        ' Once both the processor and the product are known, the cost box can switch to a
        ' negotiated per-product price.
        PrecioDeLista()
        txtCantidadRecibida.Focus()
    End Sub

    ''' <summary>
    ''' Looks up a list price for the current processor and product pair and writes it to the cost
    ''' box only when one is found. Any error is swallowed, which leaves the existing cost
    ''' untouched. It does nothing until both a processor and a product are loaded.
    ''' </summary>
    Private Sub PrecioDeLista()
        If maquiladorActual IsNot Nothing AndAlso productoId <> 0 Then
            Try
                Dim precio As PrecioMaquilaResueltoDTO = ClienteApi.ResolverPrecioMaquila(maquiladorActual.Id, productoId, "")
                If precio IsNot Nothing AndAlso precio.Encontrado Then txtCostoMaquila.Text = FormatoPos.Moneda(precio.Precio)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors ResolverCodigoProducto for the input row. The exact-code lookup here does not filter
    ''' by warehouse, unlike the F9 search.
    ''' </summary>
    Private Sub ResolverCodigoInsumo()
        Dim codigo As String = txtCodigoInsumo.Text.Trim()
        ' Same rule as the product code: a loaded insumo is not looked up again unless its code
        ' was changed. AgregarInsumo and LimpiarProducto reset the id.
        If codigo = "" OrElse (insumoSeleccionadoId > 0 AndAlso codigo = codigoInsumoCargado) Then Return
        Dim id As Integer? = ClienteApi.BuscarArticuloExacto(codigo, False)
        If id.HasValue Then
            CargarInsumoPorId(id.Value)
        Else
            insumoSeleccionadoId = 0
            lblInsumo.Text = "No hay un articulo con ese codigo exacto. Usa la lupa o F9."
        End If
    End Sub

    Private Sub CargarInsumoPorId(ByVal articuloId As Integer)
        Dim art As ArticuloParaVentaDTO = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If art Is Nothing Then
            lblInsumo.Text = "Articulo no encontrado."
            insumoSeleccionadoId = 0
            Return
        End If
        insumoSeleccionadoId = articuloId
        txtCodigoInsumo.Text = art.Codigo
        codigoInsumoCargado = txtCodigoInsumo.Text.Trim()
        lblInsumo.Text = art.Descripcion
        txtCantidadInsumo.Focus()
    End Sub

    ''' <summary>
    ''' Refills the grid with a proposal. It first asks for what was shipped to this processor for
    ''' this product, and only if that is empty for the recipe scaled by the received quantity.
    ''' Either result replaces every current line through InicializarGrid. Errors from the API are
    ''' shown and the grid is left as it was.
    ''' </summary>
    Private Sub ProponerConsumo()
        If maquiladorActual Is Nothing Then
            MessageBox.Show("Selecciona primero el maquilador.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If productoId = 0 Then
            MessageBox.Show("Elige el articulo producido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cantidad As Decimal = modMaquilaUi.ConvertirDecimal(txtCantidadRecibida.Text)
        If cantidad <= 0 Then
            MessageBox.Show("Captura la cantidad recibida para poder escalar la receta.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' Primero el consumo real de lo enviado a ESTE maquilador; si no
            ' hubo envios, la propuesta teorica por receta.
            Dim propuesta As List(Of LineaConsumoMaquilaDTO) = ClienteApi.ProponerConsumoMaquilaDeEnvios(maquiladorActual.Id, productoId, maquiladorActual.AlmacenId)
            ' The shipment-based call does not take the quantity, so cantidad only influences the
            ' recipe fallback.
            If propuesta.Count = 0 Then propuesta = ClienteApi.ProponerConsumoMaquila(productoId, cantidad, maquiladorActual.AlmacenId)
            If propuesta.Count = 0 Then
                MessageBox.Show("Este articulo no tiene receta, asi que no hay nada que proponer." & vbCrLf & vbCrLf & "Captura a mano lo que el maquilador declaro haber consumido: es un caso normal en reprocesos (tostado, molido, reempaque).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            InicializarGrid()
            Dim dt As DataTable = CType(grid.DataSource, DataTable)
            For Each l As LineaConsumoMaquilaDTO In propuesta
                AgregarRenglonDeEnvio(dt, l)
            Next
            Recalcular()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Agrega un renglon de consumo; pendiente/deEnvio solo cuando viene del jalado
    ' (los insumos agregados aparte no deben ligarse a un envio).
    Private Sub AgregarRenglonDeEnvio(ByVal dt As DataTable, ByVal linea As LineaConsumoMaquilaDTO, Optional pendiente As Decimal = 0D, Optional deEnvio As String = "")
        ' Values are positional and must follow the column order in InicializarGrid. Diferencia
        ' and Importe are left empty for Recalcular to fill. Pendiente is set only for
        ' shipment-linked lines: it uses the explicit pending value when one is given, otherwise
        ' the declared quantity. So a proposed line with EnvioDetalleId 7 and declared 5 gets
        ' Pendiente 5, while an unlinked line gets 0.
        dt.Rows.Add(linea.InsumoArticuloId, linea.UnidadId.GetValueOrDefault(), linea.CodigoInsumo, linea.DescripcionInsumo,
            linea.CantidadTeorica, linea.CantidadDeclarada, Nothing, "", linea.CantidadDisponible, linea.CostoUnitario, Nothing,
            linea.EnvioDetalleId, linea.EnvioId, If(linea.EnvioDetalleId > 0, If(pendiente > 0, pendiente, linea.CantidadDeclarada), 0D), deEnvio)
    End Sub

    ' Jalar el consumo desde lo que se le envio al maquilador: la captura real.
    Private Sub JalarDeLoEnviado()
        If maquiladorActual Is Nothing Then
            MessageBox.Show("Selecciona primero el maquilador.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim pendientes As List(Of EnvioPendienteMaquilaDTO)
        Try
            pendientes = ClienteApi.ObtenerEnviosPendientesMaquila(maquiladorActual.Id, maquiladorActual.AlmacenId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If pendientes.Count = 0 Then
            MessageBox.Show("A este maquilador no le queda nada enviado por consumir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' No regalar lo que ya esta en el grid (capturado a mano o ya jalado).
        Dim usado As New Dictionary(Of Integer, Decimal)
        For Each ag As ProductoRecibido In agregados
            For Each c As LineaConsumoMaquilaDTO In ag.Consumo
                If c.EnvioDetalleId > 0 Then usado(c.EnvioDetalleId) = (If(usado.ContainsKey(c.EnvioDetalleId), usado(c.EnvioDetalleId), 0D) + c.CantidadDeclarada)
            Next
        Next
        Dim gridDt As DataTable = CType(grid.DataSource, DataTable)
        For Each dr As DataRow In gridDt.Rows
            ' Deleted rows are skipped because reading their values would throw. QuitarInsumo
            ' accepts changes right away, so normally none remain here.
            If dr.RowState <> DataRowState.Deleted Then
                Dim edId As Integer = Convert.ToInt32(dr("EnvioDetalleId"))
                Dim decl As Decimal = Convert.ToDecimal(dr(ColumnaDeclarado))
                If edId > 0 Then usado(edId) = (If(usado.ContainsKey(edId), usado(edId), 0D) + decl)
            End If
        Next
        ' Ventana de escaparate para elegir que tomar
        Dim f As Form = New Form() With {.Text = "Jalar de lo enviado", .Width = 1000, .Height = 520, .StartPosition = FormStartPosition.CenterParent, .MinimumSize = New Size(760, 360), .ShowIcon = False}
        Dim g As DataGridView = New DataGridView()
        Dim dtEnvios As DataTable = New DataTable()
        dtEnvios.Columns.Add("Sel", GetType(Boolean))
        dtEnvios.Columns.Add("Id", GetType(Integer))
        dtEnvios.Columns.Add("Fecha", GetType(String))
        dtEnvios.Columns.Add("Envio", GetType(String))
        dtEnvios.Columns.Add("Insumo", GetType(String))
        dtEnvios.Columns.Add("Unidad", GetType(String))
        dtEnvios.Columns.Add("Enviado", GetType(Decimal))
        dtEnvios.Columns.Add("Pendiente", GetType(Decimal))
        dtEnvios.Columns.Add("Para", GetType(String))
        For Each e As EnvioPendienteMaquilaDTO In pendientes
            Dim disp As Decimal = e.Pendiente - (If(usado.ContainsKey(e.EnvioDetalleId), usado(e.EnvioDetalleId), 0D))
            ' Lines that are fully claimed are left out. The Pendiente column in this dialog holds
            ' the reduced amount, not the server's figure.
            If disp > 0 Then dtEnvios.Rows.Add(False, e.EnvioDetalleId, FormatoPos.Fecha(e.Fecha), "Envio " & e.EnvioId, e.CodigoInsumo & "  " & e.DescripcionInsumo, e.UnidadCodigo, e.Enviado, disp, e.DestinoDescripcion)
        Next
        If dtEnvios.Rows.Count = 0 Then
            MessageBox.Show("Todo lo enviado ya esta en la captura.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The dialog form is never shown on this path, so it is disposed here before
            ' returning.
            f.Dispose()
            Return
        End If
        f.Controls.Add(g)
        g.DataSource = dtEnvios
        g.Dock = DockStyle.Fill
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.RowHeadersVisible = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        g.Columns("Id").Visible = False
        g.Columns("Sel").HeaderText = ""
        g.Columns("Sel").FillWeight = 20
        g.Columns("Envio").HeaderText = "Envio"
        g.Columns("Insumo").FillWeight = 160
        g.Columns("Pendiente").HeaderText = "Por consumir"
        g.Columns("Para").HeaderText = "Para el producto"
        For Each col As DataGridViewColumn In g.Columns
            col.ReadOnly = Not col.Name = "Sel"
        Next
        For Each numCol As String In {"Enviado", "Pendiente"}
            g.Columns(numCol).DefaultCellStyle.Format = "N2"
            g.Columns(numCol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' Commits the checkbox at once, so dtEnvios already holds the selection when the accept button
        ' closes the dialog.
        AddHandler g.CurrentCellDirtyStateChanged, Sub() If g.IsCurrentCellDirty Then g.CommitEdit(DataGridViewDataErrorContexts.Commit)
        Dim pnl As Panel = New Panel() With {.Dock = DockStyle.Bottom, .Height = 52}
        ' Setting DialogResult on the button makes a click close the modal form and return OK to
        ' ShowDialog, with no explicit click handler.
        Dim btnAceptar As Button = New Button() With {.Text = "Jalar lo marcado al consumo", .Width = 260, .Height = 36, .Left = 8, .Top = 8, .DialogResult = DialogResult.OK}
        Dim btnTodo As Button = New Button() With {.Text = "Marcar todo", .Width = 140, .Height = 36, .Left = 280, .Top = 8}
        AddHandler btnTodo.Click, Sub()
                                      For Each dr As DataRow In dtEnvios.Rows
                                          dr("Sel") = True
                                      Next
                                  End Sub
        pnl.Controls.AddRange(New Control() {btnAceptar, btnTodo})
        f.Controls.Add(pnl)
        f.AcceptButton = btnAceptar
        If f.ShowDialog(Me) = DialogResult.OK Then
            ' Maps the selected rows back to the full server entries by EnvioDetalleId.
            ' ToDictionary throws if any id appears twice in pendientes.
            Dim byId As Dictionary(Of Integer, EnvioPendienteMaquilaDTO) = pendientes.ToDictionary(Function(x) x.EnvioDetalleId)
            For Each dr As DataRow In dtEnvios.Rows
                If Convert.ToBoolean(dr("Sel")) Then
                    Dim e As EnvioPendienteMaquilaDTO = byId(Convert.ToInt32(dr("Id")))
                    Dim pend As Decimal = Convert.ToDecimal(dr("Pendiente"))
                    AgregarRenglonDeEnvio(gridDt, New LineaConsumoMaquilaDTO() With {
                        .InsumoArticuloId = e.InsumoArticuloId, .CodigoInsumo = e.CodigoInsumo, .DescripcionInsumo = e.DescripcionInsumo,
                        .UnidadId = If(e.UnidadId.HasValue AndAlso e.UnidadId > 0, e.UnidadId, CType(Nothing, Integer?)), .CantidadTeorica = 0D,
                        .CantidadDeclarada = pend, .CantidadDisponible = e.CantidadDisponible, .CostoUnitario = e.CostoUnitario,
                        .EnvioDetalleId = e.EnvioDetalleId, .EnvioId = e.EnvioId}, pend, "Envio " & e.EnvioId)
                End If
            Next
            Recalcular()
        End If
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Adds or increases a manual consumption line for the chosen input. It requires a processor, a
    ''' loaded input and a positive quantity, and leaves focus back on the code box ready for the
    ''' next input.
    ''' </summary>
    Private Sub AgregarInsumo()
        If maquiladorActual Is Nothing Then
            MessageBox.Show("Selecciona primero el maquilador.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If insumoSeleccionadoId = 0 Then
            MessageBox.Show("Elige el insumo (teclea el codigo o busca con F9).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCodigoInsumo.Focus()
            Return
        End If
        Dim cantidad As Decimal = modMaquilaUi.ConvertirDecimal(txtCantidadInsumo.Text)
        If cantidad <= 0 Then
            MessageBox.Show("La cantidad declarada debe ser mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidadInsumo.Focus()
            Return
        End If
        Dim dt As DataTable = CType(grid.DataSource, DataTable)
        ' Si el insumo ya esta en el consumo (sin envio ligado), suma
        Dim existente() As DataRow = dt.Select("InsumoArticuloId = " & insumoSeleccionadoId & " AND EnvioDetalleId = 0")
        If existente.Length > 0 Then
            existente(0)(ColumnaDeclarado) = Convert.ToDecimal(existente(0)(ColumnaDeclarado)) + cantidad
        Else
            Dim art As ArticuloParaVentaDTO = ClienteApi.ObtenerInfoParaRenglonVenta(insumoSeleccionadoId)
            Dim disp As Decimal = 0D
            Try
                ' If the stock query fails, availability stays 0, so any positive declaration for
                ' this row shows the "falta capturar un envio" warning.
                disp = ClienteApi.ObtenerExistenciaDisponible(insumoSeleccionadoId, maquiladorActual.AlmacenId)
            Catch
            End Try
            ' Only the first eleven columns are given, so the shipment link columns take their
            ' defaults. The unit code comes from the article's base unit, whereas
            ' AgregarRenglonDeEnvio leaves Unidad empty.
            dt.Rows.Add(insumoSeleccionadoId, art.UnidadBaseId, art.Codigo, art.Descripcion, 0D, cantidad, Nothing, art.UnidadBaseCodigo, disp, art.CostoPromedio, Nothing)
        End If
        ' Resetting the id forces the next input to be loaded again before it can be added.
        insumoSeleccionadoId = 0
        txtCodigoInsumo.Clear()
        txtCantidadInsumo.Clear()
        lblInsumo.Text = ""
        txtCodigoInsumo.Focus()
        Recalcular()
    End Sub

    Private Sub QuitarInsumo()
        If grid.CurrentRow Is Nothing Then Return
        Dim drv As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If drv IsNot Nothing Then
            drv.Row.Delete()
            ' AcceptChanges removes the deleted row from the table for good, so later loops and
            ' Select calls don't have to deal with a Deleted row state.
            CType(grid.DataSource, DataTable).AcceptChanges()
            Recalcular()
        End If
    End Sub

    ' ---------------- Calculo ----------------

    Private Sub Recalcular()
        If recalculando Then Return
        recalculando = True
        Try
            RecalcularInterno()
        Finally
            recalculando = False
        End Try
    End Sub

    ''' <summary>
    ''' Walks the grid to fill Importe and Diferencia and to total the materials, and gathers
    ''' warnings as it goes. It then combines the materials with the service fee from the two text
    ''' boxes into the summary. Example: 100 units at 2.50 give a fee of 250; with IVA at 0.16 the
    ''' IVA is 40. With 500 in materials the total is 750 and the unit cost 7.50, and the payable
    ''' shown is 290.
    ''' </summary>
    Private Sub RecalcularInterno()
        Dim dt As DataTable = TryCast(grid.DataSource, DataTable)
        Dim totalMateriales As Decimal = 0D
        Dim avisos As List(Of String) = New List(Of String)()
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                If row.RowState <> DataRowState.Deleted Then
                    ' A Declarado cell the user emptied becomes DBNull. It is stored back as 0 so
                    ' the conversions below and in CapturaActual don't fail.
                    If row(ColumnaDeclarado) Is DBNull.Value Then row(ColumnaDeclarado) = 0D
                    Dim declarado As Decimal = Convert.ToDecimal(row(ColumnaDeclarado))
                    Dim costo As Decimal = Convert.ToDecimal(row("Costo"))
                    totalMateriales += declarado * costo
                    row("Importe") = declarado * costo
                    row("Diferencia") = declarado - Convert.ToDecimal(row("Teorico"))
                    Dim disponible As Decimal = Convert.ToDecimal(row("Disponible"))
                    ' Compares against the stock recorded in the processor's warehouse when the
                    ' row was loaded. It does not query again.
                    If declarado > disponible Then
                        avisos.Add("'" & row("Codigo").ToString() & "': declara " & FormatoPos.Cantidad(declarado) & " y en su almacen solo hay " & FormatoPos.Cantidad(disponible) & " (falta capturar un envio).")
                    End If
                    ' Vinculado a un envio: no se puede declarar mas de lo enviado
                    If Convert.ToInt32(row("EnvioDetalleId")) > 0 AndAlso declarado > Convert.ToDecimal(row("Pendiente")) Then
                        avisos.Add("'" & row("Codigo").ToString() & "': declara " & FormatoPos.Cantidad(declarado) & " y de ese envio solo quedaban " & FormatoPos.Cantidad(Convert.ToDecimal(row("Pendiente"))) & " por consumir.")
                    End If
                    Dim teorico As Decimal = Convert.ToDecimal(row("Teorico"))
                    ' The deviation check runs only when the row has a theoretical quantity and
                    ' the processor has a tolerance above 0. Example: theoretical 10, declared 12,
                    ' tolerance 15% gives a deviation of 20%, so it is flagged.
                    If teorico > 0 AndAlso maquiladorActual IsNot Nothing AndAlso maquiladorActual.ToleranciaVariacionPct > 0 Then
                        Dim desviPct As Decimal = Math.Abs((declarado - teorico) / teorico * 100D)
                        If desviPct > maquiladorActual.ToleranciaVariacionPct Then
                            avisos.Add("'" & row("Codigo").ToString() & "': " & desviPct.ToString("N1") & "% de desviacion contra la receta.")
                        End If
                    End If
                    ' Insumo que es el mismo articulo que el producto recibido
                    If row("InsumoArticuloId") IsNot DBNull.Value AndAlso productoId > 0 AndAlso
                       Convert.ToInt32(row("InsumoArticuloId")) = productoId Then
                        avisos.Add("El insumo '" & row("Codigo").ToString() & "' es el MISMO articulo que el producto recibido. Es valido (sube de costo por el servicio), pero casi siempre significa que falta dar de alta el articulo terminado.")
                    End If
                End If
            Next
        End If
        Dim cantidad As Decimal = modMaquilaUi.ConvertirDecimal(txtCantidadRecibida.Text)
        Dim costoM As Decimal = modMaquilaUi.ConvertirDecimal(txtCostoMaquila.Text)
        Dim maquila As Decimal = cantidad * costoM
        ' IVA is added only to the payable and never to the product cost. The rate is 0 when there
        ' is no processor or it does not charge IVA.
        Dim tasaIva As Decimal = If(maquiladorActual IsNot Nothing AndAlso maquiladorActual.AplicaIva, maquiladorActual.TasaIva, 0D)
        Dim iva As Decimal = Math.Round(maquila * tasaIva, 4)
        Dim totalCosto As Decimal = totalMateriales + maquila
        Dim unitario As Decimal = If(cantidad = 0D, 0D, totalCosto / cantidad)
        lblResumen.Text = "Materiales " & FormatoPos.MonedaConSigno(totalMateriales) & "   +   maquila " & FormatoPos.MonedaConSigno(maquila) & "   =   costo total " & FormatoPos.MonedaConSigno(totalCosto) & vbCrLf & _
                          "Costo unitario del producto: " & FormatoPos.MonedaConSigno(unitario) & "      |      CxP al maquilador: " & FormatoPos.MonedaConSigno(maquila + iva) & If(iva > 0, " (incluye IVA " & FormatoPos.MonedaConSigno(iva) & ")", "")
        lblIva.Text = If(maquiladorActual Is Nothing, "", If(maquiladorActual.AplicaIva,
            "Causa IVA al " & (tasaIva * 100D).ToString("N2") & "%: se suma a la CxP.",
            "Sin IVA: la CxP queda por el importe neto."))
        ' Only the first three warnings are shown. RegistrarClick copies this same text into its
        ' confirmation.
        lblAvisos.Text = If(avisos.Count = 0, "", "Revisa: " & String.Join("  ", avisos.Take(3)))
    End Sub

    ''' <summary>
    ''' Checks and packs the current capture into a ProductoRecibido without touching agregados. It
    ''' returns Nothing after showing a message when there is no product, the quantity is not
    ''' positive, no line declares more than 0, or the product is already staged.
    ''' </summary>
    Private Function CapturaActual() As ProductoRecibido
        ' Commits an open cell edit so the value being typed is included in the lines read below.
        grid.EndEdit()
        If productoId = 0 Then
            MessageBox.Show("Elige el articulo producido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        Dim cantidad As Decimal = modMaquilaUi.ConvertirDecimal(txtCantidadRecibida.Text)
        If cantidad <= 0 Then
            MessageBox.Show("La cantidad recibida debe ser mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        Dim dt As DataTable = CType(grid.DataSource, DataTable)
        Dim consumo As List(Of LineaConsumoMaquilaDTO) = New List(Of LineaConsumoMaquilaDTO)()
        For Each row As DataRow In dt.Rows
            If row.RowState <> DataRowState.Deleted Then
                Dim declarado As Decimal = Convert.ToDecimal(row(ColumnaDeclarado))
                ' Lines with 0 declared are dropped, so a proposed line the user zeroed out is
                ' never sent.
                If declarado > 0 Then
                    ' Unit id 0 is sent as Nothing, which reverses the GetValueOrDefault done when
                    ' the row was added.
                    Dim unidadId As Integer = Convert.ToInt32(row("UnidadId"))
                    consumo.Add(New LineaConsumoMaquilaDTO() With {
                        .InsumoArticuloId = Convert.ToInt32(row("InsumoArticuloId")),
                        .CodigoInsumo = row("Codigo").ToString(),
                        .DescripcionInsumo = row("Insumo").ToString(),
                        .UnidadId = If(unidadId > 0, unidadId, CType(Nothing, Integer?)),
                        .CantidadTeorica = Convert.ToDecimal(row("Teorico")),
                        .CantidadDeclarada = declarado,
                        .CostoUnitario = Convert.ToDecimal(row("Costo")),
                        .EnvioDetalleId = Convert.ToInt32(row("EnvioDetalleId")),
                        .EnvioId = Convert.ToInt32(row("EnvioId"))})
                End If
            End If
        Next
        If consumo.Count = 0 Then
            MessageBox.Show("Captura lo que el maquilador declaro haber consumido." & vbCrLf & vbCrLf & "Usa 'Jalar de lo enviado' para tomarlo de los envios al maquilador, o 'Proponer consumo por receta' si el articulo tiene receta, y ajusta los renglones.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        If agregados.Any(Function(a) a.ArticuloId = productoId) Then
            MessageBox.Show("Ese producto ya esta en la recepcion. Quitalo de la lista o suma la cantidad en un solo renglon.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        ' The description is copied from lblProducto. The cost is the per-unit fee currently in
        ' the box, frozen into the staged product.
        Dim r = New ProductoRecibido() With {.ArticuloId = productoId, .Codigo = txtCodigoProducto.Text.Trim(), .Descripcion = lblProducto.Text, .Cantidad = cantidad, .Costo = modMaquilaUi.ConvertirDecimal(txtCostoMaquila.Text)}
        r.Materiales = consumo.Sum(Function(c) c.CantidadDeclarada * c.CostoUnitario)
        r.Consumo = consumo
        Return r
    End Function

    Private Sub AgregarProducto()
        If maquiladorActual Is Nothing Then
            MessageBox.Show("Selecciona el maquilador.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim r = CapturaActual()
        If r Is Nothing Then Return
        ' Once staged, the product leaves the form. LimpiarProducto clears the capture and
        ' rebuilds the grid but keeps the processor, the observations and agregados.
        agregados.Add(r)
        LimpiarProducto()
        RefrescarAgregados()
        txtCodigoProducto.Focus()
    End Sub

    Private Sub QuitarProducto()
        If gridProductos.CurrentRow Is Nothing Then Return
        Dim idx As Integer = gridProductos.CurrentRow.Index
        ' Works by index because RefrescarAgregados writes one row per staged product in list
        ' order, and sorting is not handled here.
        If idx >= 0 AndAlso idx < agregados.Count Then agregados.RemoveAt(idx)
        RefrescarAgregados()
    End Sub

    Private Sub RefrescarAgregados()
        ' The payable of every staged row uses the current processor's IVA setting, rounded to 4
        ' decimals per product, the same way RegistrarClick totals it.
        Dim tasaIva As Decimal = If(maquiladorActual IsNot Nothing AndAlso maquiladorActual.AplicaIva, maquiladorActual.TasaIva, 0D)
        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Producto", GetType(String))
        dt.Columns.Add("Cantidad", GetType(Decimal))
        dt.Columns.Add("Costo", GetType(Decimal))
        dt.Columns.Add("Maquila", GetType(Decimal))
        dt.Columns.Add("Materiales", GetType(Decimal))
        dt.Columns.Add("CxP", GetType(Decimal))
        For Each a As ProductoRecibido In agregados
            Dim maquila As Decimal = a.Cantidad * a.Costo
            dt.Rows.Add(a.Codigo, a.Descripcion, a.Cantidad, a.Costo, maquila, a.Materiales, maquila + Math.Round(maquila * tasaIva, 4))
        Next
        gridProductos.DataSource = dt
        modMaquilaUi.Encabezado(gridProductos, "Costo", "Maquila por unidad")
        modMaquilaUi.Encabezado(gridProductos, "Maquila", "Total de maquila")
        modMaquilaUi.Encabezado(gridProductos, "CxP", "CxP (con IVA)")
        modMaquilaUi.FormatoNumerico(gridProductos, "Cantidad", "Costo", "Maquila", "Materiales", "CxP")
        Recalcular()
    End Sub

    ''' <summary>
    ''' Posts the receipt. It validates the processor and the destination warehouse, gathers the
    ''' staged products plus the current capture, and asks for confirmation with the payable total
    ''' and the warnings. It then makes one API call carrying every product and all consumption
    ''' lines, shows the result and clears the form on success.
    ''' </summary>
    Private Sub RegistrarClick(ByVal sender As Object, ByVal e As EventArgs)
        grid.EndEdit()
        If maquiladorActual Is Nothing Then
            MessageBox.Show("Selecciona el maquilador.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim almacenDestino As Integer? = modMaquilaUi.ValorCombo(cboAlmacenPt)
        If Not almacenDestino.HasValue Then
            MessageBox.Show("Selecciona el almacen donde entra el producto terminado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Lista de productos a recibir: los ya agregados y, si hay algo capturado
        ' (o no hay ninguno agregado), tambien el producto actual.
        Dim productos As List(Of ProductoRecibido) = New List(Of ProductoRecibido)(agregados)
        Dim actual As ProductoRecibido = Nothing
        ' The current capture is included when it has a product or a quantity, or when nothing is
        ' staged. In that last case CapturaActual's messages explain what is missing.
        If productoId > 0 OrElse modMaquilaUi.ConvertirDecimal(txtCantidadRecibida.Text) > 0 OrElse productos.Count = 0 Then
            actual = CapturaActual()
            If actual Is Nothing Then Return
            productos.Add(actual)
        End If
        Dim tasaIva As Decimal = If(maquiladorActual.AplicaIva, maquiladorActual.TasaIva, 0D)
        ' Fee plus IVA, rounded per product. Example: products with fees 250 and 100 at 0.16 give
        ' 350 + 40 + 16 = 406.
        Dim totalCxp As Decimal = productos.Sum(Function(p) p.Cantidad * p.Costo) +
            productos.Sum(Function(p) Math.Round(p.Cantidad * p.Costo * tasaIva, 4))
        Dim resumenProductos As String = If(productos.Count = 1,
            FormatoPos.Cantidad(productos(0).Cantidad) & " de " & productos(0).Descripcion,
            productos.Count & " productos: " & String.Join(", ", productos.Take(4).Select(Function(p) FormatoPos.Cantidad(p.Cantidad) & " " & p.Codigo)) & If(productos.Count > 4, "...", ""))
        Dim mensaje As String = "Vas a registrar la recepcion de " & resumenProductos & vbCrLf & _
            "Maquilador: " & maquiladorActual.ProveedorNombre & vbCrLf & _
            "Se descontaran " & productos.Sum(Function(p) p.Consumo.Count).ToString() & " insumo(s) de su almacen de maquila." & vbCrLf & _
            If(productos.Count > 1, "Es UN solo movimiento con una CxP por " & FormatoPos.MonedaConSigno(totalCxp) & "." & vbCrLf & vbCrLf, "Se le generara una CxP por " & FormatoPos.MonedaConSigno(totalCxp) & "." & vbCrLf & vbCrLf) & _
            If(lblAvisos.Text = "", "", lblAvisos.Text & vbCrLf & vbCrLf) & _
            "Confirmas?"
        ' The default button is No, so pressing Enter does not post.
        If MessageBox.Show(mensaje, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' Si el registro se rechaza, la lista queda como esta y no se pierde nada.
        Dim registradas As List(Of Long) = New List(Of Long)()
        Dim resultado As ResultadoRecepcionMaquilaDTO = Nothing
        Dim aviso As String = ""
        Try
            ' Una sola recepcion con todos los productos
            Dim prods As List(Of ProductoRecepcionMaquilaDTO) = New List(Of ProductoRecepcionMaquilaDTO)()
            Dim totalConsumo As List(Of LineaConsumoMaquilaDTO) = New List(Of LineaConsumoMaquilaDTO)()
            For Each p As ProductoRecibido In productos
                prods.Add(New ProductoRecepcionMaquilaDTO() With {
                    .ArticuloId = p.ArticuloId, .Cantidad = p.Cantidad, .CostoMaquilaUnitario = p.Costo})
                For Each l As LineaConsumoMaquilaDTO In p.Consumo
                    ' Each consumption line is tagged with the product it belongs to, because all
                    ' lines go to the server in one flat list.
                    l.ProductoArticuloId = p.ArticuloId
                    totalConsumo.Add(l)
                Next
            Next
            resultado = ClienteApi.RegistrarRecepcionMaquilaVarios(
                maquiladorActual.Id, almacenDestino.Value, prods, totalConsumo,
                Sesion.UsuarioActualID, txtObservaciones.Text.Trim(), Nothing)
            registradas.Add(resultado.RecepcionId)
            ' Staged and current data are cleared only after the call returns, so on an exception
            ' the user can correct the input and retry.
            agregados.Clear()
            actual = Nothing
            LimpiarProducto()
        Catch ex As Exception
            aviso = ex.Message
        End Try
        ' Runs whether or not the call succeeded, so the staged grid and the totals always match
        ' agregados.
        RefrescarAgregados()
        If registradas.Count = 1 AndAlso aviso = "" Then
            Dim docEntradaId As Long = resultado.DocumentoEntradaId
            ' A ticket is attempted only when the server returned an entry document. The returned
            ' text is appended to the success message.
            Dim ticket As String = If(docEntradaId > 0, TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(docEntradaId, Nothing, False)), "")
            Dim recepcionId As Integer = resultado.RecepcionId
            AvisoDocumentoGuardado.Mostrar(Me, "Recepcion #" & resultado.RecepcionId & " registrada." & vbCrLf & vbCrLf &
                "Materiales: " & FormatoPos.MonedaConSigno(resultado.CostoMateriales) & vbCrLf &
                "Maquila: " & FormatoPos.MonedaConSigno(resultado.ImporteMaquila) & vbCrLf &
                "Costo unitario del producto: " & FormatoPos.MonedaConSigno(resultado.CostoUnitarioPt) & vbCrLf &
                If(resultado.DocumentoCxpId > 0, "CxP generada: documento " & resultado.DocumentoCxpId, "Sin CxP (el servicio quedo en cero)") &
                ticket,
                Me.Text, If(ticket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), Function() ClienteApi.PdfRecepcionMaquila(recepcionId), "recepcion-maquila-" & recepcionId & ".pdf")
        ElseIf registradas.Count > 0 Then
            Try
                FormatosImpresosForm.ImprimirPdf(ClienteApi.PdfRecepcionesMaquila(registradas), "recepcion-maquila.pdf")
            Catch exPdf As Exception
                MessageBox.Show("Las recepciones quedaron, pero no se pudo armar la hoja: " & exPdf.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        If aviso <> "" Then
            MessageBox.Show("No se registro nada: " & aviso & vbCrLf & vbCrLf & "La lista sigue como la capturaste: corrige y vuelve a registrar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' After success everything is reset, including the observations. After a failure the
            ' form is left as it is.
            LimpiarTodo()
        End If
    End Sub

    ''' <summary>
    ''' Clears the product being captured, the input row and the consumption grid, and resets the
    ''' fee to the processor's default or 0. Staged products and the observations are not affected.
    ''' </summary>
    Private Sub LimpiarProducto()
        productoId = 0
        insumoSeleccionadoId = 0
        txtCodigoProducto.Clear()
        lblProducto.Text = ""
        txtCantidadRecibida.Clear()
        txtCodigoInsumo.Clear()
        txtCantidadInsumo.Clear()
        lblInsumo.Text = ""
        txtCostoMaquila.Text = If(maquiladorActual Is Nothing, FormatoPos.Moneda(0D), FormatoPos.Moneda(maquiladorActual.CostoMaquilaDefault))
        ' Rebuilding the grid also runs Recalcular, so the totals and warnings reflect the empty
        ' capture.
        InicializarGrid()
    End Sub

    ''' <summary>
    ''' Full reset: drops the staged products and the observations, clears the capture, and rebuilds
    ''' the staged grid.
    ''' </summary>
    Private Sub LimpiarTodo()
        agregados.Clear()
        txtObservaciones.Clear()
        LimpiarProducto()
        RefrescarAgregados()
    End Sub

End Class
