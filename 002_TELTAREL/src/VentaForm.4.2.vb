Imports Docnet.Core
Imports Microsoft.Data.Sqlite

Imports System.Data.Common
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

#Region "Componentes"
#Region "Datos"
#End Region

    ' Edición de cantidad/precio directo sobre una CELDA del grid (teclado
    ' táctil): txtCantidad + teclado + Aceptar capturan el valor, y
    ' filaEnEdicionGrid/columnaEnEdicionGrid recuerdan qué celda se está editando.
    ''' <summary>
    ''' Holds the approving user's id, that user's name and the rows whose price changed.
    ''' </summary>
    Private pendienteAutorizacionPrecio As (Integer, String, List(Of DataRow))?
#End Region

#Region "Eventos de la cuadrícula"

    ''' <summary>
    ''' Valida si hay EXISTENCIA EN EL ALMACÉN SELECCIONADO para agregar
    ''' <paramref name="cantidadBaseAAgregar"/> (siempre en unidad base) del
    ''' artículo, descontándole lo que ya está en el carrito
    ''' (<paramref name="cantidadBaseYaEnCarrito"/>, de cualquier línea/unidad).
    ''' Si no alcanza (o no hay existencia), ajusta la cantidad a lo disponible y
    ''' pregunta al usuario; si confirma o si alcanza desde el principio, devuelve
    ''' la cantidad base (posiblemente ajustada) autorizada para agregar; si no,
    ''' devuelve 0.
    ''' </summary>
    Private Function ValidarExistenciaParaAgregar(disponible As Decimal?,
        descripcion As String, cantidadBaseYaEnCarrito As Decimal,
        cantidadBaseAAgregar As Decimal) As Decimal
        ' Without an availability figure the requested quantity is allowed unchanged.
        If disponible Is Nothing Then Return cantidadBaseAAgregar

        ' Example: 10 available, 7 already in the cart in any line or unit, 5 requested gives 3;
        ' the user is offered 3 instead of 5.
        Dim disponiblePara = disponible.Value - cantidadBaseYaEnCarrito
        If disponiblePara >= cantidadBaseAAgregar Then Return cantidadBaseAAgregar

        ' Zero or negative happens when the cart already holds everything available; nothing is
        ' added.
        If disponiblePara <= 0D Then
            MessageBox.Show("No hay existencia disponible de """ & descripcion & """." &
                If(cantidadBaseYaEnCarrito > 0D,
                   " Ya tienes " & FormatoPos.CantidadPrecisa(cantidadBaseYaEnCarrito) &
                   " en el carrito, que es todo lo disponible.", ""),
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0D
        End If

        If PreguntaTouchForm.Confirmar(Me,
            "Solo hay " & FormatoPos.CantidadPrecisa(disponiblePara) &
            " disponibles de """ & descripcion & """ (pediste " &
            FormatoPos.CantidadPrecisa(cantidadBaseAAgregar) & ")." & Environment.NewLine &
            Environment.NewLine & "Se va a corregir el carrito con lo que si tenemos." &
            Environment.NewLine & Environment.NewLine & "¿Agregar " &
            FormatoPos.CantidadPrecisa(disponiblePara) & "?", Me.Text, True) Then
            Return disponiblePara
        End If
        Return 0D
    End Function

    Private Function ObtenerCantidadCapturada() As Decimal
        Return ParsearCantidadTexto(txtCantidad.Text)
    End Function

    Private Shared Function ParsearCantidadTexto(texto As String) As Decimal
        Dim estilos As NumberStyles =
            NumberStyles.AllowLeadingWhite Or
            NumberStyles.AllowTrailingWhite Or
            NumberStyles.AllowLeadingSign Or
            NumberStyles.AllowDecimalPoint

        Dim valor As Decimal
        ' Invariant culture means only a dot is a decimal separator; a comma, empty text, zero or
        ' a negative value all fall through to 1.
        If Decimal.TryParse(texto, estilos, CultureInfo.InvariantCulture, valor) AndAlso valor > 0 Then
            Return valor
        End If

        ' An empty quantity box therefore adds one unit.
        Return 1D
    End Function
    Private Function ObtenerCantidadParaAgregar(requiereBascula As Boolean) As Decimal
        ' Si el artículo no requiere peso o no hay bascula conectada, se usa la cantidad del TextBox.
        If Not requiereBascula OrElse Not BasculaPos.Conectado Then
            Return ObtenerCantidadCapturada()
        End If

        ' Pesa el producto sobre la bascula y usa ese peso como cantidad confirmada.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' The read is synchronous on the UI thread, so the wait cursor is shown only for its
        ' duration.
        Dim lectura = BasculaPos.LeerPesoSincrono(2000)
        System.Windows.Forms.Cursor.Current = Cursors.Default
        ActualizarEtiquetaBascula(lectura)

        ' No reading at all still lets the cashier fall back to the typed quantity; unstable or
        ' zero readings below only abort.
        If lectura Is Nothing Then
            If Not PreguntaTouchForm.Confirmar(Me, "La bascula no respondio a tiempo. " &
                "Verifica que el producto este sobre la bascula y que el cable/puerto siga conectado." &
                Environment.NewLine & Environment.NewLine &
                "¿Capturar la cantidad manualmente por esta vez?", Me.Text, True) Then Return 0D
            Return ObtenerCantidadCapturada()
        End If

        If Not lectura.Estable Then
            MessageBox.Show("Espera a que el peso se estabilice en la bascula antes de agregar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0D
        End If

        If lectura.Peso <= 0 Then
            MessageBox.Show("La bascula no marca peso. Coloca el producto en la bascula y vuelve a intentar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0D
        End If

        Return lectura.Peso
    End Function
    Private Sub AgregarArticulo(articuloId As Integer)
        Dim almacenId = ObtenerAlmacenSeleccionado()
        If almacenId Is Nothing Then
            MessageBox.Show("Selecciona un almacen antes de agregar articulos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim infoArticulo = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If infoArticulo Is Nothing Then Return

        Dim codigo = infoArticulo.Codigo
        Dim descripcion = infoArticulo.Descripcion
        Dim costoProm = infoArticulo.CostoPromedio
        ' Zero means the weighing or its confirmation was cancelled.
        Dim cantidad = ObtenerCantidadParaAgregar(infoArticulo.RequiereBascula)
        If cantidad <= 0 Then Return

        ' Kits skip the per-article stock check below and are added by AgregarKit.
        If infoArticulo.EsKit Then
            AgregarKit(articuloId, cantidad, almacenId.Value)
            txtCantidad.Clear()
            Return
        End If

        ' Una sola llamada al servidor trae lo que hace falta para validar la
        ' existencia de este artículo. Las líneas que ya están en el carrito se
        ' envían para que cuente lo que ya tienen (en unidad base).
        Dim datosAlta = ClienteApi.ObtenerDatosParaAltaCarrito(articuloId, almacenId.Value,
            cantidad, Nothing, ObtenerLineasCarritoExistentes(articuloId, almacenId.Value))
        ' From here cantidad is the base-unit quantity returned by the stock check, possibly
        ' lowered.
        cantidad = ValidarExistenciaParaAgregar(datosAlta.Disponible, descripcion,
            datosAlta.CantidadBaseYaEnCarrito, datosAlta.CantidadBaseAAgregar)
        If cantidad <= 0 Then Return

        ' An existing non-kit row for the same article and warehouse absorbs the quantity instead
        ' of adding a duplicate row; it keeps its current unit price. In detail mode each capture
        ' is a row of its own.
        For Each row As DataRow In detalle.Rows
            If Not modoDetalleCaja AndAlso Not EsFilaDeKit(row) AndAlso Convert.ToInt32(row("articulo_id")) = articuloId AndAlso Convert.ToInt32(row("almacen_id")) = almacenId.Value Then
                row("cantidad") = Convert.ToDecimal(row("cantidad")) + cantidad
                RecalcularRenglon(row)
                RecalcularTotales()
                DesplazarGridAlFinal()
                txtCantidad.Clear()
                Return
            End If
        Next

        Dim precioListaId = ObtenerListaPrecioActual()
        ' The price is requested for the quantity being added, while precio_lista_base below is
        ' always the quantity-1 price.
        Dim precio = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, precioListaId, cantidad)

        Dim nueva = detalle.NewRow()
        nueva("articulo_id") = articuloId
        nueva("almacen_id") = almacenId.Value
        nueva("unidad_id") = DBNull.Value
        nueva("codigo") = codigo
        nueva("descripcion") = descripcion
        nueva("cantidad") = cantidad
        nueva("precio_unitario") = precio
        ' precio_catalogo starts equal to the sale price; EvaluarCandadoPrecio compares the two to
        ' detect manual price changes, and a refused authorization restores precio_unitario from
        ' it.
        nueva("precio_catalogo") = precio
        nueva("descuento_pct") = 0D
        nueva("costo_promedio") = costoProm
        ' Precio base a cantidad 1.
        nueva("precio_lista_base") = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, precioListaId, 1D)
        detalle.Rows.Add(nueva)
        RecalcularRenglon(nueva)
        If modoDetalleCaja Then RepreciarDetalle(articuloId, Nothing)
        RecalcularTotales()
        DesplazarGridAlFinal()
        txtCantidad.Clear()
    End Sub
    ''' <summary>
    ''' Selecciona la última fila del grid para que quede visible y devuelve el
    ''' foco al control que estaba activo.
    ''' </summary>
    Private Sub DesplazarGridAlFinal()
        If grid.Rows.Count = 0 Then Return
        ' Setting CurrentCell on the codigo column raises GridCurrentCellChanged, which cancels
        ' any cell edit in progress, so the previously active control is captured first and
        ' refocused afterwards.
        Dim activo = Me.ActiveControl
        Dim ultimoIndice = grid.Rows.Count - 1
        ' Se limpia la selección y se posiciona la celda actual en la última fila.
        grid.ClearSelection()
        grid.CurrentCell = grid.Rows(ultimoIndice).Cells("codigo")
        grid.Rows(ultimoIndice).Selected = True
        If activo IsNot Nothing AndAlso Not activo.IsDisposed Then activo.Focus()
    End Sub
    ''' <summary>
    ''' Selección de una celda del grid. Si es de cantidad o precio, la prepara
    ''' para editarse con el teclado táctil y pone el foco en txtCantidad; si no,
    ''' cancela la edición en curso.
    ''' </summary>
    Private Sub GridCurrentCellChanged(sender As Object, e As EventArgs)
        Dim celda = grid.CurrentCell
        ' A null cell or the grid's new-row placeholder counts as no row and cancels the edit.
        Dim filaVista = TryCast(If(celda Is Nothing OrElse celda.OwningRow.IsNewRow, Nothing, celda.OwningRow.DataBoundItem), DataRowView)
        Dim nombreColumna = If(celda Is Nothing, Nothing, celda.OwningColumn?.Name)

        If filaVista Is Nothing OrElse (nombreColumna <> "cantidad" AndAlso nombreColumna <> "precio_unitario") Then
            CancelarEdicionCeldaGrid()
            Return
        End If

        ' Re-selecting the cell already being edited keeps the text typed so far.
        If Not ReferenceEquals(filaEnEdicionGrid, filaVista.Row) OrElse columnaEnEdicionGrid <> nombreColumna Then
            LimpiarSeleccionArticulo()
            filaEnEdicionGrid = filaVista.Row
            columnaEnEdicionGrid = nombreColumna
            txtCantidad.Clear()
            btnAceptarCeldaGrid.Visible = True
            tecladoCantidad.TextoAsociado = txtCantidad
            txtCantidad.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Enter sobre txtCantidad: aplica la edición de celda en curso.
    ''' </summary>
    Private Sub TxtCantidadKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso filaEnEdicionGrid IsNot Nothing Then
            e.SuppressKeyPress = True
            TerminarEdicionCeldaGrid(sender, e)
        End If
    End Sub


    ''' <summary>
    ''' Acepta el valor capturado en txtCantidad (vía teclado/Enter) y lo
    ''' aplica a la celda de cantidad o precio que estaba en edición.
    ''' </summary>
    Private Sub TerminarEdicionCeldaGrid(sender As Object, e As EventArgs)
        Dim valor As Decimal
        If filaEnEdicionGrid IsNot Nothing AndAlso
           Decimal.TryParse(txtCantidad.Text, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, valor) AndAlso valor > 0 Then
            Dim fila = filaEnEdicionGrid
            Dim columna = columnaEnEdicionGrid
            ' The flag stops GridCellValueChanged from running AplicarCambioCantidadOPrecio for
            ' this write; it is called once, explicitly, right after.
            actualizandoGrid = True
            fila(columna) = valor
            actualizandoGrid = False
            AplicarCambioCantidadOPrecio(fila, columna)
        End If

        CancelarEdicionCeldaGrid()
        ' Clearing CurrentCell raises GridCurrentCellChanged with no cell, which only repeats the
        ' cancellation.
        grid.CurrentCell = Nothing
        txtCantidad.Focus()
    End Sub

    Private Sub CancelarEdicionCeldaGrid()
        filaEnEdicionGrid = Nothing
        columnaEnEdicionGrid = Nothing
        btnAceptarCeldaGrid.Visible = False
        tecladoCantidad.TextoAsociado = txtCantidad
        txtCantidad.Clear()
    End Sub

    ''' <summary>
    ''' Aplica el repreciado y el recálculo de renglón tras cambiar la cantidad
    ''' o el precio de un DataRow (lo usan tanto la edición directa en la
    ''' cuadrícula como la edición con el teclado táctil).
    ''' </summary>
    Private Sub AplicarCambioCantidadOPrecio(fila As DataRow, nombreColumna As String)
        ' La cantidad o el precio se cambiaron a mano: el precio guardado y el
        ' aviso del ticket ya no aplican.
        fila("precio_guardado") = DBNull.Value
        fila("aviso_ticket") = DBNull.Value

        If nombreColumna = "cantidad" Then
            ' Se pide al servidor el precio que corresponde a la nueva cantidad.
            Dim artId1 As Integer = Convert.ToInt32(fila("articulo_id"))
            Dim cantBase1 As Decimal
            ' Convert.ToString and TryParse both use the current culture, so the round trip is
            ' consistent; an invalid or non-positive quantity becomes 1 and is written back.
            If Not Decimal.TryParse(Convert.ToString(fila("cantidad")), cantBase1) OrElse cantBase1 <= 0 Then cantBase1 = 1D
            Dim unidadId1 As Integer? = Nothing
            If Not IsDBNull(fila("unidad_id")) Then unidadId1 = Convert.ToInt32(fila("unidad_id"))
            Dim nuevoPrecio As Decimal = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(artId1, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantBase1, unidadId1, ClienteActualId())
            actualizandoGrid = True
            fila("cantidad") = cantBase1
            fila("precio_unitario") = nuevoPrecio
            fila("precio_catalogo") = nuevoPrecio
            actualizandoGrid = False
            RepreciarPorTotal(artId1, unidadId1, Nothing)
        ElseIf nombreColumna = "precio_unitario" AndAlso modoDetalleCaja AndAlso Not IsDBNull(fila("articulo_id")) Then
            Dim uId = If(IsDBNull(fila("unidad_id")), Nothing, CType(Convert.ToInt32(fila("unidad_id")), Integer?))
            RepreciarPorTotal(Convert.ToInt32(fila("articulo_id")), uId, Convert.ToDecimal(fila("precio_unitario")))
        End If
        RecalcularRenglon(fila)
        RecalcularTotales()
    End Sub

    Private Sub GridCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Negative row indexes come from header cells; the flag prevents re-entry while code
        ' writes the row.
        If actualizandoGrid OrElse e.RowIndex < 0 Then Return
        Dim nombreColumna = grid.Columns(e.ColumnIndex).Name
        If nombreColumna <> "cantidad" AndAlso nombreColumna <> "precio_unitario" Then Return
        ' The DataRow is taken from the grid row's bound item, so sorting or deleted rows do not
        ' shift which row is updated.
        Dim filaVista = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If filaVista Is Nothing Then Return
        AplicarCambioCantidadOPrecio(filaVista.Row, nombreColumna)
    End Sub

#End Region

#Region "Métodos"


    Private Sub CargarTiposDocumento()
        ' The list requested depends on whether this box collects payment.
        Dim dt = ClienteApi.ObtenerTiposParaVenta(Not cobraEstaCaja)
        cboTipoDocumento.DataSource = dt
        cboTipoDocumento.DisplayMember = "nombre"
        cboTipoDocumento.ValueMember = "codigo"

        If cobraEstaCaja Then
            ' Esta caja cobra: se preselecciona el tipo VS0201 si está en la
            ' lista; si no, se queda en el primer tipo disponible.
            Dim filas = dt.Rows.Cast(Of DataRow).ToList()
            Dim idx = filas.FindIndex(Function(d) d("codigo").ToString() = "VS0201")
            If idx >= 0 Then cboTipoDocumento.SelectedIndex = idx
        Else
            ' Esta caja no cobra: se usa el primer tipo de la lista y se
            ' inhabilita el combo.
            If dt.Rows.Count > 0 Then cboTipoDocumento.SelectedIndex = 0
            cboTipoDocumento.Enabled = False
        End If
    End Sub

    Private Sub TipoDocumentoCambio(sender As Object, e As EventArgs)
        ' Assigning DataSource before ValueMember raises this handler while SelectedValue is still
        ' a DataRowView; that call is skipped and the real code arrives once ValueMember is set.
        If cboTipoDocumento.SelectedValue Is Nothing OrElse TypeOf cboTipoDocumento.SelectedValue Is DataRowView Then Return

        tipoDocumentoActual = ClienteApi.ObtenerTipoDocumento(cboTipoDocumento.SelectedValue.ToString())
        ' El rótulo del botón depende de si esta caja cobra y de si el tipo de
        ' documento afecta o no a la caja.
        Dim rotuloBoton = If(Not cobraEstaCaja, "Generar ticket (F12)",
                             If(tipoDocumentoActual.AfectaCaja, "Cobrar (F12)", "Generar documento (F12)"))
        ConfigurarBotonCuadrado(btnCobrar, rotuloBoton, ColumnaBoton(3), FilaBoton1)
        btnCobrar.BackColor = Color.FromArgb(39, 174, 96)
        btnCobrar.ForeColor = Color.White

        ' Al cambiar el tipo de documento se recalculan todos los renglones del
        ' carrito en un solo viaje al servidor.
        If detalle Is Nothing Then Return
        ' Deleted rows are excluded because reading their fields throws.
        Dim renglones = detalle.Rows.Cast(Of DataRow)().Where(Function(f) f.RowState <> DataRowState.Deleted).ToList()
        If renglones.Count = 0 Then Return

        RecalcularRenglonesLote(renglones)
        RecalcularTotales()
    End Sub

    Private Function ObtenerTipoDocumentoVenta() As TipoDocumentoInfo
        ' Loads the type on demand by running the change handler; it stays Nothing if the combo
        ' has no selected value.
        If tipoDocumentoActual Is Nothing Then TipoDocumentoCambio(Nothing, EventArgs.Empty)
        Return tipoDocumentoActual
    End Function

    Private Function CodigoTipoParaRedondeo() As String
        ' Unlike ObtenerTipoDocumentoVenta this never loads the type, so lines recalculated before
        ' a type is chosen send Nothing.
        Return If(tipoDocumentoActual Is Nothing, Nothing, tipoDocumentoActual.Codigo)
    End Function

    ''' <summary>
    ''' Empaqueta los precios de venta y de lista vigente de los renglones
    ''' y deja que el servidor decida si son candidatos al permiso de
    ''' <c>CAMBIO_PRECIO</c> (ver <see cref="ClienteApi.EvaluarCambiosPrecio"/>).
    ''' </summary>
    Private Function EvaluarCandadoPrecio(filas As List(Of DataRow)) As List(Of Boolean)
        ' An empty list skips the server call; callers read the result by position, so it must
        ' stay aligned with filas.
        If filas.Count = 0 Then Return New List(Of Boolean)

        Return ClienteApi.EvaluarCambiosPrecio(filas.Select(Function(f) As RenglonPrecioDTO
                                                                 Dim esKit = EsFilaDeKit(f)
                                                                 Return New RenglonPrecioDTO With {
                                                                     .ArticuloId = Convert.ToInt32(f("articulo_id")),
                                                                     .UnidadId = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))),
                                                                     .PrecioLista = If(esKit, PrecioEfectivo(f), Convert.ToDecimal(f("precio_catalogo"))),
                                                                     .PrecioVenta = If(esKit, PrecioEfectivo(f), Convert.ToDecimal(f("precio_unitario")))}
                                                             End Function).ToList())
    End Function

    ''' <summary>
    ''' Pide la autorización CAMBIO_PRECIO para los renglones con precio
    ''' cambiado. Retorna <c>False</c> — bloquea el cobro del ticket — cuando
    ''' no se autoriza (se restauran los precios de lista).
    ''' </summary>
    Private Function ValidarCambiosPrecioPendientes(cajaId As Integer?) As Boolean
        ' State from a previous attempt is cleared so an earlier approval is never reused.
        fichaCambioPrecio = Nothing
        pendienteAutorizacionPrecio = Nothing

        ' When this box needs no authorization, changed rows are still recorded with the current
        ' user as approver, no prompt is shown, and the sale always proceeds.
        If Not ClienteApi.ExigeAutorizacionCambioPrecio(cajaId) Then
            ' Promotion rows are never evaluated as price changes.
            Dim cambiosSinAutorizacion = detalle.Rows.Cast(Of DataRow)().Where(Function(fila) Not EsFilaDePromocion(fila)).ToList()
            Dim resultadoSinAutorizacion = EvaluarCandadoPrecio(cambiosSinAutorizacion)
            Dim candidatosSinAutorizacion = cambiosSinAutorizacion.Where(Function(fila, indice) resultadoSinAutorizacion(indice)).ToList()
            If candidatosSinAutorizacion.Count > 0 Then
                pendienteAutorizacionPrecio = (Sesion.UsuarioActualID, Sesion.NombreUsuarioActual & " (caja sin clave)", candidatosSinAutorizacion)
            End If
            Return True
        End If

        Dim cambios = detalle.Rows.Cast(Of DataRow)().Where(Function(fila) Not EsFilaDePromocion(fila)).ToList()
        Dim resultado = EvaluarCandadoPrecio(cambios)
        Dim candidatos = cambios.Where(Function(fila, indice) resultado(indice)).ToList()

        If candidatos.Count = 0 Then Return True

        Dim tipo = ObtenerTipoDocumentoVenta()
        Dim resultadoPermiso = MotorAutorizacionesPos.SolicitarAutorizacion(True, "CAMBIO_PRECIO",
            "Cambios de precio en el ticket:" & Environment.NewLine &
            String.Join(Environment.NewLine, candidatos.Select(Function(f)
                                                                    Return "  " & f("codigo").ToString() & " " & f("descripcion").ToString() &
                                                                        ": lista " & Convert.ToDecimal(f("precio_catalogo")).ToString("N2") &
                                                                        " -> venta " & Convert.ToDecimal(f("precio_unitario")).ToString("N2") &
                                                                        If(Convert.ToDecimal(f("costo_promedio")) > 0D, " (costo " & Convert.ToDecimal(f("costo_promedio")).ToString("N2") & ")", "")
                                                                End Function)),
            tipo?.Id, tipo?.Codigo, Nothing, Nothing, Nothing, Nothing, "CAMBIO_PRECIO_VENTA", Sesion.SucursalPrincipalID, False)

        If Not resultadoPermiso.Autorizado Then
            ' No autorizado: se restauran en el grid los precios de lista y no
            ' se puede cobrar el ticket.
            actualizandoGrid = True
            For Each fila In candidatos
                fila("precio_unitario") = fila("precio_catalogo")
            Next
            actualizandoGrid = False
            For Each fila In candidatos
                RecalcularRenglon(fila)
            Next
            RecalcularTotales()
            MessageBox.Show("Cambios de precio no autorizados. Se restauraron los precios de lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' An authorized result is expected to carry the approving user's id.
        pendienteAutorizacionPrecio = (resultadoPermiso.UsuarioAutorizoId.Value, resultadoPermiso.UsuarioAutorizoNombre, candidatos)
        ' Se guarda la ficha de la aprobación.
        fichaCambioPrecio = resultadoPermiso.Ficha
        Return True
    End Function

    ''' <summary>
    ''' Limpia el estado del permiso de cambio de precio pendiente.
    ''' </summary>
    Private Sub RegistrarHistorialCambiosPrecio(documentoId As Long, cajaId As Integer?)
        pendienteAutorizacionPrecio = Nothing
        fichaCambioPrecio = Nothing
    End Sub
    Private Sub RecalcularRenglon(fila As DataRow)
        ' Cantidad, precio, descuento manual e importe explícito de descuento se mandan al servidor
        ' para que recalcule el detalle del renglón.
        Dim linea = New LineaVentaDTO With {
            .ArticuloId = Convert.ToInt32(fila("articulo_id")),
            .AlmacenId = Convert.ToInt32(fila("almacen_id")),
            .UnidadId = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(fila("unidad_id"))),
            .Cantidad = Convert.ToDecimal(fila("cantidad")),
            .PrecioUnitario = Convert.ToDecimal(fila("precio_unitario")),
            .DescuentoPct = Convert.ToDecimal(fila("descuento_pct")),
            .DescuentoImporteExplicito = DescuentoKitDeFila(fila)}
        ' Inside this method detalle is the server result for the single line sent, not the cart
        ' table; the batch call returns one result per line in order, hence (0).
        Dim detalle = ClienteApi.CalcularDetalleVentaLote(New List(Of LineaVentaDTO) From {linea}, Sesion.SucursalPrincipalID, CodigoTipoParaRedondeo(), ClienteActualId())(0)

        actualizandoGrid = True
        fila("descuento_importe") = detalle.DescuentoImporte
        ' All five tax amounts are stored together in a single column.
        fila("impuesto_importe") = detalle.ImpuestoImporte + detalle.Impuesto2Importe + detalle.Impuesto3Importe + detalle.Impuesto4Importe + detalle.Impuesto5Importe
        fila("total_linea") = detalle.TotalLinea
        ' Margin is taken from the effective price, not directly from precio_unitario.
        fila("margen_pct") = AutorizacionCambiosPrecioPos.MargenDesdePrecio(Convert.ToDecimal(fila("costo_promedio")), PrecioEfectivo(fila), modoMargen)
        actualizandoGrid = False
    End Sub


#End Region

End Class
