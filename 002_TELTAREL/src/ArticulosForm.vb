''' <summary>
''' Panel de articulos: a la izquierda la busqueda (activos e inactivos), a la derecha la ficha del articulo
''' elegido para darlo de alta o cambiarlo (GET /api/articulos/{id}/detalle, POST /api/articulos/guardar),
''' con sus fichas: presentaciones, existencias, minimos y maximos, ubicaciones, precios por sucursal, proveedores y componentes de un paquete. articuloId: abre ya sobre ese articulo.
''' </summary>
Public Class ArticulosForm
    Inherits Form

    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly gridArticulos As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtId As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtDescripcion As New TextBox
    Private ReadOnly txtCorto As New TextBox
    Private ReadOnly txtBarras As New TextBox
    Private ReadOnly cboLinea As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboUnidadBase As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboImpuesto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboTipoProducto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCosto As New TextBox With {.Text = "0"}
    Private ReadOnly txtPrecio As New TextBox With {.Text = "0"}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly chkBascula As New CheckBox With {.Text = "Se vende en bascula"}
    Private ReadOnly chkFraccion As New CheckBox With {.Text = "Permite fracciones", .Checked = True}
    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
    Private ReadOnly btnKit As New Button With {.Text = "Componentes del paquete..."}
    Private ReadOnly panelFichas As New FlowLayoutPanel With {.AutoSize = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    ''' <summary>El detalle leido del articulo cargado; lo que la ficha no muestra se guarda como estaba.</summary>
    Private detalle As DataRow

    ''' <summary>
    ''' Pairs of stored value and label. Limpiar and CargarArticulo fall back to "COMPRA", so that
    ''' entry must stay in the list.
    ''' </summary>
    Private Shared ReadOnly TiposProducto As (String, String)() = {("COMPRA", "Compra"), ("FABRICACION", "Fabricacion"), ("KIT", "Paquete (kit)"),
        ("SERVICIO", "Servicio"), ("NO_INVENTARIABLE", "No inventariable"), ("REFACCION", "Refaccion")}

    Public Sub New(articuloId As Integer?)
        Text = "Articulos"
        Width = 1100
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        ' Order matters: controls are built first, then the combos get their data sources, and
        ' only then can Limpiar or CargarArticulo set SelectedValue on them.
        Construir()
        CargarCombos()
        Buscar()
        If articuloId.HasValue Then CargarArticulo(articuloId.Value) Else Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Buscar", 16, 20, txtBuscar, 300)
        gridArticulos.SetBounds(16, 52, 440, 530)
        gridArticulos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.Add(gridArticulos)
        ' The detail fields stack in one column starting at x=480, each placed 34 pixels below the
        ' one before.
        Dim x = 480, y = 20
        ' Casting the first element to Control types the tuple array, so text boxes and combo
        ' boxes share one loop.
        For Each par In {("Id", CType(txtId, Control), 100), ("Codigo", txtCodigo, 200), ("Descripcion", txtDescripcion, 420),
                         ("Nombre corto", txtCorto, 240), ("Codigo de barras", txtBarras, 240), ("Familia (linea)", cboLinea, 300),
                         ("Unidad base", cboUnidadBase, 240), ("Impuesto", cboImpuesto, 240), ("Tipo de producto", cboTipoProducto, 240),
                         ("Costo", txtCosto, 120), ("Precio al menudeo", txtPrecio, 120)}
            UiHelpers.AgregarCampo(Me, par.Item1, x, y, par.Item2, par.Item3, anchoLabel:=130)
            y += 34
        Next
        chkActivo.SetBounds(x + 135, y, 90, 24)
        chkBascula.SetBounds(x + 230, y, 170, 24)
        chkFraccion.SetBounds(x + 405, y, 170, 24)
        y += 36
        btnNuevo.SetBounds(x, y, 100, 34)
        btnGuardar.SetBounds(x + 110, y, 120, 34)
        btnKit.SetBounds(x + 240, y, 240, 34)
        panelFichas.SetBounds(x, y + 42, 590, 80)
        ' The CType on the first lambda fixes the array's element type, so every later lambda is
        ' read as the same constructor delegate.
        For Each entrada In {("Presentaciones...", CType(Function(i, c, d) New ArticuloPresentacionesForm(i, c, d), Func(Of Integer, String, String, Form))),
                           ("Existencias...", Function(i, c, d) New ArticuloExistenciaAlmacenForm(i, c, d)),
                           ("Minimos y maximos...", Function(i, c, d) New ArticuloLimitesInventarioForm(i, c, d)),
                           ("Ubicaciones...", Function(i, c, d) New ArticuloUbicacionSucursalForm(i, c, d)),
                           ("Precios...", Function(i, c, d) New ArticuloPreciosRangoForm(i, c, d)),
                           ("Precios por sucursal...", Function(i, c, d) New ArticuloPreciosSucursalForm(i, c, d)),
                           ("Proveedores...", Function(i, c, d) New ArticuloProveedoresForm(i, c, d))}
            ' Each button captures its own constructor, and clicking it goes through AbrirFicha,
            ' which checks that an article is loaded.
            Dim crear = entrada.Item2
            Dim b As New Button With {.Text = entrada.Item1, .AutoSize = True, .Height = 32}
            AddHandler b.Click, Sub() AbrirFicha(crear)
            panelFichas.Controls.Add(b)
        Next
        lblEstado.SetBounds(x, y + 128, 580, 60)
        Controls.AddRange({chkActivo, chkBascula, chkFraccion, btnNuevo, btnGuardar, btnKit, panelFichas, lblEstado})
        ' Only codigo and descripcion stay visible. Codigo is 120 pixels wide and every other
        ' column gets 290, hidden ones included.
        AddHandler gridArticulos.DataBindingComplete, Sub()
                                                          For Each c As DataGridViewColumn In gridArticulos.Columns
                                                              c.Visible = c.Name = "codigo" OrElse c.Name = "descripcion"
                                                              c.Width = If(c.Name = "codigo", 120, 290)
                                                          Next
                                                      End Sub
        ' Enter runs the search, and SuppressKeyPress keeps the key from reaching the text box.
        AddHandler txtBuscar.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
        ' A row index below zero is the header row, so double-clicking a header loads nothing.
        AddHandler gridArticulos.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then CargarArticulo(Convert.ToInt32(gridArticulos.Rows(e.RowIndex).Cells("id").Value))
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        ' The kit screen opens through the same path, so it also requires a loaded article.
        AddHandler btnKit.Click, Sub() AbrirFicha(Function(i, c, d) New ArticuloKitForm(i, c, d))
    End Sub

    Private Sub CargarCombos()
        ' Line and tax get a leading "(ninguno)" row with id 0. The base unit gets none because
        ' Guardar requires one.
        Enlazar(cboLinea, ClienteApi.ObtenerCatalogoGenerico("cat_lineas_articulo", True), "descripcion", True)
        Enlazar(cboUnidadBase, ClienteApi.ObtenerCatalogoGenerico("cat_unidades_medida", True), "descripcion", False)
        Enlazar(cboImpuesto, ClienteApi.ObtenerCatalogoGenerico("cat_impuestos", True), "nombre", True)
        Dim tipos As New DataTable()
        tipos.Columns.Add("id", GetType(String))
        tipos.Columns.Add("nombre", GetType(String))
        For Each t In TiposProducto
            tipos.Rows.Add(t.Item1, t.Item2)
        Next
        cboTipoProducto.DisplayMember = "nombre"
        cboTipoProducto.ValueMember = "id"
        cboTipoProducto.DataSource = tipos
    End Sub

    ''' <summary>Enlaza el catalogo por id y la columna dada; conNinguno agrega "(ninguno)" al inicio.</summary>
    Private Shared Sub Enlazar(cbo As ComboBox, tabla As DataTable, columna As String, conNinguno As Boolean)
        ' The catalog is copied into a fresh id/nombre table, so every combo binds the same way
        ' whatever columns the catalog has.
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        If conNinguno Then dt.Rows.Add(0, "(ninguno)")
        For Each r As DataRow In tabla.Rows
            ' If the display column is missing or null, the row's codigo is shown instead.
            dt.Rows.Add(Convert.ToInt32(r("id")), Convert.ToString(If(tabla.Columns.Contains(columna) AndAlso Not IsDBNull(r(columna)), r(columna), r("codigo"))))
        Next
        cbo.DisplayMember = "nombre"
        cbo.ValueMember = "id"
        cbo.DataSource = dt
    End Sub

    Private Sub Buscar()
        Try
            ' A failed search leaves the previous results in the grid and only reports the error.
            gridArticulos.DataSource = ClienteApi.BuscarArticulos(txtBuscar.Text.Trim(), Nothing, True, False)
        Catch ex As Exception
            lblEstado.Text = "No se pudo buscar: " & ex.Message
        End Try
    End Sub

    ''' <summary>Verdadero mientras no hay un articulo cargado en la ficha (solo el catalogo).</summary>
    Public Function EsCatalogo() As Boolean
        Return detalle Is Nothing
    End Function

    ''' <summary>Deja la ficha vacia para dar de alta un articulo.</summary>
    Public Sub Limpiar()
        ' Clearing detalle marks the form as new, so Guardar sends Id 0 and validates the price.
        detalle = Nothing
        For Each t In {txtId, txtCodigo, txtDescripcion, txtCorto, txtBarras}
            t.Clear()
        Next
        txtCosto.Text = "0" : txtPrecio.Text = "0"
        ' Index 0 is "(ninguno)" for line and tax, but for the base unit it is the first real
        ' unit.
        If cboLinea.Items.Count > 0 Then cboLinea.SelectedIndex = 0
        If cboUnidadBase.Items.Count > 0 Then cboUnidadBase.SelectedIndex = 0
        If cboImpuesto.Items.Count > 0 Then cboImpuesto.SelectedIndex = 0
        cboTipoProducto.SelectedValue = "COMPRA"
        chkActivo.Checked = True : chkBascula.Checked = False : chkFraccion.Checked = True
        ' The price can be entered only for a new article; CargarArticulo disables it for existing
        ' ones.
        txtPrecio.Enabled = True
        lblEstado.Text = "Articulo nuevo."
        txtCodigo.Focus()
    End Sub

    Public Sub CargarArticulo(articuloId As Integer)
        Dim dt = ClienteApi.ObtenerArticuloDetalle(articuloId)
        ' If the article is gone, the message shows and the form keeps whatever it held before,
        ' including the previous detalle.
        If dt.Rows.Count = 0 Then
            MessageBox.Show("El articulo ya no existe.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' The first row is kept whole, so Guardar can send back the fields this form does not
        ' show.
        detalle = dt.Rows(0)
        txtId.Text = articuloId.ToString()
        txtCodigo.Text = Texto("codigo") : txtDescripcion.Text = Texto("descripcion")
        txtCorto.Text = Texto("nombre_corto") : txtBarras.Text = Texto("codigo_barras")
        ' A null line id selects the 0 "(ninguno)" row.
        cboLinea.SelectedValue = If(Entero("linea_id"), 0)
        ' The base unit has no 0 row, so a null unit leaves the current selection unchanged.
        If Entero("unidad_base_id").HasValue Then cboUnidadBase.SelectedValue = Entero("unidad_base_id").Value
        cboImpuesto.SelectedValue = If(Entero("impuesto_id"), 0)
        ' An empty product type falls back to COMPRA.
        cboTipoProducto.SelectedValue = If(Texto("tipo_producto") = "", "COMPRA", Texto("tipo_producto"))
        txtCosto.Text = Numero("costo_ultimo").ToString("0.####")
        ' The price box is emptied and locked. Because Guardar parses the price only for new
        ' articles, an existing one is sent with Precio1 = 0.
        txtPrecio.Text = ""
        txtPrecio.Enabled = False
        ' The flags compare against the exact text "Si"; any other value, including an empty one,
        ' unchecks the box.
        chkActivo.Checked = Texto("activo") = "Si" : chkBascula.Checked = Texto("usa_bascula") = "Si" : chkFraccion.Checked = Texto("permite_fraccion") = "Si"
        lblEstado.Text = Texto("codigo") & ": " & If(chkActivo.Checked, "activo", "inactivo") & ". El precio se cambia en sus listas de precios."
    End Sub

    Private Function Texto(col As String) As String
        ' Returns "" when no article is loaded, the column is absent or the value is DBNull, so
        ' the helpers below never see null.
        If detalle Is Nothing OrElse Not detalle.Table.Columns.Contains(col) OrElse IsDBNull(detalle(col)) Then Return ""
        Return Convert.ToString(detalle(col))
    End Function

    Private Function Entero(col As String) As Integer?
        Dim t = Texto(col)
        ' An empty text gives Nothing, and otherwise the text converts to an integer, so "12"
        ' gives 12.
        Return If(t = "", CType(Nothing, Integer?), CInt(t))
    End Function

    Private Function Numero(col As String) As Decimal
        Dim t = Texto(col)
        ' Only the emptiness check uses the text. The number is converted from the raw field, so 0
        ' is returned only for missing or null values.
        Return If(t = "", 0D, Convert.ToDecimal(detalle(col)))
    End Function

    Private Shared Function Elegido(cbo As ComboBox) As Integer?
        Dim v = modMaquilaUi.ValorCombo(cbo)
        ' Zero and negative values become Nothing, which turns the "(ninguno)" row into a null id.
        Return If(v.HasValue AndAlso v.Value > 0, v, Nothing)
    End Function

    Private Sub Guardar()
        If String.IsNullOrWhiteSpace(txtDescripcion.Text) Then
            MessageBox.Show("Escribe la descripcion del articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDescripcion.Focus() : Return
        End If
        If Not Elegido(cboUnidadBase).HasValue Then
            MessageBox.Show("Elige la unidad base del articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim costo, precio As Decimal
        ' The cost is always checked, but the price only when the article is new, matching the
        ' price box being locked for loaded articles.
        If Not Decimal.TryParse(txtCosto.Text.Trim(), costo) OrElse costo < 0D OrElse
           (detalle Is Nothing AndAlso (Not Decimal.TryParse(txtPrecio.Text.Trim(), precio) OrElse precio < 0D)) Then
            MessageBox.Show("El costo y el precio deben ser numeros no negativos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Id 0 asks for a new article. FactorConversion starts at 1 and is overwritten below for
        ' existing ones.
        Dim dto As New ArticuloGuardarDTO With {
            .Id = If(detalle Is Nothing, 0, CInt(txtId.Text)), .EmpresaId = Sesion.EmpresaActivaId,
            .Codigo = txtCodigo.Text.Trim(), .Descripcion = txtDescripcion.Text.Trim(),
            .NombreCorto = If(txtCorto.Text.Trim() = "", Nothing, txtCorto.Text.Trim()),
            .CodigoBarras = If(txtBarras.Text.Trim() = "", Nothing, txtBarras.Text.Trim()),
            .LineaId = Elegido(cboLinea), .UnidadBaseId = Elegido(cboUnidadBase), .ImpuestoId = Elegido(cboImpuesto),
            .TipoProducto = CStr(cboTipoProducto.SelectedValue), .CostoUltimo = costo, .Precio1 = precio,
            .Activo = chkActivo.Checked, .UsaBascula = chkBascula.Checked, .PermiteFraccion = chkFraccion.Checked, .FactorConversion = 1D}
        If detalle IsNot Nothing Then
            ' Lo que la ficha no muestra se guarda como estaba.
            dto.GrupoId = Entero("grupo_id") : dto.MarcaId = Entero("marca_id") : dto.ProveedorId = Entero("proveedor_principal_id")
            ' A stored factor of 0 or null is sent as 1.
            dto.UnidadAlternaId = Entero("unidad_alterna_id") : dto.FactorConversion = If(Numero("factor_conversion") = 0D, 1D, Numero("factor_conversion"))
            dto.MonedaVentaId = Entero("moneda_venta_id") : dto.MonedaCompraId = Entero("moneda_compra_id")
            dto.Impuesto2Id = Entero("impuesto2_id") : dto.Impuesto3Id = Entero("impuesto3_id")
            dto.Impuesto4Id = Entero("impuesto4_id") : dto.Impuesto5Id = Entero("impuesto5_id")
            dto.CostoPromedio = Numero("costo_promedio")
            dto.AltoCm = Numero("alto_cm") : dto.AnchoCm = Numero("ancho_cm") : dto.FondoCm = Numero("fondo_cm") : dto.Peso = Numero("peso")
            dto.ControlaSerie = Texto("serie") = "Si" : dto.ControlaLote = Texto("lote") = "Si" : dto.TieneVidaUtil = Texto("vidautil") = "Si"
            ' An empty shelf-life value stays null instead of becoming 0, as Numero would return.
            dto.VidaUtilValor = If(Texto("vida_util_valor") = "", CType(Nothing, Decimal?), Numero("vida_util_valor"))
            dto.VidaUtilUnidad = Texto("vida_util_unidad")
            dto.PermiteExistenciaNegativa = Texto("permite_negativo") = "Si" : dto.ProducirAlVender = Texto("producir_al_vender") = "Si"
            dto.VentaMinima = Numero("venta_minima") : dto.VentaMinimaImporte = Numero("venta_minima_importe")
            dto.ClaveProdServSat = Texto("clave_prod_serv_sat") : dto.ClaveUnidadSat = Texto("clave_unidad_sat")
            dto.ClaveUnidadSatSecundaria = Texto("clave_unidad_sat_secundaria") : dto.IvaExento = Texto("iva_exento") = "Si"
            dto.ObjetoImpuesto = Texto("objeto_impuesto") : dto.FraccionArancelaria = Texto("fraccion_arancelaria")
            dto.PaisOrigen = Texto("pais_origen") : dto.DescripcionPaisOrigen = Texto("descripcion_pais_origen")
            dto.EsImportado = Texto("es_importado") = "Si" : dto.PorcentajeDta = Numero("porcentaje_dta")
            dto.MaterialPeligroso = Texto("material_peligroso") = "Si"
        End If
        Try
            Dim id = ClienteApi.GuardarArticulo(dto)
            ' Reloading by the returned id refreshes detalle and the fields with what the server
            ' saved, new Id included.
            CargarArticulo(id)
            Buscar()
            ' This status is set last because CargarArticulo writes its own status, which would
            ' otherwise replace it.
            lblEstado.Text = "Guardado: " & txtCodigo.Text & " (id " & id & ")."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function ArticuloCargado() As Boolean
        If detalle IsNot Nothing Then Return True
        MessageBox.Show("Guarda o elige primero el articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>Abre una ficha del articulo cargado (existencias, limites, ubicaciones, precios, proveedores, componentes).</summary>
    Private Sub AbrirFicha(crear As Func(Of Integer, String, String, Form))
        If Not ArticuloCargado() Then Return
        ' Using disposes the child form once its modal dialog closes. txtId is filled whenever
        ' detalle is set, so CInt has a value here.
        Using f = crear(CInt(txtId.Text), txtCodigo.Text, txtDescripcion.Text)
            f.ShowDialog(Me)
        End Using
    End Sub
End Class
