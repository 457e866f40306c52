Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

    Private pendienteAutorizacionPrecio As (ArticuloId As Integer, Descripcion As String, Filas As List(Of DataRow))?


    Private Sub NuevaVenta()
        detalle.Rows.Clear()
        ' The cart reference is cleared so the next sale does not reuse it.
        genCarrito = Nothing
        RecalcularTotales()
        ' Index 0 is the general public client.
        cboCliente.SelectedIndex = 0

        ' El almacen se deja donde este; el surtidor, si hay, vuelve al
        ' primero para el siguiente ticket.
        If cajaPideSurtidor AndAlso cboSurtidor.Items.Count > 0 Then cboSurtidor.SelectedIndex = 0

        LimpiarSeleccionArticulo()
        txtCodigo.Clear()

        ' La nueva venta recarga el surtido del almacen elegido.
        Try
            CargarProductos()
        Catch
        End Try

        txtCantidad.Focus()
    End Sub

    Private ReadOnly Property CajaSesionIdTickets As Long Implements IVentaConTickets.CajaSesionIdTickets
        Get
            Return cajaSesionTicketsId
        End Get
    End Property

    Private ReadOnly Property AlmacenIdTickets As Integer Implements IVentaConTickets.AlmacenIdTickets
        Get
            ' Without a selected warehouse this is 0.
            Return ObtenerAlmacenSeleccionado().GetValueOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' DeshacerPromociones runs first and changes the grid itself; promotion rows are then left
    ''' out, so a saved or held ticket carries only the rows the cashier entered.
    ''' </summary>
    Private Function RenglonesVivos() As List(Of DataRow)
        DeshacerPromociones()
        Return detalle.Rows.Cast(Of DataRow).
        Where(Function(f) f.RowState <> DataRowState.Deleted AndAlso Not EsFilaDePromocion(f)).ToList()
    End Function


    Private Function TicketParaGuardar() As GuardarTicketAbiertoRequestDTO Implements IVentaConTickets.TicketParaGuardar
        Dim filas = RenglonesVivos()
        ' Nothing is returned when there are no live rows, so an empty sale is never saved.
        If filas.Count = 0 Then Return Nothing

        Dim dto As New GuardarTicketAbiertoRequestDTO With {.ClienteId = ObtenerClienteSeleccionado()}
        For Each f In filas
            dto.Renglones.Add(New TicketRenglonDTO With {
            .ArticuloId = Convert.ToInt32(f("articulo_id")),
            .UnidadId = If(IsDBNull(f("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(f("unidad_id"))),
            .Cantidad = Convert.ToDecimal(f("cantidad")),
            .Precio = Convert.ToDecimal(f("precio_unitario")),
            .PrecioCatalogo = If(IsDBNull(f("precio_catalogo")), CType(Nothing, Decimal?), Convert.ToDecimal(f("precio_catalogo"))),
            .Codigo = f("codigo").ToString(),
            .Descripcion = f("descripcion").ToString(),
            .KitArticuloId = If(IsDBNull(f("kit_articulo_id")), CType(Nothing, Integer?), Convert.ToInt32(f("kit_articulo_id"))),
            .KitGrupo = If(IsDBNull(f("kit_grupo")), CType(Nothing, Integer?), Convert.ToInt32(f("kit_grupo")))
        })
            ' The total adds up the line totals already computed in the grid; nothing is
            ' recalculated here.
            dto.Total += Convert.ToDecimal(f("total_linea"))
        Next
        Return dto
    End Function

    Private Function FotoLocal() As TicketEnMemoria Implements IVentaConTickets.FotoLocal
        Dim filas = RenglonesVivos()
        If filas.Count = 0 Then Return Nothing

        ' Clone copies only the table structure; the live rows are then imported with their
        ' values.
        Dim copia = detalle.Clone()
        Dim total As Decimal = 0
        For Each f In filas
            copia.ImportRow(f)
            total += Convert.ToDecimal(f("total_linea"))
        Next

        Dim clienteId = ObtenerClienteSeleccionado()
        Return New TicketEnMemoria With {
        .Nombre = If(clienteId.HasValue, cboCliente.Text, ""),
        .Total = total,
        .ClienteId = clienteId,
        .Renglones = filas.Count,
        .Foto = copia
    }
    End Function

    ' Botón "Por surtir": carga al ticket un pedido de caja o una orden de
    ' entrega. El pedido siembra renglones vinculados a su detalle; la orden
    ' agrega los artículos y los marca con la orden.
    Private Sub AbrirPedidosPorSurtir(sender As Object, e As EventArgs)
        Dim almacenId = ObtenerAlmacenSeleccionado()
        If Not almacenId.HasValue Then
            MessageBox.Show(Me, "Selecciona un almacen antes de cargar un pedido.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Rows.Count also counts rows marked deleted, so any row still in the table blocks
        ' loading.
        If detalle.Rows.Count > 0 Then
            MessageBox.Show(Me, "Cobra o limpia el ticket actual antes de cargar un pedido.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim elegido As PedidoCajaDTO
        Using dlg As New PedidosPorSurtirForm(almacenId.Value)
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse dlg.Elegido Is Nothing Then Return
            elegido = dlg.Elegido
        End Using

        MostrarPaginaBotones(1)

        If Not FijarCliente(elegido.ClienteId) Then
            MessageBox.Show(Me, "El cliente del pedido ya no esta disponible en esta caja.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim apartado = elegido.Tipo = "ORDEN"
        Dim agregados As New List(Of DataRow)
        For Each r In elegido.Renglones
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(r.ArticuloId)
            If info Is Nothing Then Continue For

            Dim unidadId = If(r.UnidadId, info.UnidadBaseId)
            ' Only a valid alternate unit (id and factor above zero) scales the cost. With a
            ' factor of 12, an average cost of 3 per base unit becomes 36 per alternate unit; any
            ' other case uses 1.
            Dim factor As Decimal =
                If(info.UnidadAltId > 0 AndAlso unidadId = info.UnidadAltId AndAlso info.FactorConversion > 0,
                   info.FactorConversion, 1D)

            If apartado Then
                ' Orden de entrega: el artículo entra por la ruta normal con la
                ' cantidad y unidad de la línea de la orden.
                AgregarArticuloConUnidad(r.ArticuloId, r.Cantidad, unidadId, factor)

                ' Every row of the article gets the order id, including rows of that article added
                ' by earlier lines of the same order.
                For Each fila As DataRow In detalle.Rows
                    ' Se sella la orden a todas las filas de ese artículo.
                    If Convert.ToInt32(fila("articulo_id")) = r.ArticuloId Then
                        fila("orden_hermana_id") = elegido.Id
                    End If
                Next
                ' Order lines go through AgregarArticuloConUnidad and are not added to the batch
                ' recalculated below.
                Continue For
            End If

            ' PEDIDO_CAJA: renglón ANCLADO y amarrado a la unidad del pedido.
            ' Precio y descuento vienen del pedido; sin meter la mano.
            Dim f = detalle.NewRow()
            f("articulo_id") = r.ArticuloId
            f("almacen_id") = almacenId.Value
            f("unidad_id") = unidadId
            f("codigo") = r.Codigo
            f("descripcion") = r.Articulo
            f("cantidad") = r.Cantidad
            f("precio_unitario") = r.PrecioUnitario.GetValueOrDefault()
            ' Catalog price and list base are set to the order price, so the order price is taken
            ' as the catalog price. A missing price becomes 0.
            f("precio_catalogo") = r.PrecioUnitario.GetValueOrDefault()
            f("precio_lista_base") = r.PrecioUnitario.GetValueOrDefault()
            f("descuento_pct") = r.DescuentoPct
            ' The cost is stored per chosen unit, because the margin is later computed from it
            ' against the unit price.
            f("costo_promedio") = info.CostoPromedio * factor
            ' These zeros are placeholders until RecalcularRenglonesLote fills them for the whole
            ' batch.
            f("descuento_importe") = 0D
            f("impuesto_importe") = 0D
            f("total_linea") = 0D
            f("margen_pct") = 0D
            f("detalle_referencia_id") = r.DetalleReferenciaId.Value
            f("pedido_id") = elegido.Id
            ' The pending quantity and unit recorded here are what ReferenciaDePedido later
            ' compares against to keep or drop the link to the order.
            f("pendiente_pedido") = r.Cantidad
            f("unidad_pedido") = unidadId
            detalle.Rows.Add(f)
            agregados.Add(f)
        Next

        RecalcularRenglonesLote(agregados)
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    ' Vincula el renglón a la cantidad del pedido: la referencia solo es válida
    ' si la cantidad no rebasa lo pendiente y la unidad coincide. Si no, la
    ' venta queda desvinculada del pedido.
    Private Shared Function ReferenciaDePedido(fila As DataRow) As Long?
        If fila.RowState = DataRowState.Deleted Then Return Nothing
        If IsDBNull(fila("detalle_referencia_id")) Then Return Nothing

        ' A missing unit counts as 0 on both sides, so a row and an order that both lack a unit
        ' still match.
        Dim unidad = If(IsDBNull(fila("unidad_id")), 0, Convert.ToInt32(fila("unidad_id")))
        Dim unidadPedido = If(IsDBNull(fila("unidad_pedido")), 0, Convert.ToInt32(fila("unidad_pedido")))
        If unidad <> unidadPedido Then Return Nothing

        Dim cantidad = Convert.ToDecimal(fila("cantidad"))
        Dim pendiente = Convert.ToDecimal(fila("pendiente_pedido"))
        ' The quantity may equal what is pending but not exceed it. With 5 pending, 5 keeps the
        ' link and 6 drops it.
        If cantidad > pendiente Then Return Nothing

        Return Convert.ToInt64(fila("detalle_referencia_id"))
    End Function

    ' IVentaConTickets: deja la venta en blanco sin cobrarla.
    Private Sub LimpiarVentaSinCobrar() Implements IVentaConTickets.LimpiarVentaSinCobrar
        detalle.Rows.Clear()
        pendienteAutorizacionPrecio = Nothing
        fichaBajoCosto = Nothing
        cboCliente.SelectedIndex = 0
        LimpiarSeleccionArticulo()
        txtCodigo.Clear()
        RecalcularTotales()
        txtCantidad.Focus()
    End Sub

    ' Fija el cliente del ticket; el Público general va primero en la lista.
    ' Cliente ausente deja a Público.
    ' False si el cliente ya no está disponible en esta caja.
    Private Function FijarCliente(clienteId As Integer?) As Boolean
        If Not clienteId.HasValue Then
            cboCliente.SelectedIndex = 0
            Return True
        End If
        ' The check below confirms that the combo actually landed on that id; if it did not, the
        ' result is False.
        cboCliente.SelectedValue = clienteId.Value
        Return cboCliente.SelectedValue IsNot Nothing AndAlso
            Convert.ToInt32(cboCliente.SelectedValue) = clienteId.Value
    End Function


    Private Sub CargarFotoLocal(ticket As TicketEnMemoria) Implements IVentaConTickets.CargarFotoLocal
        ' The sale is cleared first so the held rows are not mixed with what was on screen.
        LimpiarVentaSinCobrar()
        ' If the client is no longer available, the result is ignored here and the held ticket
        ' loads anyway.
        FijarCliente(ticket.ClienteId)

        ' ImportRow brings the stored amounts along, so only the ticket totals are recalculated,
        ' not each line.
        For Each f As DataRow In ticket.Foto.Rows
            detalle.ImportRow(f)
        Next

        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    Private Sub CargarDelServidor(ticket As TicketRetomadoDTO) Implements IVentaConTickets.CargarDelServidor
        LimpiarVentaSinCobrar()
        If Not FijarCliente(ticket.ClienteId) Then
            ' El cliente vuelve a Publico general y se avisa.
            cboCliente.SelectedIndex = 0
            ticket.Avisos.Add("El cliente del ticket ya no esta disponible: la venta queda a Publico en general.")
        End If

        Dim almacenId = ObtenerAlmacenSeleccionado()
        ' If no warehouse is selected, the method returns with the sale already cleared and the
        ' client already set.
        If Not almacenId.HasValue Then
            MessageBox.Show(Me, "Selecciona un almacen antes de retomar el ticket.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Renglones al grid. La cantidad vuelve en la unidad con que se
        ' registro, sin convertirse.
        Dim agregados As New List(Of DataRow)
        For Each r In ticket.Renglones
            Dim f = detalle.NewRow()
            f("articulo_id") = r.ArticuloId
            f("almacen_id") = almacenId.Value
            f("unidad_id") = If(r.UnidadId.HasValue, CType(r.UnidadId.Value, Object), DBNull.Value)
            f("codigo") = r.Codigo
            ' Kit headers show the kit code after the description.
            f("descripcion") = If(r.KitArticuloId.HasValue, $"{r.Descripcion}  [{r.KitCodigo}]", r.Descripcion)
            f("cantidad") = r.Cantidad
            f("precio_unitario") = r.Precio
            ' Con precio manual se conserva el precio de catalogo original.
            f("precio_catalogo") = If(r.PrecioManual, r.PrecioCatalogo, r.Precio)
            ' La base de lista con la que se calculan las promociones.
            f("precio_lista_base") = r.PrecioListaBase
            f("descuento_pct") = r.DescuentoPct
            f("costo_promedio") = r.CostoPromedio
            f("descuento_importe") = 0D
            f("impuesto_importe") = 0D
            f("total_linea") = 0D
            f("margen_pct") = 0D
            If r.KitArticuloId.HasValue Then
                ' La cabecera de kit retoma también su grupo; si no lo trae,
                ' se le asigna uno nuevo.
                f("kit_articulo_id") = r.KitArticuloId.Value
                ' The next kit group is drawn only when the ticket brings no group of its own.
                f("kit_grupo") = If(r.KitGrupo, SiguienteGrupoKit())
                f("kit_descuento") = r.DescuentoImporte
            End If
            ' El precio guardado con el ticket.
            f("precio_guardado") = r.PrecioGuardado
            f("aviso_ticket") = If(r.Aviso, "")
            detalle.Rows.Add(f)
            agregados.Add(f)
        Next

        RecalcularRenglonesLote(agregados)
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    ' Superficie QA: carga un ticket retomado por la misma ruta que el
    ' botón Retomar.
    Public Sub QaRetomar(ticket As TicketRetomadoDTO)
        CargarDelServidor(ticket)
    End Sub

    ' Superficie QA: el total a cobrar tal como lo muestra la etiqueta.
    Public ReadOnly Property QaTotalTexto As String
        Get
            Return lblTotal.Text
        End Get
    End Property

    ' Superficie QA: los importes de cada renglón del grid a cuatro
    ' decimales (precio/total), por renglón en orden.
    Public ReadOnly Property QaImportes As String
        Get
            Return String.Join(" ; ",
                detalle.Rows.Cast(Of DataRow).
                Select(Function(f) Convert.ToDecimal(f("precio_unitario")).ToString("0.0000", Globalization.CultureInfo.InvariantCulture) &
                       "/" & Convert.ToDecimal(f("total_linea")).ToString("0.0000", Globalization.CultureInfo.InvariantCulture)))
        End Get
    End Property

    ' Superficie QA: renglones en el grid.
    Public ReadOnly Property QaRenglones As Integer
        Get
            Return detalle.Rows.Count
        End Get
    End Property

    ' Recalcula los renglones de un lote en una sola llamada. Usado al sembrar
    ' un pedido entero y al retomar un ticket completo.
    Private Sub RecalcularRenglonesLote(filas As List(Of DataRow))
        ' An empty batch returns before any call to the API.
        If filas.Count = 0 Then Return

        Dim lineas = filas.Select(
            Function(fila) New LineaVentaDTO With {
                .ArticuloId = Convert.ToInt32(fila("articulo_id")),
                .AlmacenId = Convert.ToInt32(fila("almacen_id")),
                .UnidadId = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(fila("unidad_id"))),
                .Cantidad = Convert.ToDecimal(fila("cantidad")),
                .PrecioUnitario = Convert.ToDecimal(fila("precio_unitario")),
                .DescuentoPct = Convert.ToDecimal(fila("descuento_pct")),
                .DescuentoImporteExplicito = DescuentoKitDeFila(fila)}).ToList()

        Dim calculados = ClienteApi.CalcularDetalleVentaLote(lineas, Sesion.SucursalPrincipalID,
                                                             CodigoTipoParaRedondeo(), ClienteActualId())

        ' The flag is raised while the computed columns are written, so grid handlers can tell
        ' these writes from the cashier's edits.
        actualizandoGrid = True
        ' The results are paired with the rows by position, so CalcularDetalleVentaLote must
        ' return one result per line, in the same order as the list sent.
        For i = 0 To filas.Count - 1
            Dim r = calculados(i)
            Dim fila = filas(i)
            fila("descuento_importe") = r.DescuentoImporte
            ' The line keeps a single tax amount: the five taxes returned are added together here.
            fila("impuesto_importe") = r.ImpuestoImporte + r.Impuesto2Importe + r.Impuesto3Importe + r.Impuesto4Importe + r.Impuesto5Importe
            fila("total_linea") = r.TotalLinea
            fila("margen_pct") = AutorizacionCambiosPrecioPos.MargenDesdePrecio(Convert.ToDecimal(fila("costo_promedio")), PrecioEfectivo(fila), modoMargen)
        Next
        actualizandoGrid = False

    End Sub

End Class
