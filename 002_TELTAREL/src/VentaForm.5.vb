#Region "Importaciones"
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Windows.Forms
Imports Docnet.Core
Imports Docnet.Core.Models
Imports QRCoder
Imports TELTAREL.Core.Verificacion
#End Region

Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

#Region "Controles"

    ' modoDetalleCaja: indica si la venta trabaja en modo detalle de caja.
    ' En ese modo, el cambio directo de la celda Precio se trata como precio
    ' total y se repreciza el renglon.

    ' Boton principal: Cobrar o Generar segun el tipo de documento.

    ' Teclado local del formulario: para corregir cantidad/precio de
    ' la fila seleccionada en la grilla.

    ' Aceptar manual para la edicion de cantidad/precio en celda.

    ' Estado de la edicion de celdas (cantidad/precio) del grid principal.
    ' Se aplica al presionar Aceptar o Enter.

    ' Modo de Utilidad para el carrito actual (PorMargen o PorImporte).

    ' Si la venta cobra en esta caja, el boton principal es "Cobrar" (o
    ' "Generar documento" si el tipo no afecta caja). Si no, el boton
    ' principal es "Generar ticket".

    ' ===== Botones grandes en renglon 1 ==================================

    ' =====================================================================
    '   AUTORIZACION DE CAMBIOS DE PRECIO
    ' =====================================================================

#End Region

