''' <summary>
''' Captura de un documento de compra del tipo que se le da: pedido a proveedor (CN0101), orden de
''' entrada (CE0102), aplicacion de una orden de entrada (CS0103) o compra (CE0104). Se elige el
''' proveedor y el almacen, se agregan articulos por su codigo con cantidad y costo, y Guardar lo
''' registra con POST /api/documentos/compra (el servidor mueve existencias y saldo segun el tipo).
''' Los renglones de un pedido (o de una orden, en la aplicacion) se jalan ligados a su documento.
''' CompraForm y CompraTactilForm son esta misma captura.
''' </summary>
Public Class DocumentoCompraForm
    Inherits Form

    ''' <summary>
    ''' Normalized in the constructor. It sets the window title, decides whether the pull button
    ''' shows and what it pulls, and decides whether Guardar runs the cost-variation check. It is
    ''' also sent as TipoDocumentoCodigo.
    ''' </summary>
    Protected ReadOnly tipoCodigo As String
    Private ReadOnly cboProveedor As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Protected ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The check box is the switch for a due date: left unticked, Guardar sends FechaVencimiento as
    ''' Nothing, and ticked it sends only the date part.
    ''' </summary>
    Private ReadOnly dtpVence As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    ''' <summary>
    ''' Picks which cost a new row takes, Base when ticked and Neto otherwise, both for suggested
    ''' costs and for pulled lines. Guardar sends it in the header and on every line. Rows already
    ''' in the table are not repriced when it changes.
    ''' </summary>
    Protected ReadOnly chkSinImpuestos As New CheckBox With {.Text = "Costos sin impuestos", .AutoSize = True}
    Private ReadOnly txtObservaciones As New TextBox
    Protected ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtCantidad As New TextBox With {.Text = "1", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    ''' <summary>
    ''' Backs the grid. DetalleReferenciaId holds a value only on rows pulled by TraerPedido, and
    ''' UnidadId is DBNull when the row uses the base unit.
    ''' </summary>
    Protected ReadOnly tabla As New DataTable
    Private ReadOnly lblTotal As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 12.0!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    Protected ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 160, .Height = 44}
    Private ReadOnly btnJalar As New Button With {.Width = 170, .Height = 28}
    ''' <summary>
    ''' When False, the Costo and Importe columns are hidden and the footer shows a row count
    ''' instead of a money total.
    ''' </summary>
    Private ReadOnly verCostos As Boolean
    Private ReadOnly cajaSesionId As Long?
    ''' <summary>
    ''' Set by CargarParaModificar and sent as ModificarDocumentoId so the server saves over that
    ''' document. It is cleared after each successful save.
    ''' </summary>
    Private modificarId As Long?
    ''' <summary>
    ''' The id of the referenced pedido or entry order, set by TraerPedido or CargarParaModificar
    ''' and sent as DocumentoReferenciaId. It is cleared after each successful save.
    ''' </summary>
    Private pedido As Long?

    Public Sub New(tipoCodigo As String)
        ' No cash session, no preselected warehouse, costs visible.
        Me.New(tipoCodigo, Nothing, Nothing, True)
    End Sub

    ''' <param name="cajaSesionId">El turno de caja al que se liga la compra (Nothing: a ninguno).</param>
    ''' <param name="verCostos">False oculta costos e importes (la compra toma el ultimo costo).</param>
    Protected Sub New(tipoCodigo As String, cajaSesionId As Long?, almacenId As Integer?, verCostos As Boolean)
        ' A blank type falls back to a purchase (CE0104). Trimming and upper-casing make " ce0102
        ' " match the literal codes used throughout the class.
        Me.tipoCodigo = If(String.IsNullOrWhiteSpace(tipoCodigo), "CE0104", tipoCodigo.Trim().ToUpperInvariant())
        Me.cajaSesionId = cajaSesionId
        Me.verCostos = verCostos
        Text = NombreTipo(Me.tipoCodigo)
        Width = 1150
        Height = 720
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True

        Dim cab As New GroupBox With {.Text = Text, .Left = 16, .Top = 8, .Width = ClientSize.Width - 32, .Height = 132}
        cab.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(cab, "Proveedor", 14, 26, cboProveedor, 360, 24, 90)
        UiHelpers.AgregarCampo(cab, "Almacen", 500, 26, cboAlmacen, 260, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(cab, "Vence", 14, 60, dtpVence, 150, 24, 90)
        chkSinImpuestos.Location = New Point(280, 62)
        UiHelpers.AgregarCampo(cab, "Notas", 500, 60, txtObservaciones, 400, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(cab, "Codigo", 14, 96, txtCodigo, 220, 24, 90)
        UiHelpers.AgregarCampo(cab, "Cantidad", 340, 96, txtCantidad, 80, 24, UiHelpers.AnchoLabelCompacto)
        Dim btnAgregar As New Button With {.Text = "Agregar", .Left = 500, .Top = 94, .Width = 90, .Height = 28}
        ' A pedido (CN0101) is the start of the chain and has nothing to pull from, so the button
        ' is hidden for it.
        btnJalar.Text = If(Me.tipoCodigo = "CS0103", "Jalar orden de entrada", "Jalar pedido")
        btnJalar.Location = New Point(cab.Width - btnJalar.Width - 14, 94)
        btnJalar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnJalar.Visible = Me.tipoCodigo <> "CN0101"
        cab.Controls.AddRange({chkSinImpuestos, btnAgregar, btnJalar})

        ' Column order matters: every tabla.Rows.Add call below passes its values by position in
        ' exactly this order.
        tabla.Columns.Add("ArticuloId", GetType(Integer))
        tabla.Columns.Add("UnidadId", GetType(Integer))
        tabla.Columns.Add("DetalleReferenciaId", GetType(Long))
        tabla.Columns.Add("Codigo", GetType(String))
        tabla.Columns.Add("Descripcion", GetType(String))
        tabla.Columns.Add("Unidad", GetType(String))
        tabla.Columns.Add("Cantidad", GetType(Decimal))
        tabla.Columns.Add("Costo", GetType(Decimal))
        tabla.Columns.Add("Importe", GetType(Decimal))
        grid.DataSource = tabla
        ' The grid spans from y=148 down to 64 px above the bottom, leaving the footer strip for
        ' the buttons and labels.
        grid.SetBounds(16, 148, ClientSize.Width - 32, ClientSize.Height - 148 - 64)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnQuitar As New Button With {.Text = "Quitar renglon", .Width = 130, .Height = 32}
        btnQuitar.Location = New Point(16, ClientSize.Height - 52)
        ' The status label stops 500 px short of the right edge, where lblTotal and btnGuardar
        ' sit.
        lblEstado.SetBounds(156, ClientSize.Height - 54, ClientSize.Width - 156 - 500, 44)
        lblTotal.SetBounds(ClientSize.Width - 16 - btnGuardar.Width - 8 - 220, ClientSize.Height - 52, 220, 36)
        btnGuardar.Location = New Point(ClientSize.Width - 16 - btnGuardar.Width, ClientSize.Height - 56)
        btnGuardar.BackColor = Color.FromArgb(39, 174, 96)
        btnGuardar.ForeColor = Color.White
        For Each c As Control In {btnQuitar, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        lblEstado.Anchor = lblEstado.Anchor Or AnchorStyles.Right
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({cab, grid, btnQuitar, lblEstado, lblTotal, btnGuardar})

        ' Grid columns are generated from the table only once binding completes, so hiding and
        ' formatting columns has to wait for this event.
        AddHandler grid.DataBindingComplete, Sub() AcomodarColumnas()
        ' Recomputes every Importe and the total after the user edits Cantidad or Costo in a cell.
        AddHandler grid.CellEndEdit, Sub() ActualizarTotal()
        AddHandler txtCodigo.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Consumes the Enter key so a scanner's trailing
                                              ' Enter only adds the item.
                                              e.SuppressKeyPress = True
                                              AgregarPorCodigo()
                                          End If
                                      End Sub
        AddHandler btnAgregar.Click, Sub() AgregarPorCodigo()
        AddHandler btnQuitar.Click, Sub() QuitarRenglon()
        AddHandler btnJalar.Click, Sub() ElegirDocumentoAJalar()
        AddHandler btnGuardar.Click, AddressOf Guardar

        ' The combos are filled before the SelectedIndexChanged handler is attached, so loading
        ' the data source sends no capture-mode request. Later changes, including ElegirProveedor,
        ' do fire it.
        CargarCombos(almacenId)
        AddHandler cboProveedor.SelectedIndexChanged, Sub() ModoDelProveedor()
        TemaVisual.AplicarTema(Me)
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Unknown codes still get a readable title that includes the raw code.
    ''' </summary>
    Private Shared Function NombreTipo(codigo As String) As String
        Select Case codigo
            Case "CN0101" : Return "Pedido a proveedor"
            Case "CE0102" : Return "Orden de entrada"
            Case "CS0103" : Return "Aplicacion de orden de entrada"
            Case "CE0104" : Return "Compra"
            Case Else : Return "Documento de compra " & codigo
        End Select
    End Function

    ' Pedido -> orden o compra; orden de entrada -> su aplicacion.
    Private ReadOnly Property TipoAJalar As String
        Get
            ' Entry-order application (CS0103) pulls entry orders (CE0102); every other type pulls
            ' pedidos (CN0101).
            Return If(tipoCodigo = "CS0103", "CE0102", "CN0101")
        End Get
    End Property

    Private Sub CargarCombos(almacenId As Integer?)
        Try
            cboProveedor.DisplayMember = "nombre"
            cboProveedor.ValueMember = "id"
            cboProveedor.DataSource = ClienteApi.ObtenerProveedoresParaCombo()
            ' No supplier is preselected, so ProveedorElegido returns 0 until one is chosen.
            cboProveedor.SelectedIndex = -1
            cboAlmacen.DisplayMember = "nombre"
            cboAlmacen.ValueMember = "id"
            ' Only the warehouses of the session's main branch are offered.
            cboAlmacen.DataSource = ClienteApi.ObtenerAlmacenesCatalogo(Sesion.SucursalPrincipalID, "")
            If almacenId.HasValue Then cboAlmacen.SelectedValue = almacenId.Value
        Catch ex As Exception
            ' On a load failure the form still opens, with the error shown in the status line.
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub AcomodarColumnas()
        For Each oculta In {"ArticuloId", "UnidadId", "DetalleReferenciaId"}
            grid.Columns(oculta).Visible = False
        Next
        For Each soloLectura In {"Codigo", "Descripcion", "Unidad", "Importe"}
            grid.Columns(soloLectura).ReadOnly = True
        Next
        grid.Columns("Descripcion").Width = 380
        For Each n In {"Cantidad", "Costo", "Importe"}
            grid.Columns(n).DefaultCellStyle.Format = "N2"
            grid.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        grid.Columns("Costo").Visible = verCostos
        grid.Columns("Importe").Visible = verCostos
    End Sub

    ''' <summary>
    ''' Changing SelectedValue fires ModoDelProveedor, so the tax-capture box follows the newly
    ''' chosen supplier.
    ''' </summary>
    Protected Sub ElegirProveedor(proveedorId As Integer)
        cboProveedor.SelectedValue = proveedorId
    End Sub

    Private Function ProveedorElegido() As Integer
        ' 0 stands for "no supplier" in every caller.
        If cboProveedor.SelectedIndex < 0 OrElse cboProveedor.SelectedValue Is Nothing Then Return 0
        Return Convert.ToInt32(cboProveedor.SelectedValue)
    End Function

    ' The supplier chosen brings its own capture mode (cat_proveedores.capturar_sin_impuestos) to the box.
    Private Sub ModoDelProveedor()
        If ProveedorElegido() = 0 Then Return
        Try
            ' Runs one request per supplier change and overwrites any manual tick with the
            ' supplier's stored mode.
            chkSinImpuestos.Checked = ClienteApi.ObtenerJson(Of BooleanResponseDTO)($"/api/compras/proveedor/{ProveedorElegido()}/captura-sin-impuestos").Valor
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Protected Overridable Sub AgregarPorCodigo()
        Dim texto = txtCodigo.Text.Trim()
        If texto = "" Then Return
        Dim cantidad As Decimal
        ' Parsing uses the invariant culture, so "2.5" reads as 2.5. Zero or a negative quantity
        ' is rejected before any lookup.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, cantidad) OrElse cantidad <= 0 Then
            Avisar("La cantidad debe ser mayor que cero.", True)
            Return
        End If
        Try
            ' Only an exact code match counts; Nothing means no item was found.
            Dim id = ClienteApi.BuscarArticuloExacto(texto, True)
            If Not id.HasValue Then
                Avisar("No se encontro el articulo '" & texto & "'.", True)
                Return
            End If
            ' Nothing for the unit makes the row use the item's base unit.
            AgregarArticuloPorId(id.Value, Nothing, cantidad)
            ' The inputs are reset only after a successful add, so on an error the typed code
            ' stays for correction.
            txtCodigo.Clear()
            txtCantidad.Text = "1"
            txtCodigo.Focus()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub AgregarArticuloPorId(articuloId As Integer, unidadId As Integer?, cantidad As Decimal)
        Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(articuloId)
        If info Is Nothing Then
            Avisar("El articulo no se puede comprar.", True)
            Return
        End If
        ' The alternate unit code is used only when the requested unit equals a positive
        ' UnidadAltId. For example, unidadId 3 with UnidadAltId 3 gives UnidadAltCodigo, while
        ' Nothing gives UnidadBaseCodigo.
        Dim unidad = If(unidadId.HasValue AndAlso unidadId.Value = info.UnidadAltId AndAlso info.UnidadAltId > 0, info.UnidadAltCodigo, info.UnidadBaseCodigo)
        ' The last cost in the capture mode: before tax with the box ticked, with its tax otherwise.
        Dim sugerido = ClienteApi.ObtenerCostoSugeridoCompra(articuloId)
        Dim costo = If(chkSinImpuestos.Checked, sugerido.Base, sugerido.Neto)
        ' The row is not linked to any document, so DetalleReferenciaId is DBNull. Importe starts
        ' as cantidad × costo, for example 4 × 12.50 = 50.00.
        tabla.Rows.Add(articuloId, If(unidadId.HasValue, CObj(unidadId.Value), DBNull.Value), DBNull.Value, info.Codigo, info.Descripcion,
                       unidad, cantidad, costo, cantidad * costo)
        ActualizarTotal()
        Avisar("", False)
    End Sub

    Private Sub QuitarRenglon()
        If grid.CurrentRow Is Nothing Then Return
        ' Removing a pulled row drops its link, but pedido stays set for the header.
        tabla.Rows.RemoveAt(grid.CurrentRow.Index)
        ActualizarTotal()
    End Sub

    Private Sub ActualizarTotal()
        Dim total = 0D
        For Each r As DataRow In tabla.Rows
            ' Empty cells count as 0 so a cleared value cannot throw. Every Importe is rewritten
            ' here, which is what keeps the hidden or read-only column in step with edits.
            Dim cantidad = If(IsDBNull(r("Cantidad")), 0D, CDec(r("Cantidad")))
            Dim costo = If(IsDBNull(r("Costo")), 0D, CDec(r("Costo")))
            r("Importe") = cantidad * costo
            total += cantidad * costo
        Next
        lblTotal.Text = If(verCostos, "Total " & FormatoPos.MonedaConSigno(total), tabla.Rows.Count & " renglon(es)")
    End Sub

    ''' <summary>Abre un documento guardado para cambiarlo; False si no es de compra o ya no se puede modificar.</summary>
    Public Function CargarParaModificar(documentoId As Long) As Boolean
        Try
            ' Anything without a ProveedorId is treated as not a purchase and yields False, with
            ' the table left untouched.
            Dim doc = ClienteApi.ObtenerJson(Of DocumentoConsultaDTO)($"/api/documentos/{documentoId}/consulta")
            If doc Is Nothing OrElse Not doc.ProveedorId.HasValue Then Return False
            tabla.Rows.Clear()
            ' This fires ModoDelProveedor, so the tax box follows the supplier's current mode
            ' while the loaded prices are the stored PrecioUnitario.
            ElegirProveedor(doc.ProveedorId.Value)
            If doc.AlmacenId.HasValue Then cboAlmacen.SelectedValue = doc.AlmacenId.Value
            txtObservaciones.Text = doc.Observaciones
            If doc.FechaVencimiento.HasValue Then
                dtpVence.Value = doc.FechaVencimiento.Value
                dtpVence.Checked = True
            End If
            For Each r In doc.Renglones
                ' Loaded rows carry no DetalleReferenciaId; the link to the referenced document is
                ' kept only at the header, through pedido.
                tabla.Rows.Add(r.ArticuloId, If(r.UnidadId.HasValue, CObj(r.UnidadId.Value), DBNull.Value), DBNull.Value, r.Codigo, r.Descripcion,
                               r.UnidadCodigo, r.Cantidad, r.PrecioUnitario, r.Cantidad * r.PrecioUnitario)
            Next
            modificarId = documentoId
            pedido = doc.DocumentoReferenciaId
            ' For example, the title becomes "Modificar orden de entrada " followed by the folio.
            Text = "Modificar " & NombreTipo(tipoCodigo).ToLowerInvariant() & " " & doc.FolioTexto
            ActualizarTotal()
            Return True
        Catch ex As Exception
            Avisar(ex.Message, True)
            Return False
        End Try
    End Function

    Private Sub ElegirDocumentoAJalar()
        ' Open documents are looked up per supplier, so a supplier must be chosen first.
        Dim proveedorId = ProveedorElegido()
        If proveedorId = 0 Then
            Avisar("Elige primero el proveedor.", True)
            Return
        End If
        Dim abiertos As DataTable
        Try
            ' An entry order that moves no money is saved settled (LIQUIDADO): only cancelled or closed ones are left out.
            abiertos = ClienteApi.ObtenerComprasParaConsulta(proveedorId, "", Date.Today.AddYears(-1), Date.Today, Nothing, TipoAJalar, "")
            ' Searches the past year. Pedidos are kept only while ABIERTO, while entry orders drop
            ' only CANCELADO and SALDADO. Matching rows are marked deleted here.
            For Each r In abiertos.Select(If(TipoAJalar = "CN0101", "estatus <> 'ABIERTO'", "estatus IN ('CANCELADO', 'SALDADO')"))
                r.Delete()
            Next
            ' Commits the deletions so Rows.Count and the picker grid see only the remaining rows.
            abiertos.AcceptChanges()
        Catch ex As Exception
            Avisar(ex.Message, True)
            Return
        End Try
        If abiertos.Rows.Count = 0 Then
            Avisar("El proveedor no tiene " & If(TipoAJalar = "CN0101", "pedidos", "ordenes de entrada") & " abiertos.", True)
            Return
        End If
        Dim elegido As Long = 0
        ' A throwaway picker dialog. Closing it without pressing Jalar leaves elegido at 0, so
        ' nothing is pulled. It reads the id from the result's "id" column.
        Using f As New Form With {.Text = btnJalar.Text, .Width = 720, .Height = 420, .StartPosition = FormStartPosition.CenterParent}
            Dim lista As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .DataSource = abiertos}
            Dim ok As New Button With {.Text = "Jalar", .Dock = DockStyle.Bottom, .Height = 36}
            AddHandler ok.Click, Sub()
                                     If lista.CurrentRow IsNot Nothing Then elegido = Convert.ToInt64(lista.CurrentRow.Cells("id").Value)
                                     f.Close()
                                 End Sub
            f.Controls.AddRange({lista, ok})
            f.ShowDialog(Me)
        End Using
        If elegido > 0 Then TraerPedido(elegido)
    End Sub

    ''' <summary>Agrega los renglones pendientes del pedido (u orden), ligados a el.</summary>
    Public Sub TraerPedido(pedidoId As Long)
        Try
            ' Only quantities still pending on the document come back, and an empty list stops the
            ' pull.
            Dim lineas = ClienteApi.ObtenerLineasDisponiblesParaJalar(pedidoId)
            If lineas Is Nothing OrElse lineas.Count = 0 Then
                Avisar("Ese documento ya no tiene renglones pendientes.", True)
                Return
            End If
            ' The supplier is taken from the document only when none is chosen yet.
            If ProveedorElegido() = 0 Then
                Dim doc = ClienteApi.ObtenerJson(Of DocumentoConsultaDTO)($"/api/documentos/{pedidoId}/consulta")
                If doc?.ProveedorId IsNot Nothing Then ElegirProveedor(doc.ProveedorId.Value)
            End If
            For Each l In lineas
                Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(l.ArticuloId)
                ' The price is fixed at pull time according to the tax box.
                Dim precio = If(chkSinImpuestos.Checked, l.PrecioUnitarioBase, l.PrecioUnitario)
                ' Pulled rows use the base unit, carry their DetalleReferenciaId link and take the
                ' pending quantity as Cantidad.
                tabla.Rows.Add(l.ArticuloId, DBNull.Value, l.DetalleReferenciaId, l.Codigo, l.Descripcion,
                               If(info?.UnidadBaseCodigo, ""), l.CantidadDisponible, precio, l.CantidadDisponible * precio)
            Next
            pedido = pedidoId
            ' The button stays enabled; pulling again adds more rows and pedido keeps only the
            ' last id.
            btnJalar.Text = "Pedido jalado"
            ActualizarTotal()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>El pedido (u orden) del que se jalaron renglones, si hay uno.</summary>
    Public ReadOnly Property PedidoLigado As Long?
        Get
            Return pedido
        End Get
    End Property

    ''' <summary>Cada renglon: cantidad, codigo, costo y si viene ligado a un pedido.</summary>
    Public ReadOnly Property RenglonesParaPrueba As List(Of Tuple(Of Decimal, String, Decimal, Boolean))
        Get
            ' Each row yields a tuple of (Cantidad, Codigo, Costo, linked to a document).
            Return tabla.Rows.Cast(Of DataRow)().Select(Function(r) Tuple.Create(CDec(r("Cantidad")), CStr(r("Codigo")), CDec(r("Costo")),
                                                                                 Not IsDBNull(r("DetalleReferenciaId")))).ToList()
        End Get
    End Property

    ''' <summary>Renglones que llegan ya armados (los faltantes de una orden de produccion).</summary>
    Protected Sub AgregarLineas(lineas As IEnumerable(Of LineaCompraDTO))
        For Each l In lineas
            AgregarArticuloPorId(l.ArticuloId, l.UnidadId, l.Cantidad)
            ' A positive CostoUnitario overrides the suggested cost on the row just added. Importe
            ' is then recomputed by the ActualizarTotal call after the loop.
            If l.CostoUnitario > 0 AndAlso tabla.Rows.Count > 0 Then tabla.Rows(tabla.Rows.Count - 1)("Costo") = l.CostoUnitario
        Next
        ActualizarTotal()
    End Sub

    Protected Overridable Sub Guardar(sender As Object, e As EventArgs)
        ' Commits a cell still being edited so its value is validated and saved.
        grid.EndEdit()
        ActualizarTotal()
        Dim proveedorId = ProveedorElegido()
        If proveedorId = 0 Then
            Avisar("Elige el proveedor.", True)
            Return
        End If
        If cboAlmacen.SelectedValue Is Nothing Then
            Avisar("Elige el almacen.", True)
            Return
        End If
        If tabla.Rows.Count = 0 Then
            Avisar("Agrega al menos un articulo.", True)
            txtCodigo.Focus()
            Return
        End If
        ' Every row needs a quantity above zero and a cost of at least zero; a zero cost is
        ' allowed.
        For Each r As DataRow In tabla.Rows
            If IsDBNull(r("Cantidad")) OrElse CDec(r("Cantidad")) <= 0 Then
                Avisar("La cantidad de " & CStr(r("Codigo")) & " debe ser mayor que cero.", True)
                Return
            End If
            If IsDBNull(r("Costo")) OrElse CDec(r("Costo")) < 0 Then
                Avisar("El costo de " & CStr(r("Codigo")) & " no puede ser negativo.", True)
                Return
            End If
        Next
        ' IntentoId is a fresh 32-hex-digit GUID on each click, so each attempt carries its own
        ' id.
        Dim req As New RegistrarCompraRequestDTO With {
            .TipoDocumentoCodigo = tipoCodigo, .ProveedorId = proveedorId, .SucursalId = Sesion.SucursalPrincipalID,
            .AlmacenId = Convert.ToInt32(cboAlmacen.SelectedValue), .UsuarioId = Sesion.UsuarioActualID,
            .FechaVencimiento = If(dtpVence.Checked, CType(dtpVence.Value.Date, Date?), Nothing),
            .Observaciones = txtObservaciones.Text.Trim(), .DocumentoReferenciaId = pedido, .IntentoId = Guid.NewGuid().ToString("N"),
            .CajaSesionId = cajaSesionId, .CapturaSinImpuestos = chkSinImpuestos.Checked, .ModificarDocumentoId = modificarId,
            .Lineas = tabla.Rows.Cast(Of DataRow)().Select(Function(r) New LineaCompraDTO With {
                .ArticuloId = CInt(r("ArticuloId")), .Cantidad = CDec(r("Cantidad")), .CostoUnitario = CDec(r("Costo")),
                .UnidadId = If(IsDBNull(r("UnidadId")), CType(Nothing, Integer?), CInt(r("UnidadId"))),
                .DetalleReferenciaId = If(IsDBNull(r("DetalleReferenciaId")), CType(Nothing, Long?), CLng(r("DetalleReferenciaId"))),
                .CapturaSinImpuestos = chkSinImpuestos.Checked}).ToList()}
        Try
            ' Pedidos skip the cost-variation check. For other types, any reported variation opens
            ' a dialog, and anything but OK cancels with the rows kept.
            If tipoCodigo <> "CN0101" Then
                Dim variaciones = ClienteApi.EvaluarVariacionCosto(tipoCodigo, req.SucursalId, cajaSesionId, req.Lineas)
                If variaciones.Count > 0 Then
                    Using aviso As New VariacionesCostoForm(variaciones)
                        If aviso.ShowDialog(Me) <> DialogResult.OK Then Return
                    End Using
                End If
            End If
            Dim id = ClienteApi.RegistrarCompra(req)
            ' Read before modificarId is cleared so the message can say whether the document was
            ' modified or newly saved.
            Dim modificado = modificarId.HasValue
            ' After success the lines, the edit target and the link are cleared for a new capture.
            ' Supplier, warehouse, notes and due date stay as they were.
            tabla.Rows.Clear()
            modificarId = Nothing
            pedido = Nothing
            btnJalar.Text = If(tipoCodigo = "CS0103", "Jalar orden de entrada", "Jalar pedido")
            ActualizarTotal()
            Avisar(If(modificado, "Se modifico", "Se guardo") & " el documento " & id & " (" & NombreTipo(tipoCodigo) & ").", False)
        Catch ex As Exception
            ' On failure nothing is cleared, so the same capture can be retried.
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Firebrick marks errors and SeaGreen marks success; an empty text clears the line.
    ''' </summary>
    Protected Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

End Class
