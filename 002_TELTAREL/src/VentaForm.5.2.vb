Imports TELTAREL.Core.Auth
Imports TELTAREL.Core.Guardian

Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets


    ' Sesion persistida de tickets abiertos.


    ' Capacidades operativas de la caja del turno (para el menu Inventarios).


    ' Modo carrito compartido (GEN): el turno en el que se cargan las ventas.
    ' Nothing = ninguno elegido.


    Private Sub NuevaVenta()
        detalle.Rows.Clear()
        ' The shared cart turn is dropped with each new sale.
        genCarrito = Nothing
        RecalcularTotales()
        cboCliente.SelectedIndex = 0
        If cajaPideSurtidor AndAlso cboSurtidor.Items.Count > 0 Then cboSurtidor.SelectedIndex = 0
        LimpiarSeleccionArticulo()
        txtCodigo.Clear()

        Try
            CargarProductos()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los productos: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        txtCantidad.Focus()
    End Sub


    ' --- Tickets abiertos (sesion persistida) ---

    Private ReadOnly Property CajaSesionIdTickets As Long Implements IVentaConTickets.CajaSesionIdTickets
        Get
            Return cajaSesionTicketsId
        End Get
    End Property
    Private ReadOnly Property AlmacenIdTickets As Integer Implements IVentaConTickets.AlmacenIdTickets
        Get
            ' With no warehouse selected this reports 0.
            Return ObtenerAlmacenSeleccionado().GetValueOrDefault()
        End Get
    End Property

    ' Renglones vivos del ticket actual (sin los eliminados del grid ni las lineas
    ' de promocion). Deshace las promociones antes de filtrar.
    Private Function RenglonesVivos() As List(Of DataRow)
        ' This is called for its effect on the live detail, so every save or snapshot undoes
        ' promotions on screen first.
        DeshacerPromociones()
        Return detalle.Rows.Cast(Of DataRow)() _
            .Where(Function(f) f.RowState <> DataRowState.Deleted AndAlso Not EsFilaDePromocion(f)) _
            .ToList()
    End Function

    ' Ticket actual en la forma del endpoint.
    Private Function TicketParaGuardar() As GuardarTicketAbiertoRequestDTO Implements IVentaConTickets.TicketParaGuardar
        Dim renglones = RenglonesVivos()
        ' An empty ticket yields Nothing rather than a request with no lines.
        If renglones.Count = 0 Then Return Nothing
        Dim ticket As New GuardarTicketAbiertoRequestDTO With {.ClienteId = ObtenerClienteSeleccionado()}
        For Each fila In renglones
            ticket.Renglones.Add(New TicketRenglonDTO With {
                .ArticuloId = Convert.ToInt32(fila("articulo_id")),
                .UnidadId = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), CType(Convert.ToInt32(fila("unidad_id")), Integer?)),
                .Cantidad = Convert.ToDecimal(fila("cantidad")),
                .Precio = Convert.ToDecimal(fila("precio_unitario")),
                .PrecioCatalogo = If(IsDBNull(fila("precio_catalogo")), CType(Nothing, Decimal?), CType(Convert.ToDecimal(fila("precio_catalogo")), Decimal?)),
                .Codigo = fila("codigo").ToString,
                .Descripcion = fila("descripcion").ToString,
                .KitArticuloId = If(IsDBNull(fila("kit_articulo_id")), CType(Nothing, Integer?), CType(Convert.ToInt32(fila("kit_articulo_id")), Integer?)),
                .KitGrupo = If(IsDBNull(fila("kit_grupo")), CType(Nothing, Integer?), CType(Convert.ToInt32(fila("kit_grupo")), Integer?))})
            ' The total adds up the total_linea values already calculated on the live rows,
            ' without recalculating them.
            ticket.Total += Convert.ToDecimal(fila("total_linea"))
        Next
        Return ticket
    End Function

    ' Foto local del ticket actual.
    Private Function FotoLocal() As TicketEnMemoria Implements IVentaConTickets.FotoLocal
        Dim renglones = RenglonesVivos()
        If renglones.Count = 0 Then Return Nothing
        ' Clone copies only the schema. ImportRow then copies each row's values and row state into
        ' it.
        Dim t = detalle.Clone()
        Dim total = 0D
        For Each fila In renglones
            t.ImportRow(fila)
            total += Convert.ToDecimal(fila("total_linea"))
        Next
        Dim clienteId = ObtenerClienteSeleccionado()
        ' Without a client the snapshot name is empty instead of the combo text.
        Return New TicketEnMemoria With {.Nombre = If(clienteId Is Nothing, "", cboCliente.Text),
                                         .Total = total, .ClienteId = clienteId,
                                         .Renglones = renglones.Count, .Foto = t}
    End Function

    Private Sub AbrirPedidosPorSurtir(sender As Object, e As EventArgs)
        ' Carga un pedido pendiente de surtir con su cliente y sus renglones.
        Dim almacen = ObtenerAlmacenSeleccionado()
        If Not almacen.HasValue Then
            MessageBox.Show(Me, "Selecciona un almacen antes de cargar un pedido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' This check also keeps the sibling-order tagging below from touching rows that were
        ' already on the ticket.
        If detalle.Rows.Count > 0 Then
            MessageBox.Show(Me, "Cobra o limpia el ticket actual antes de cargar un pedido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim elegido As PedidoCajaDTO
        Using dlg As New PedidosPorSurtirForm(almacen.Value)
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse dlg.Elegido Is Nothing Then Return
            elegido = dlg.Elegido
        End Using
        MostrarPaginaBotones(1)
        ' This returns before any row is added, so a client mismatch leaves the ticket empty.
        If Not FijarCliente(elegido.ClienteId) Then
            MessageBox.Show(Me, "El cliente del pedido ya no esta disponible en esta caja.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Un pedido en orden (ORDEN) se carga como ventas hermanas; los demas se
        ' cargan con la referencia a su renglon de pedido y la cantidad pendiente.
        Dim hermanas = elegido.Tipo = "ORDEN"
        Dim cargados As New List(Of DataRow)
        For Each r In elegido.Renglones
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(r.ArticuloId)
            ' Articles with no sale info are skipped, and the rest of the order still loads.
            If info Is Nothing Then Continue For
            Dim uid = If(r.UnidadId, info.UnidadBaseId)
            ' The factor applies only when the chosen unit is the alternate unit and its factor is
            ' positive. For example, a factor of 12 with an average cost of 2.50 gives a row cost
            ' of 30.00.
            Dim factor = If(info.UnidadAltId > 0 AndAlso uid = info.UnidadAltId AndAlso info.FactorConversion > 0, info.FactorConversion, 1D)
            If hermanas Then
                Dim antes = detalle.Rows.Count
                AgregarArticuloConUnidad(r.ArticuloId, r.Cantidad, uid, factor)
                ' The ticket was empty when the order was picked, so every row with this article
                ' id belongs to this order. Rows that were merged or split by the add step are all
                ' tagged too.
                For Each f As DataRow In detalle.Rows
                    If Convert.ToInt32(f("articulo_id")) = r.ArticuloId Then _
                        f("orden_hermana_id") = elegido.Id
                Next
                Continue For
            End If
            Dim fila = detalle.NewRow()
            fila("articulo_id") = r.ArticuloId
            fila("almacen_id") = almacen.Value
            fila("unidad_id") = uid
            fila("codigo") = r.Codigo
            fila("descripcion") = r.Articulo
            fila("cantidad") = r.Cantidad
            fila("precio_unitario") = r.PrecioUnitario.GetValueOrDefault()
            fila("precio_catalogo") = r.PrecioUnitario.GetValueOrDefault()
            fila("precio_lista_base") = r.PrecioUnitario.GetValueOrDefault()
            fila("descuento_pct") = r.DescuentoPct
            fila("costo_promedio") = info.CostoPromedio * factor
            fila("descuento_importe") = 0D
            fila("impuesto_importe") = 0D
            fila("total_linea") = 0D
            fila("margen_pct") = 0D
            ' Lines of an order that is not ORDEN must carry DetalleReferenciaId, because .Value
            ' throws on an empty Nullable.
            fila("detalle_referencia_id") = r.DetalleReferenciaId.Value
            fila("pedido_id") = elegido.Id
            ' The pending quantity and unit recorded here are what ReferenciaDePedido compares
            ' against later.
            fila("pendiente_pedido") = r.Cantidad
            fila("unidad_pedido") = uid
            detalle.Rows.Add(fila)
            cargados.Add(fila)
        Next
        RecalcularRenglonesLote(cargados)
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    Private Shared Function ReferenciaDePedido(ByVal fila As DataRow) As Long?
        ' Detalle del pedido al que surte un renglon vigente del ticket; no vale si se
        ' borro, cambio de unidad o excede lo pendiente.
        If fila.RowState = DataRowState.Deleted OrElse IsDBNull(fila("detalle_referencia_id")) Then Return Nothing
        ' A null unit maps to 0, so a row whose unit and order unit are both null still matches.
        Dim uid = If(IsDBNull(fila("unidad_id")), 0, Convert.ToInt32(fila("unidad_id")))
        Dim uped = If(IsDBNull(fila("unidad_pedido")), 0, Convert.ToInt32(fila("unidad_pedido")))
        If uid <> uped Then Return Nothing
        ' With 5 pending, a quantity of 5 keeps the reference and a quantity of 6 drops it.
        If Convert.ToDecimal(fila("cantidad")) > Convert.ToDecimal(fila("pendiente_pedido")) Then Return Nothing
        Return Convert.ToInt64(fila("detalle_referencia_id"))
    End Function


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

    ' Fija el cliente de un ticket cargado. Un ticket sin cliente cae a Publico en
    ' general (index 0). Devuelve si el cliente del ticket se pudo fijar.
    Private Function FijarCliente(clienteId As Integer?) As Boolean
        ' A ticket with no client counts as set once the combo is on index 0.
        If Not clienteId.HasValue Then cboCliente.SelectedIndex = 0 : Return True
        cboCliente.SelectedValue = clienteId.Value
        ' If the id is not in the combo's list, SelectedValue does not match it, and the result is
        ' False.
        Return cboCliente.SelectedValue IsNot Nothing AndAlso Convert.ToInt32(cboCliente.SelectedValue) = clienteId.Value
    End Function

    Private Sub CargarFotoLocal(ticket As TicketEnMemoria) Implements IVentaConTickets.CargarFotoLocal
        ' The sale is cleared before the client is set, so rows from the previous ticket never mix
        ' in.
        LimpiarVentaSinCobrar()
        FijarCliente(ticket.ClienteId)
        ' Por ser del mismo esquema, basta con importar sus regs.
        For Each r As DataRow In CType(ticket.Foto, DataTable).Rows
            detalle.ImportRow(r)
        Next
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub


    ' Carga un ticket retomado del servidor. Si su cliente ya no esta disponible se
    ' agrega un aviso al ticket.
    Private Sub CargarDelServidor(ticket As TicketRetomadoDTO) Implements IVentaConTickets.CargarDelServidor
        LimpiarVentaSinCobrar()
        ' The client is set before the warehouse check. Without a warehouse the method returns
        ' with the sale cleared and no rows loaded.
        If Not FijarCliente(ticket.ClienteId) Then
            cboCliente.SelectedIndex = 0
            ticket.Avisos.Add("El cliente del ticket ya no esta disponible: la venta queda a Publico en general.")
        End If
        Dim almacen = ObtenerAlmacenSeleccionado()
        If Not almacen.HasValue Then
            MessageBox.Show(Me, "Selecciona un almacen antes de retomar el ticket.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Detalle del ticket, ya con el precio y costo que trajo el servidor. El aviso
        ' de cada renglon se guarda en aviso_ticket.
        Dim cargados As New List(Of DataRow)
        For Each r In ticket.Renglones
            Dim fila = detalle.NewRow()
            fila("articulo_id") = r.ArticuloId
            fila("almacen_id") = almacen.Value
            fila("unidad_id") = If(r.UnidadId.HasValue, CObj(r.UnidadId.Value), DBNull.Value)
            fila("codigo") = r.Codigo
            fila("descripcion") = If(r.KitArticuloId.HasValue, r.Descripcion & "  [" & r.KitCodigo & "]", r.Descripcion)
            fila("cantidad") = r.Cantidad
            fila("precio_unitario") = r.Precio
            ' A manual price keeps its catalog price separately. Otherwise the catalog price
            ' equals the sale price.
            fila("precio_catalogo") = If(r.PrecioManual, CObj(r.PrecioCatalogo), r.Precio)
            fila("precio_lista_base") = r.PrecioListaBase
            fila("descuento_pct") = r.DescuentoPct
            fila("costo_promedio") = r.CostoPromedio
            fila("descuento_importe") = 0D
            fila("impuesto_importe") = 0D
            fila("total_linea") = 0D
            fila("margen_pct") = 0D
            If r.KitArticuloId.HasValue Then
                fila("kit_articulo_id") = r.KitArticuloId.Value
                ' A kit line without a group gets a new group number.
                fila("kit_grupo") = If(r.KitGrupo, CObj(SiguienteGrupoKit()))
                ' The kit discount is stored so the batch recalculation sends it as an explicit
                ' discount amount.
                fila("kit_descuento") = r.DescuentoImporte
            End If
            fila("precio_guardado") = r.PrecioGuardado
            fila("aviso_ticket") = If(r.Aviso, "")
            detalle.Rows.Add(fila)
            cargados.Add(fila)
        Next
        RecalcularRenglonesLote(cargados)
        RecalcularTotales()
        DesplazarGridAlFinal()
    End Sub

    ' Montaje para la simulacion de caja: retoma un ticket con la hoja ya traida. El
    ' QA lee el estado resultante por las propiedades publicas de abajo.
    Public Sub QaRetomar(ticket As TicketRetomadoDTO)
        CargarDelServidor(ticket)
    End Sub

    Public ReadOnly Property QaTotalTexto As String
        Get
            Return lblTotal.Text
        End Get
    End Property

    ' Estado del detalle para la simulacion: precio/total por renglon, en el orden
    ' del detalle.
    Public ReadOnly Property QaImportes As String
        Get
            ' Invariant culture with four decimals, so 12.5 and 25 print as "12.5000/25.0000".
            Return String.Join(" ; ", detalle.Rows.Cast(Of DataRow) _
                .Where(Function(f) f.RowState <> DataRowState.Deleted) _
                .Select(Function(f) Convert.ToDecimal(f("precio_unitario")).ToString("0.0000", Globalization.CultureInfo.InvariantCulture) &
                                    "/" & Convert.ToDecimal(f("total_linea")).ToString("0.0000", Globalization.CultureInfo.InvariantCulture)))
        End Get
    End Property
    Public ReadOnly Property QaRenglones As Integer
        Get
            ' This counts every row in detail, including promotion lines, unlike RenglonesVivos.
            Return detalle.Rows.Count
        End Get
    End Property

    Private Sub RecalcularRenglonesLote(ByVal filas As List(Of DataRow))
        ' Recalcula en un solo viaje los totales de las filas cargadas en lote (pedido,
        ' retome). El kit conserva su descuento explicito. El margen es informativo.
        If filas.Count = 0 Then Return
        Dim lineas = filas.Select(Function(fila) New LineaVentaDTO With {
            .ArticuloId = Convert.ToInt32(fila("articulo_id")),
            .AlmacenId = Convert.ToInt32(fila("almacen_id")),
            .UnidadId = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), CType(Convert.ToInt32(fila("unidad_id")), Integer?)),
            .Cantidad = Convert.ToDecimal(fila("cantidad")),
            .PrecioUnitario = Convert.ToDecimal(fila("precio_unitario")),
            .DescuentoPct = Convert.ToDecimal(fila("descuento_pct")),
            .DescuentoImporteExplicito = DescuentoKitDeFila(fila)}).ToList()
        ' One server call covers every row in the batch, instead of one call per row.
        Dim calculados = ClienteApi.CalcularDetalleVentaLote(lineas, Sesion.SucursalPrincipalID, CodigoTipoParaRedondeo(), ClienteActualId())
        ' The flag stays raised only while the computed columns are written back, and is lowered
        ' once all rows are done.
        actualizandoGrid = True
        For i = 0 To filas.Count - 1
            ' Results are matched by position, so the server must return one entry per line in the
            ' same order as filas.
            Dim det = calculados(i)
            Dim fila = filas(i)
            fila("descuento_importe") = det.DescuentoImporte
            ' All five tax amounts go into the single impuesto_importe column.
            fila("impuesto_importe") = det.ImpuestoImporte + det.Impuesto2Importe + det.Impuesto3Importe + det.Impuesto4Importe + det.Impuesto5Importe
            fila("total_linea") = det.TotalLinea
            ' The margin uses the row's average cost and effective price under the current margin
            ' mode.
            fila("margen_pct") = AutorizacionCambiosPrecioPos.MargenDesdePrecio(Convert.ToDecimal(fila("costo_promedio")), PrecioEfectivo(fila), modoMargen)
        Next
        actualizandoGrid = False
    End Sub

End Class