#Region "Linea de Venta"

    Private Function ValidarExistenciaParaAgregar(ByVal disponible As Decimal?, ByVal descripcion As String, ByVal cantidadBaseYaEnCarrito As Decimal, ByVal cantidadBaseAAgregar As Decimal) As Decimal
        ' Decide contra la existencia con que se agrega:
        '   - Sin dato de existencia, agrega lo pedido completo.
        '   - Hay suficiente disponible para lo pedido -> agrega lo pedido.
        '   - Disponible cubre parte pero no todo -> ofrece la cantidad ajustada.
        '   - No hay nada disponible -> nada que agregar.
        ' Devuelve la cantidad a agregar; 0 = cancelado o sin stock.
        If Not disponible.HasValue Then Return cantidadBaseAAgregar

        ' Stock already in the cart counts against what is available. Example: disponible 10, 7 in
        ' the cart, asking for 5 gives 3 net, so 3 is offered instead of 5.
        Dim disponibleNeto = disponible.Value - cantidadBaseYaEnCarrito

        If disponibleNeto >= cantidadBaseAAgregar Then Return cantidadBaseAAgregar

        If disponibleNeto <= 0D Then
            Dim yaEnCarrito = If(cantidadBaseYaEnCarrito > 0D, " Ya tienes " & FormatoPos.CantidadPrecisa(cantidadBaseYaEnCarrito) & " en el carrito, que es todo lo disponible.", String.Empty)
            MessageBox.Show("No hay existencia disponible de """ & descripcion & """." & yaEnCarrito, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0D
        End If

        Dim mensaje = "Solo hay " & FormatoPos.CantidadPrecisa(disponibleNeto) & " disponibles de """ & descripcion & """ (pediste " & FormatoPos.CantidadPrecisa(cantidadBaseAAgregar) & ")." & Environment.NewLine & Environment.NewLine &
                      "Se va a corregir el carrito con lo que si tenemos." & Environment.NewLine & Environment.NewLine &
                      "¿Agregar " & FormatoPos.CantidadPrecisa(disponibleNeto) & "?"
        If PreguntaTouchForm.Confirmar(Me, mensaje, Me.Text, True) Then Return disponibleNeto

        Return 0D
    End Function

    ' ===== Cantidad capturada en el campo (tecleada o leida de bascula) ====

    Private Function ObtenerCantidadCapturada() As Decimal
        ' Lee la cantidad escrita en el campo numerico. Sin dato valido -> 1.
        Return ParsearCantidadTexto(txtCantidad.Text)
    End Function

    Private Shared Function ParsearCantidadTexto(ByVal texto As String) As Decimal
        Dim estilos As System.Globalization.NumberStyles = System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint
        Dim cantidad As Decimal
        ' Parsing uses InvariantCulture, so only "." is the decimal separator. "2.5" gives 2.5,
        ' while "abc", "0" and "-3" all give 1, so an empty field adds one unit.
        If Not Decimal.TryParse(texto, estilos, CultureInfo.InvariantCulture, cantidad) OrElse cantidad <= 0D Then Return 1D
        Return cantidad
    End Function

    Private Function ObtenerCantidadParaAgregar(ByVal requiereBascula As Boolean) As Decimal
        ' Sin bascula o bascula apagada: toma la cantidad escrita en el campo.
        ' Con bascula conectada y articulo pesable: lee el peso estabilizado.
        If Not requiereBascula OrElse Not BasculaPos.Conectado Then Return ObtenerCantidadCapturada()

        ' The scale is read synchronously on the UI thread, and the wait cursor shows the form is
        ' blocked meanwhile.
        Cursor.Current = Cursors.WaitCursor
        Dim lectura As LecturaBascula = BasculaPos.LeerPesoSincrono(2000)
        Cursor.Current = Cursors.Default
        ' The label is refreshed even when there was no reading.
        Me.ActualizarEtiquetaBascula(lectura)
        If lectura Is Nothing Then
            If Not PreguntaTouchForm.Confirmar(Me, "La bascula no respondio a tiempo. Verifica que el producto este sobre la bascula y que el cable/puerto siga conectado." & Environment.NewLine & Environment.NewLine & "¿Capturar la cantidad manualmente por esta vez?", Me.Text, True) Then Return 0D
            Return ObtenerCantidadCapturada()
        End If
        ' An unstable reading offers no manual fallback, unlike a missing one.
        If Not lectura.Estable Then
            MessageBox.Show("Espera a que el peso se estabilice en la bascula antes de agregar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0D
        End If
        If lectura.Peso <= 0D Then
            MessageBox.Show("La bascula no marca peso. Coloca el producto en la bascula y vuelve a intentar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0D
        End If
        ' The weight replaces whatever is typed in txtCantidad.
        Return lectura.Peso
    End Function

    Private Sub AgregarArticulo(ByVal articuloId As Integer)
        ' Todo lo que define al renglon sale de una llamada al API (datos
        ' para alta en carrito): obtener -> validar -> corregir -> agregar.
        Dim almacenId = ObtenerAlmacenSeleccionado()
        If Not almacenId.HasValue Then
            MessageBox.Show("Selecciona un almacen antes de agregar articulos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If info Is Nothing Then Return

        Dim codigo = info.Codigo
        Dim descripcion = info.Descripcion
        Dim costoPromedio = info.CostoPromedio
        Dim cantidad = ObtenerCantidadParaAgregar(info.RequiereBascula)
        ' Zero means cancelled or rejected by the scale; txtCantidad is not cleared, so the typed
        ' quantity survives a retry.
        If cantidad <= 0D Then Return

        ' Kit: se agrega por su propio flujo.
        If info.EsKit Then
            ' Kits skip the stock check and the merge below; AgregarKit handles them.
            AgregarKit(articuloId, cantidad, almacenId.Value)
            txtCantidad.Clear()
            Return
        End If

        ' Datos para el alta (disponible, cantidad en carrito en base,
        ' cantidad a agregar en base), resueltos en el servidor.
        Dim datosAlta = ClienteApi.ObtenerDatosParaAltaCarrito(articuloId, almacenId.Value, cantidad, Nothing, ObtenerLineasCarritoExistentes(articuloId, almacenId.Value))

        ' Corrige contra la existencia: agrega lo que existe, previa confirmacion
        ' si pidio mas de lo disponible, o rechaza si no hay stock.
        cantidad = ValidarExistenciaParaAgregar(datosAlta.Disponible, descripcion, datosAlta.CantidadBaseYaEnCarrito, datosAlta.CantidadBaseAAgregar)
        If cantidad <= 0D Then Return

        ' Si ya hay un renglon del mismo articulo y almacen se suma la cantidad;
        ' de no ser asi se crea un nuevo renglon.
        For Each filaVenta As DataRow In detalle.Rows
            ' Kit rows are never merged with loose items of the same article.
            If EsFilaDeKit(filaVenta) Then Continue For
            If Convert.ToInt32(filaVenta("articulo_id")) = articuloId AndAlso
                Convert.ToInt32(filaVenta("almacen_id")) = almacenId.Value Then

                ' Merging adds the stock-corrected quantity to the existing row. The row's unit
                ' price is kept; only a new row asks the server for a price for its quantity.
                filaVenta("cantidad") = Convert.ToDecimal(filaVenta("cantidad")) + cantidad

                RecalcularRenglon(filaVenta)
                RecalcularTotales()
                Me.DesplazarGridAlFinal()
                txtCantidad.Clear()
                Return
            End If
        Next

        ' Precio de venta para la lista actual y la cantidad, resuelto en el servidor.
        Dim listaPrecio = ObtenerListaPrecioActual()
        ' The price is resolved for the requested quantity, so quantity-based prices apply from
        ' the first add.
        Dim precioSistema As Decimal = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, listaPrecio, cantidad)

        Dim nuevaFila As DataRow = detalle.NewRow()
        nuevaFila("articulo_id") = articuloId
        nuevaFila("almacen_id") = almacenId.Value
        ' DBNull unit is sent to the server as a Nothing UnidadId.
        nuevaFila("unidad_id") = DBNull.Value

        nuevaFila("codigo") = codigo
        nuevaFila("descripcion") = descripcion
        nuevaFila("cantidad") = cantidad
        ' precio_unitario and precio_catalogo start out equal. Any later difference between them
        ' is a price change that needs authorization, and a refusal restores precio_catalogo.
        nuevaFila("precio_unitario") = precioSistema
        nuevaFila("precio_catalogo") = precioSistema
        nuevaFila("descuento_pct") = 0D
        nuevaFila("costo_promedio") = costoPromedio
        ' Precio de 1 pieza en esta lista; columna propia para no competir
        ' con costo_promedio.
        nuevaFila("precio_lista_base") = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, listaPrecio, 1D)

        detalle.Rows.Add(nuevaFila)
        RecalcularRenglon(nuevaFila)
        RecalcularTotales()
        Me.DesplazarGridAlFinal()
        txtCantidad.Clear()

    End Sub

#End Region

#Region "Grid"



    Private Sub DesplazarGridAlFinal()
        ' Posiciona la grilla en el ultimo renglon para que el recien
        ' insertado quede visible. El foco vuelve al control que lo tenia.
        If grid.Rows.Count = 0 Then Return

        Dim focoActual = Me.ActiveControl

        Dim ultimaFila As Integer = grid.Rows.Count - 1

        grid.ClearSelection()
        ' Setting CurrentCell fires GridCurrentCellChanged; "codigo" is not an editable column, so
        ' any cell edit in progress is cancelled and txtCantidad is cleared.
        grid.CurrentCell = grid.Rows(ultimaFila).Cells("codigo")
        grid.Rows(ultimaFila).Selected = True

        If focoActual IsNot Nothing AndAlso Not focoActual.IsDisposed Then focoActual.Focus()

    End Sub

    Private Sub GridCurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Edicion de celdas por flujo de seleccion: seleccionar la celda
        ' cantidad/precio trae el teclado con la caja de texto; cualquier otra
        ' celda cancela la edicion.
        Dim celdaActual As DataGridViewCell = grid.CurrentCell
        ' The grid's new-row placeholder has no DataRow and is never editable.
        Dim fila As DataRowView = If(celdaActual IsNot Nothing AndAlso Not celdaActual.OwningRow.IsNewRow, TryCast(celdaActual.OwningRow.DataBoundItem, DataRowView), Nothing)
        Dim columna As String = If(celdaActual?.OwningColumn?.Name, Nothing)
        Dim editable As Boolean = fila IsNot Nothing AndAlso (columna = "cantidad" OrElse columna = "precio_unitario")

        If Not editable Then
            CancelarEdicionCeldaGrid()
            Return
        End If

        ' Reselecting the same row and column keeps the typed text; only a change of row or column
        ' resets it.
        If Not Object.ReferenceEquals(filaEnEdicionGrid, fila.Row) OrElse columnaEnEdicionGrid <> columna Then
            ' Entrar a editar: la seleccion del buscador se descarta.
            LimpiarSeleccionArticulo()
            filaEnEdicionGrid = fila.Row
            columnaEnEdicionGrid = columna
            txtCantidad.Clear()
            btnAceptarCeldaGrid.Visible = True
            tecladoCantidad.TextoAsociado = txtCantidad
            txtCantidad.Focus()
        End If
    End Sub

    Private Sub TxtCantidadKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Enter confirma la edicion de la celda.
        If e.KeyCode = Keys.Enter AndAlso filaEnEdicionGrid IsNot Nothing Then
            ' Suppressed so Enter is not also handled by the text box.
            e.SuppressKeyPress = True
            TerminarEdicionCeldaGrid(sender, e)
        End If
    End Sub

    Private Sub TerminarEdicionCeldaGrid(ByVal sender As Object, ByVal e As EventArgs)
        ' Aplica el valor capturado a la celda en edicion (cantidad o precio_unitario)
        ' y lo procesa por AplicarCambioCantidadOPrecio. Tras aplicar, sale de la
        ' celda y el foco vuelve a la caja de captura.
        '
        ' Solo se aplica si el texto tiene un numero valido (>0); si no hay
        ' nada nuevo que aplicar, sale sin tocar el valor actual de la fila.
        If filaEnEdicionGrid IsNot Nothing Then
            Dim valor As Decimal
            ' Only a bare decimal number is accepted here: no sign and no surrounding spaces. An
            ' invalid or zero value leaves the row untouched, but the edit is still closed below.
            If Decimal.TryParse(txtCantidad.Text, System.Globalization.NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, valor) AndAlso valor > 0D Then
                Dim fila = filaEnEdicionGrid
                Dim columna = columnaEnEdicionGrid
                ' Raised so GridCellValueChanged ignores this write; AplicarCambioCantidadOPrecio
                ' is then called once, explicitly, below.
                actualizandoGrid = True
                fila(columna) = valor
                actualizandoGrid = False
                AplicarCambioCantidadOPrecio(fila, columna)
            End If
        End If

        Me.CancelarEdicionCeldaGrid()

        ' Salir de la celda.
        grid.CurrentCell = CType(Nothing, DataGridViewCell)
        txtCantidad.Focus()
    End Sub

    Private Sub CancelarEdicionCeldaGrid()
        filaEnEdicionGrid = Nothing
        columnaEnEdicionGrid = Nothing
        btnAceptarCeldaGrid.Visible = False
        tecladoCantidad.TextoAsociado = txtCantidad
        txtCantidad.Clear()
    End Sub

    Private Sub AplicarCambioCantidadOPrecio(ByVal fila As DataRow, ByVal nombreColumna As String)
        ' La re-captura manual (cantidad o precio) borra el "precio_guardado"
        ' y la etiqueta "aviso_ticket" del renglon.
        fila("precio_guardado") = DBNull.Value
        fila("aviso_ticket") = DBNull.Value

        If nombreColumna = "cantidad" Then
            ' Cambio directo de la celda Cantidad: se resuelve el precio para esa
            ' cantidad en la unidad del renglon, con la lista y el cliente actuales.
            Dim articuloIdCantidad As Integer = Convert.ToInt32(fila("articulo_id"))
            Dim cantidadTecleada As Decimal
            ' Zero or unparseable quantity falls back to 1, the same rule as ParsearCantidadTexto.
            If Not Decimal.TryParse(Convert.ToString(fila("cantidad")), cantidadTecleada) OrElse cantidadTecleada <= 0D Then cantidadTecleada = 1D
            Dim codigoUnidad As System.Nullable(Of Integer) = If(IsDBNull(fila("unidad_id")), CType(Nothing, System.Nullable(Of Integer)), Convert.ToInt32(fila("unidad_id")))
            ' The resolved price overwrites both precio_unitario and precio_catalogo, so a
            ' quantity change drops any manual price and the new price does not count as a price
            ' change.
            Dim precioResuelto As Decimal = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloIdCantidad, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidadTecleada, codigoUnidad, ClienteActualId())
            actualizandoGrid = True
            fila("cantidad") = cantidadTecleada
            fila("precio_unitario") = precioResuelto
            fila("precio_catalogo") = precioResuelto
            actualizandoGrid = False
            RepreciarPorTotal(articuloIdCantidad, codigoUnidad, Nothing)
        ElseIf nombreColumna = "precio_unitario" AndAlso modoDetalleCaja AndAlso Not IsDBNull(fila("articulo_id")) Then
            ' Cambio directo de la celda Precio en modo detalle de caja: el valor
            ' tecleado se usa para repreciar el renglon.
            Dim codigoUnidad As System.Nullable(Of Integer) = If(IsDBNull(fila("unidad_id")), CType(Nothing, System.Nullable(Of Integer)), Convert.ToInt32(fila("unidad_id")))
            Dim articuloIdPrecio As Integer = Convert.ToInt32(fila("articulo_id"))
            ' Outside modoDetalleCaja a typed price only reaches RecalcularRenglon;
            ' precio_catalogo keeps the list price, and that difference is what
            ' EvaluarCandadoPrecio later reports.
            Dim precioMayoreoTecleado As Decimal = Convert.ToDecimal(fila("precio_unitario"))
            RepreciarPorTotal(articuloIdPrecio, codigoUnidad, precioMayoreoTecleado)
        End If

        RecalcularRenglon(fila)
        RecalcularTotales()
    End Sub

    Private Sub GridCellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Los cambios hechos por codigo se ignoran; las ediciones hechas
        ' por el usuario en las celdas actuan de inmediato.
        If actualizandoGrid OrElse e.RowIndex < 0 Then Return

        Dim nombreColumna As String = grid.Columns(e.ColumnIndex).Name
        If nombreColumna <> "cantidad" AndAlso nombreColumna <> "precio_unitario" Then Return

        Dim filaVista = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If filaVista Is Nothing Then Return
        AplicarCambioCantidadOPrecio(filaVista.Row, nombreColumna)
    End Sub

#End Region

#Region "Tipos de documentos"

    Private Sub CargarTiposDocumento()
        ' The list of types depends on whether this caja collects payment.
        Dim tabla As DataTable = ClienteApi.ObtenerTiposParaVenta(Not cobraEstaCaja)

        cboTipoDocumento.DataSource = tabla
        cboTipoDocumento.DisplayMember = "nombre"
        cboTipoDocumento.ValueMember = "codigo"

        If cobraEstaCaja Then
            ' Prefiere Ticket Punto de Venta (VS0201).
            Dim indice As Integer = tabla.Rows.Cast(Of DataRow)().ToList() _
                .FindIndex(Function(f) f("codigo").ToString() = "VS0201")
            ' If VS0201 is not in the list, the combo keeps its default selection.
            If indice >= 0 Then cboTipoDocumento.SelectedIndex = indice
        Else
            ' Without collection here the first type is forced and the selector is locked.
            If tabla.Rows.Count > 0 Then cboTipoDocumento.SelectedIndex = 0
            ' El selector se desactiva.
            cboTipoDocumento.Enabled = False
        End If
    End Sub

    ' -----------------------------------------------------------------
    ' El boton principal depende del tipo de documento:
    '   - sin cobro en esta caja -> "Generar ticket"
    '   - tipo que afecta caja -> "Cobrar"
    '   - resto -> "Generar documento"
    ' -----------------------------------------------------------------

    Private Sub TipoDocumentoCambio(ByVal sender As Object, ByVal e As EventArgs)
        ' While the DataSource is being bound, before ValueMember is set, SelectedValue can hold
        ' the whole DataRowView instead of the code; that pass is skipped so ObtenerTipoDocumento
        ' only ever gets a real code.
        If cboTipoDocumento.SelectedValue IsNot Nothing AndAlso
            Not TypeOf cboTipoDocumento.SelectedValue Is DataRowView Then

            tipoDocumentoActual = ClienteApi.ObtenerTipoDocumento(cboTipoDocumento.SelectedValue.ToString())

            Dim textoBoton = If(Not cobraEstaCaja, "Generar ticket (F12)", If(tipoDocumentoActual.AfectaCaja, "Cobrar (F12)", "Generar documento (F12)"))

            ConfigurarBotonCuadrado(btnCobrar, textoBoton, ColumnaBoton(3), FilaBoton1)
            btnCobrar.BackColor = Color.FromArgb(39, 174, 96)
            btnCobrar.ForeColor = Color.White


            ' This handler can fire while binding, before the rows exist.
            If detalle IsNot Nothing Then
                ' Deleted rows are excluded because reading fields of a deleted DataRow throws.
                Dim renglones = detalle.Rows.Cast(Of DataRow)().Where(Function(f) f.RowState <> DataRowState.Deleted).ToList()
                If renglones.Count > 0 Then
                    ' Rows are recalculated because the rounding policy sent to the server depends
                    ' on the document type.
                    RecalcularRenglonesLote(renglones)
                    RecalcularTotales()
                End If
            End If

        End If
    End Sub

    ' Tipo de documento de la venta en curso; si aun no se ha resuelto,
    ' se resuelve desde el combo.
    Private Function ObtenerTipoDocumentoVenta() As TipoDocumentoInfo
        ' If the combo has no value yet, tipoDocumentoActual stays Nothing and Nothing is
        ' returned.
        If tipoDocumentoActual Is Nothing Then TipoDocumentoCambio(Nothing, EventArgs.Empty)
        Return tipoDocumentoActual
    End Function

    ' Codigo de tipo de documento para la politica de redondeo: sin tipo -> Nothing.
    Private Function CodigoTipoParaRedondeo() As String
        Return If(tipoDocumentoActual Is Nothing, Nothing, tipoDocumentoActual.Codigo)
    End Function

    ' Evalua en bloque los renglones: un solo viaje al servidor para todo el ticket.
    Private Function EvaluarCandadoPrecio(ByVal filas As List(Of DataRow)) As List(Of Boolean)
        ' An empty list returns at once without a server call.
        If filas.Count = 0 Then Return New List(Of Boolean)()
        ' Results are positional: element i belongs to filas(i), and callers pair them up by
        ' index.
        Return ClienteApi.EvaluarCambiosPrecio(filas.Select(Function(f)
            Dim esKit As Boolean = EsFilaDeKit(f)
            Return New RenglonPrecioDTO With {
                .ArticuloId = Convert.ToInt32(f("articulo_id")),
                .UnidadId = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))),
                .PrecioLista = If(esKit, PrecioEfectivo(f), Convert.ToDecimal(f("precio_catalogo"))),
                .PrecioVenta = If(esKit, PrecioEfectivo(f), Convert.ToDecimal(f("precio_unitario")))}
        End Function).ToList())
    End Function

    ' Revisa los cambios de precio del ticket. Si la caja exige autorizacion,
    ' se solicita; si no se autoriza, se restauran los precios de lista.
    Private Function ValidarCambiosPrecioPendientes(ByVal cajaId As Integer?) As Boolean
        ' Cleared first so a pending state from an earlier attempt never carries over when this
        ' validation fails or finds no changes.
        pendienteAutorizacionPrecio = Nothing
        fichaCambioPrecio = Nothing

        If Not ClienteApi.ExigeAutorizacionCambioPrecio(cajaId) Then
            ' Caja sin autorizacion obligatoria: los renglones con cambio de precio
            ' quedan pendientes a nombre del usuario actual.
            Dim renglones = detalle.Rows.Cast(Of DataRow)().Where(Function(f) Not EsFilaDePromocion(f)).ToList()
            Dim candados = EvaluarCandadoPrecio(renglones)
            Dim cambiados = renglones.Where(Function(f, idx) candados(idx)).ToList()
            ' With no mandatory authorization, the changed rows are recorded under the current
            ' user with no ficha, and the result is always True.
            If cambiados.Count > 0 Then pendienteAutorizacionPrecio = (Sesion.UsuarioActualID, Sesion.NombreUsuarioActual & " (caja sin clave)", cambiados)
            Return True
        End If

        Dim filas = detalle.Rows.Cast(Of DataRow)().Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim candadosTicket = EvaluarCandadoPrecio(filas)
        Dim cambiosPrecio = filas.Where(Function(f, idx) candadosTicket(idx)).ToList()
        ' No price changes means no authorization request.
        If cambiosPrecio.Count = 0 Then Return True
        ' Cost is listed only when it is greater than zero.
        Dim lineas As String = "Cambios de precio en el ticket:" & Environment.NewLine & String.Join(Environment.NewLine, cambiosPrecio.Select(Function(f) "  " & f("codigo").ToString() & " " & f("descripcion").ToString() & ": lista " & CDec(f("precio_catalogo")).ToString("N2") & " -> venta " & CDec(f("precio_unitario")).ToString("N2") & If(CDec(f("costo_promedio")) > 0D, " (costo " & CDec(f("costo_promedio")).ToString("N2") & ")", "")))
        Dim tipoActual = ObtenerTipoDocumentoVenta()
        Dim solicitudPrecio = MotorAutorizacionesPos.SolicitarAutorizacion(True, "CAMBIO_PRECIO", lineas, tipoActual?.Id, tipoActual?.Codigo,
            Nothing, Nothing, Nothing, Nothing, "CAMBIO_PRECIO_VENTA", Sesion.SucursalPrincipalID, False)
        ' On refusal only the changed rows are reset to their list price and recalculated, and the
        ' caller gets False.
        If Not solicitudPrecio.Autorizado Then
            ' Keeps GridCellValueChanged from treating the restore as a user edit, which would
            ' clear precio_guardado and reprice the rows.
            actualizandoGrid = True
            For Each fContinua In cambiosPrecio
                fContinua("precio_unitario") = fContinua("precio_catalogo")
            Next
            actualizandoGrid = False

            For Each fVU In cambiosPrecio
                RecalcularRenglon(fVU)
            Next
            RecalcularTotales()
            MessageBox.Show("Cambios de precio no autorizados. Se restauraron los precios de lista.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' The pending changes are recorded under the authorizing user together with the ficha.
        pendienteAutorizacionPrecio = (solicitudPrecio.UsuarioAutorizoId.Value, solicitudPrecio.UsuarioAutorizoNombre, cambiosPrecio)
        fichaCambioPrecio = solicitudPrecio.Ficha
        Return True
    End Function

    ' Limpia el estado de cambios de precio pendientes.
    Private Sub RegistrarHistorialCambiosPrecio(ByVal documentoId As Long, ByVal cajaId As Integer?)
        pendienteAutorizacionPrecio = Nothing
        fichaCambioPrecio = Nothing
    End Sub


#End Region

#Region "Calculo de renglon"

    Private Sub RecalcularRenglon(ByVal fila As DataRow)
        ' Calcula descuento, impuestos, total y margen del renglon en el servidor.
        Dim linea As New LineaVentaDTO With {
            .ArticuloId = Convert.ToInt32(fila("articulo_id")),
            .AlmacenId = Convert.ToInt32(fila("almacen_id")),
            .UnidadId = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(fila("unidad_id"))),
            .Cantidad = Convert.ToDecimal(fila("cantidad")),
            .PrecioUnitario = Convert.ToDecimal(fila("precio_unitario")),
            .DescuentoPct = Convert.ToDecimal(fila("descuento_pct")),
            .DescuentoImporteExplicito = DescuentoKitDeFila(fila)}

        ' Sends a one-line batch and takes its single result.
        Dim calculado As DetalleVentaCalculado = ClienteApi.CalcularDetalleVentaLote(New List(Of LineaVentaDTO) From {linea}, Sesion.SucursalPrincipalID, CodigoTipoParaRedondeo(), ClienteActualId())(0)

        ' Code writes must not trigger the grid edit handler.
        actualizandoGrid = True
        fila("descuento_importe") = calculado.DescuentoImporte
        ' All five tax amounts are summed into one column.
        fila("impuesto_importe") = calculado.ImpuestoImporte + calculado.Impuesto2Importe + calculado.Impuesto3Importe + calculado.Impuesto4Importe + calculado.Impuesto5Importe
        fila("total_linea") = calculado.TotalLinea
        ' The margin uses the effective price and modoMargen, so a price change also changes
        ' margen_pct.
        fila("margen_pct") = AutorizacionCambiosPrecioPos.MargenDesdePrecio(Convert.ToDecimal(fila("costo_promedio")), PrecioEfectivo(fila), modoMargen)
        actualizandoGrid = False
    End Sub

#End Region

End Class
