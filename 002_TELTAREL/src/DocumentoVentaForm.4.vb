Partial Public Class DocumentoVentaForm
    Inherits Form

    ''' <summary>Pone los días de crédito desde el plazo del cliente y recalcula la fecha de
    ''' vencimiento a partir de hoy.</summary>
    ''' <param name="diasCredito">Días de crédito a fijar.</param>
    Private Sub FijarDiasYVencimiento(diasCredito As Integer)
        ' The flag stops the two change handlers from re-entering each other. Setting the days
        ' would otherwise run DiasCreditoCambio and rewrite the date, and setting the date would
        ' run VencimientoCambio.
        actualizandoFechaCredito = True
        ' Clamped because NumericUpDown.Value throws ArgumentOutOfRangeException outside
        ' Minimum..Maximum. The date on the next line uses the requested days, not the clamped
        ' ones.
        nudDiasCredito.Value = Math.Max(nudDiasCredito.Minimum, Math.Min(nudDiasCredito.Maximum, CDec(diasCredito)))
        dtpVencimiento.Value = Date.Today.AddDays(diasCredito)
        actualizandoFechaCredito = False
    End Sub

    ''' <summary>Si se mueve la fecha de vencimiento, se recalculan los días de crédito.</summary>
    Private Sub VencimientoCambio(sender As Object, e As EventArgs)
        If actualizandoFechaCredito Then Return
        ' Dates in the past give 0 days. Both sides are whole dates, so TotalDays is whole. A due
        ' date 10 days from today gives 10.
        Dim dias = CInt(Math.Max(0, (dtpVencimiento.Value.Date - Date.Today).TotalDays))
        ' Guarded so that changing the days here does not move the date again through
        ' DiasCreditoCambio.
        actualizandoFechaCredito = True
        nudDiasCredito.Value = Math.Max(nudDiasCredito.Minimum, Math.Min(nudDiasCredito.Maximum, CDec(dias)))
        actualizandoFechaCredito = False
    End Sub

    ''' <summary>Si se cambian los días de crédito a mano, la fecha de vencimiento se mueve a partir
    ''' de hoy en ese número de días.</summary>
    Private Sub DiasCreditoCambio(sender As Object, e As EventArgs)
        If actualizandoFechaCredito Then Return
        actualizandoFechaCredito = True
        ' AddDays takes a Double. Days typed in the control always count from today, not from the
        ' previous due date.
        dtpVencimiento.Value = Date.Today.AddDays(CDbl(nudDiasCredito.Value))
        actualizandoFechaCredito = False
    End Sub

    ''' <summary>Al cambiar de cliente restaura los precios guardados, y muestra RFC, crédito,
    ''' días de crédito con su vencimiento, datos de contacto, dirección de entrega y si está
    ''' suspendido.</summary>
    Private Sub ClienteCambio(sender As Object, e As EventArgs)
        usoCfdiElegido = ""
        ActualizarUsoCfdi()
        ' Puts back the prices saved in precioAntesDeHermana for the previous client. Deleted and
        ' detached rows are skipped, because a deleted row's fields cannot be read or written.
        For Each par In precioAntesDeHermana
            If par.Key.RowState <> DataRowState.Deleted AndAlso par.Key.RowState <> DataRowState.Detached Then
                par.Key("Precio") = par.Value
            End If
        Next
        ' Read before Clear, so the no-client path recomputes the total only when some price was
        ' actually restored.
        Dim teniaEfecto = precioAntesDeHermana.Count > 0
        precioAntesDeHermana.Clear()

        ' SelectedValue can be a DataRowView while the combo's binding is being set up. That case
        ' counts as no client, the same as Nothing.
        Dim clienteId = If(cboCliente.SelectedValue Is Nothing OrElse TypeOf cboCliente.SelectedValue Is DataRowView, 0,
            CInt(cboCliente.SelectedValue))
        If clienteId <= 0 Then
            If teniaEfecto Then ActualizarTotal()
            txtRFC.Text = "" : lblTelefono.Text = "Tel: -" : lblEmail.Text = "Email: -"
            lblDireccionCliente.Text = "Direccion: -" : lblSuspendido.Visible = False
            lblLimite.Text = "Limite: -" : lblSaldo.Text = "Saldo: -" : lblDisponible.Text = "Disponible: -"
            txtDireccionEntrega.Text = ""
            ' lblBajoCosto is not ReadOnly and can still be Nothing when this runs.
            If lblBajoCosto IsNot Nothing Then ActualizarResaltadoGrid()
            Return
        End If
        Dim info = ClienteApi.ObtenerClienteInfoParaDocumento(clienteId, 0)
        If info Is Nothing Then Return
        txtRFC.Text = info.Rfc
        lblLimite.Text = "Limite: " & info.LimiteCredito.ToString("N2")
        lblSaldo.Text = "Saldo: " & info.Saldo.ToString("N2")
        ' Available credit is limit minus balance. Limit 10,000 and balance 2,500 show 7,500.00.
        ' It goes negative when the balance is over the limit.
        lblDisponible.Text = "Disponible: " & (info.LimiteCredito - info.Saldo).ToString("N2")
        ' Replaces any due date chosen by hand with today plus the client's term.
        FijarDiasYVencimiento(info.PlazoCreditoDias)
        lblTelefono.Text = "Tel: " & If(String.IsNullOrEmpty(info.Telefono), "-", info.Telefono)
        lblEmail.Text = "Email: " & If(String.IsNullOrEmpty(info.Email), "-", info.Email)
        lblDireccionCliente.Text = "Direccion: " & If(String.IsNullOrWhiteSpace(info.Direccion), "-", info.Direccion)
        ' Falls back to the client's address when no delivery place is set.
        txtDireccionEntrega.Text = If(Not String.IsNullOrWhiteSpace(info.LugarEntrega), info.LugarEntrega, info.Direccion)
        lblSuspendido.Visible = info.BloqueaVenta
        ' Always recomputed, since prices may have been restored above and the client changed.
        ActualizarTotal()
    End Sub

    ''' <summary>Almacen actualmente seleccionado en el combo (o Nothing si el combo está
    ''' vacío).</summary>
    Private Function AlmacenSeleccionadoId() As Integer?
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return Nothing
        Return CInt(cboAlmacen.SelectedValue)
    End Function

    ''' <summary>Abre la búsqueda de artículos con el almacén elegido y agrega el artículo
    ''' seleccionado.</summary>
    Private Sub AgregarRenglon(sender As Object, e As EventArgs)
        ' The fourth argument is True when the company does not allow selling without stock.
        Using f As New BuscarArticuloForm("", AlmacenSeleccionadoId(), False,
                                          Not ClienteApi.PermiteVenderSinExistencia(Sesion.EmpresaActivaId), False, False)
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            AgregarArticuloPorId(f.SelectedArticuloId, f.SelectedUnidadId, f.SelectedCantidadUnidadBase)
        End Using
    End Sub

    ''' <summary>Captura rápida: Enter en el recuadro de "Buscar artículo" intenta primero el
    ''' artículo exacto (lo agrega sin abrir ventana); si no lo encuentra y el texto parece un
    ''' precio, lo pone como precio del renglón seleccionado; y si no, abre la ventana de
    ''' búsqueda con el texto ya capturado. Flecha abajo lleva el foco al grid.</summary>
    Private Sub AgregarPorCodigoKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Down Then
            ' SuppressKeyPress keeps the key from reaching the text box.
            e.SuppressKeyPress = True
            EnfocarGrid()
            Return
        End If
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        Dim texto = txtBuscarArticulo.Text.Trim()
        If texto.Length = 0 Then Return

        ' The exact article is tried before the price rule. A short code such as "1234" that
        ' matches an article is added, not taken as a price.
        Dim articuloId = BuscarArticuloExacto(texto)
        If articuloId.HasValue Then
            AgregarArticuloPorId(articuloId.Value)
            txtBuscarArticulo.Clear()
            Return
        End If

        Dim precio As Decimal
        ' Only positive amounts count as prices. Decimal.TryParse uses the current culture. Zero,
        ' negatives and text that does not parse fall through to the search window.
        If EsPrecioProbable(texto) AndAlso Decimal.TryParse(texto, precio) AndAlso precio > 0D Then
            CambiarPrecioRenglonSeleccionado(precio)
            txtBuscarArticulo.Clear()
            Return
        End If

        ' Si no, la ventana de búsqueda ya capturada con el texto.
        Using f As New BuscarArticuloForm(texto, AlmacenSeleccionadoId(), False,
                                          Not ClienteApi.PermiteVenderSinExistencia(Sesion.EmpresaActivaId), False, False)
            If f.ShowDialog(Me) = DialogResult.OK Then
                AgregarArticuloPorId(f.SelectedArticuloId, f.SelectedUnidadId, f.SelectedCantidadUnidadBase)
            End If
        End Using
        ' Cleared and refocused even when the search window is cancelled.
        txtBuscarArticulo.Clear()
        txtBuscarArticulo.Focus()
    End Sub

    ''' <summary>Lleva el foco al grid; si no hay celda actual cae en la columna Cantidad del
    ''' primer renglón. No hace nada si el grid está vacío.</summary>
    Private Sub EnfocarGrid()
        If grid.Rows.Count = 0 Then Return
        grid.Focus()
        ' Requires a column named "Cantidad" in the grid.
        If grid.CurrentCell Is Nothing Then grid.CurrentCell = grid.Rows(0).Cells("Cantidad")
    End Sub

    ''' <summary>El texto parece un precio si contiene un punto o tiene a lo más 6 caracteres.</summary>
    Private Shared Function EsPrecioProbable(texto As String) As Boolean
        ' "12.50" and "850" pass, and so does "abcdef" (6 characters). That one then fails
        ' TryParse and goes to the search window. "1234567" with no dot is never a price.
        Return texto.Contains(".") OrElse texto.Length <= 6
    End Function

    ''' <summary>Asigna el precio del renglón seleccionado en el grid y recalcula el total.</summary>
    ''' <param name="precioNuevo">Precio a asignar.</param>
    Private Sub CambiarPrecioRenglonSeleccionado(precioNuevo As Decimal)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un renglon en la tabla para cambiarle el precio.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The row is read from the grid row's bound item, so it matches whatever the grid order.
        Dim fila = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row
        ' Un renglon de paquete queda bloqueado, igual que al editar la celda.
        If EsFilaDeKit(fila) Then
            MessageBox.Show("Este renglon viene de un paquete y su precio ya trae repartido el descuento del paquete." & Environment.NewLine & Environment.NewLine &
                            "Para cambiarlo, quita el paquete y vuelve a agregarlo con la cantidad que necesites.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Compared at 4 decimals, so typing the same price again changes nothing and skips the
        ' recompute.
        If Math.Round(ConvertirDecimal(fila("Precio")), 4) = Math.Round(precioNuevo, 4) Then Return
        fila("Precio") = precioNuevo
        ActualizarTotal()
    End Sub

    ''' <summary>Busca un artículo exacto por el texto capturado; Nothing si no hay.</summary>
    Private Function BuscarArticuloExacto(texto As String) As Integer?
        Return ClienteApi.BuscarArticuloExacto(texto, False)
    End Function

    ''' <summary>Agrega un renglón con el artículo, con precio de la lista vigente y el descuento
    ''' del cliente. Si el artículo es un kit, lo expande en sus componentes.</summary>
    ''' <param name="unidadIdSeleccionada">Unidad en la que va el renglón; si coincide con la
    ''' alterna, el precio y el costo salen en esa unidad.</param>
    ''' <param name="cantidadUnidadBase">Cuánto equivale la unidad elegida en la unidad base
    ''' (1 por defecto).</param>
    Private Sub AgregarArticuloPorId(articuloId As Integer, Optional unidadIdSeleccionada As Integer? = Nothing,
                                     Optional cantidadUnidadBase As Decimal = 1D)
        Dim dt = TryCast(grid.DataSource, DataTable)
        ' El renglón entra siempre con cantidad 1; el usuario la cambia en el grid.
        Dim cantidadFraccion As Decimal = 1D
        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If info Is Nothing Then Return

        ' Si es un kit, lo expandimos en vez de meterlo como renglón suelto.
        If info.EsKit Then
            ' Kits are expanded with quantity 1, like any other added article.
            AgregarKit(articuloId, cantidadFraccion)
            Return
        End If

        ' Precio de lista de la sucursal; el descuento en cascada del cliente va aparte en
        ' DescuentoPct (0 si no hay cliente).
        Dim precio = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidadFraccion)
        Dim descuentoCliente As Decimal = 0
        ' The client discount applies only with a real client id above 0. Otherwise DescuentoPct
        ' stays 0.
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not (TypeOf cboCliente.SelectedValue Is DataRowView) AndAlso
           CInt(cboCliente.SelectedValue) > 0 Then descuentoCliente = ClienteApi.CalcularDescuentoCascadaCliente(CInt(cboCliente.SelectedValue))
        ' Unidad, precio y costo del renglón: los de la base, o convertidos a la alterna.
        Dim unidadVisible = info.UnidadBaseCodigo
        Dim precioUnidad = precio
        Dim costoUnidad = info.CostoPromedio
        If unidadIdSeleccionada.HasValue AndAlso unidadIdSeleccionada.Value = info.UnidadAltId Then
            unidadVisible = info.UnidadAltCodigo
            ' Price and cost are scaled to the alternate unit. 10.00 per base unit with 12 base
            ' units per alternate gives 120.0000.
            precioUnidad = Math.Round(precio * cantidadUnidadBase, 4)
            costoUnidad = Math.Round(info.CostoPromedio * cantidadUnidadBase, 4)
        End If
        ' Artículo con control auxiliar: se captura su desglose antes de agregarlo.
        Dim desglose As List(Of DesgloseAuxiliarDTO) = Nothing
        If ClienteApi.RequiereControlAuxiliar(articuloId) Then
            Using d As New ControlAuxiliarForm(info.Descripcion,
                                               ControlAuxiliarForm.ObjetivoEnBase(cantidadFraccion, unidadVisible,
                                                                                  info.UnidadAltCodigo,
                                                                                  info.FactorConversion),
                                               Nothing)
                ' Cancelling the breakdown adds no row at all.
                If d.ShowDialog(Me) <> DialogResult.OK Then Return
                desglose = d.Resultado
            End Using
        End If
        ' Positional Add: the values must follow the table's column order exactly. precioUnidad
        ' fills Precio and two later columns.
        dt.Rows.Add(articuloId, info.Codigo, info.Descripcion, cantidadFraccion, precioUnidad,
                    unidadVisible, info.UnidadBaseId, info.UnidadBaseCodigo,
                    info.UnidadAltId, info.UnidadAltCodigo, info.FactorConversion,
                    descuentoCliente, 0D, 0D, precioUnidad, 0L, desglose,
                    precioUnidad, costoUnidad, 0D, 0D, 0D)
        ActualizarTotal()
    End Sub

    ''' <summary>Expande un kit en sus componentes como renglones sueltos del documento.
    ''' Los renglones del kit llevan KitArticuloId, un grupo común y el descuento del kit
    ''' que les toca.</summary>
    Private Sub AgregarKit(kitArticuloId As Integer, cantidadKits As Decimal)
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return

        Dim explosion As ExplosionKitDTO
        Try
            explosion = ClienteApi.ExplotarKit(kitArticuloId, Sesion.SucursalPrincipalID,
                                               Me.ObtenerListaPrecioActual(), cantidadKits)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Computed once, so every component of this kit shares the same group.
        Dim grupo = SiguienteGrupoKit(dt)

        For Each r In explosion.Renglones
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(r.ArticuloId)
            ' Components without article info are left out of the document.
            If info Is Nothing Then Continue For
            ' El componente sale en la unidad alterna solo si el kit la indica.
            Dim unidadDeVenta = If(Not r.UnidadId.HasValue OrElse r.UnidadId.Value <> info.UnidadAltId,
                                   info.UnidadBaseCodigo, info.UnidadAltCodigo)
            Dim drKit = dt.NewRow()
            drKit("ArticuloId") = r.ArticuloId
            drKit("Codigo") = r.Codigo
            drKit("Descripcion") = r.Descripcion & "  [" & explosion.KitCodigo & "]"
            drKit("Cantidad") = r.Cantidad
            drKit("Precio") = r.PrecioUnitario
            drKit("Unidad") = unidadDeVenta
            drKit("UnidadBaseId") = info.UnidadBaseId
            drKit("UnidadBaseCodigo") = info.UnidadBaseCodigo
            drKit("UnidadAltId") = info.UnidadAltId
            drKit("UnidadAltCodigo") = info.UnidadAltCodigo
            drKit("FactorConversion") = info.FactorConversion
            drKit("DescuentoPct") = r.DescuentoPct
            drKit("Impuesto") = 0D : drKit("Impuesto2") = 0D : drKit("Impuesto3") = 0D : drKit("Impuesto4") = 0D : drKit("Impuesto5") = 0D
            drKit("Importe") = 0D : drKit("DetalleReferenciaId") = 0L
            drKit("PrecioLista") = r.PrecioUnitario
            drKit("CostoPromedio") = r.CostoPromedio
            drKit("KitArticuloId") = explosion.KitArticuloId
            drKit("KitGrupo") = grupo
            ' KitDescuento is an amount, not a percent. PrecioEfectivo subtracts it from the row
            ' total.
            drKit("KitDescuento") = r.DescuentoImporte
            dt.Rows.Add(drKit)
        Next
        ActualizarTotal()
    End Sub

    ''' <summary>Siguiente número de grupo de kit a usar en este documento (crece por cada kit
    ''' jalado, así se distinguen varios kits del mismo tipo).</summary>
    Private Shared Function SiguienteGrupoKit(dt As DataTable) As Integer
        Dim max = 0
        For Each r As DataRow In dt.Rows
            ' Deleted rows are skipped because their fields cannot be read. Groups 1 and 3 give 4;
            ' a table with no kits gives 1.
            If r.RowState = DataRowState.Deleted OrElse IsDBNull(r("KitGrupo")) Then Continue For
            max = Math.Max(max, Convert.ToInt32(r("KitGrupo")))
        Next
        Return max + 1
    End Function

    ''' <summary>Un renglón es de kit si trae KitArticuloId.</summary>
    Private Shared Function EsFilaDeKit(fila As DataRow) As Boolean
        Return Not IsDBNull(fila("KitArticuloId")) AndAlso Convert.ToInt32(fila("KitArticuloId")) > 0
    End Function

    ''' <summary>Un renglón es de promoción si trae PromocionId.</summary>
    Private Shared Function EsFilaDePromocion(fila As DataRow) As Boolean
        Return Not IsDBNull(fila("PromocionId")) AndAlso Convert.ToInt32(fila("PromocionId")) > 0
    End Function

    ''' <summary>Descuento de promoción o de kit de un renglón; Nothing si no tiene.</summary>
    Private Shared Function DescuentoKitDeFila(fila As DataRow) As Decimal?
        ' A promotion discount takes precedence over a kit discount on the same row.
        If EsFilaDePromocion(fila) AndAlso Not IsDBNull(fila("PromocionDescuento")) Then _
            Return Convert.ToDecimal(fila("PromocionDescuento"))
        If Not EsFilaDeKit(fila) OrElse IsDBNull(fila("KitDescuento")) Then Return Nothing
        Return Convert.ToDecimal(fila("KitDescuento"))
    End Function

    ''' <summary>Aplica las promociones a los renglones cargados. Primero deshace las
    ''' aplicadas antes, para evaluar desde cero. Si la evaluación falla, pregunta si se
    ''' guarda sin ellas.</summary>
    Private Function AplicarPromociones() As Boolean
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return True

        ' Primero se deshace lo que había, para evaluar desde cero.
        DeshacerPromociones(dt)

        ' El carrito de este momento.
        Dim carrito = New List(Of LineaCarritoPromoDTO)()
        For Each f As DataRow In dt.Rows
            If IsDBNull(f("ArticuloId")) Then Continue For
            carrito.Add(New LineaCarritoPromoDTO() With {
                .ArticuloId = CInt(f("ArticuloId")),
                .Cantidad = ConvertirDecimal(f("Cantidad")),
                .PrecioUnitario = ConvertirDecimal(f("Precio")),
                .EsPromocion = EsFilaDePromocion(f)})
        Next
        ' With no article rows there is nothing to evaluate, and saving goes on.
        If carrito.Count = 0 Then Return True

        Dim clienteId As Integer? = Nothing
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not (TypeOf cboCliente.SelectedValue Is DataRowView) AndAlso
           CInt(cboCliente.SelectedValue) > 0 Then clienteId = CInt(cboCliente.SelectedValue)

        Dim premios As List(Of PremioCalculadoDTO)
        Try
            premios = ClienteApi.EvaluarPromociones(Sesion.EmpresaActivaId,
                New ContextoPromocionDTO() With {.SucursalId = Sesion.SucursalPrincipalID,
                                                  .ListaPrecioId = Me.ObtenerListaPrecioActual(),
                                                  .ClienteId = clienteId}, carrito)
        Catch ex As Exception
            ' Promotions were already undone above. A Yes here saves with no promotion rows; a No
            ' returns False.
            Return MessageBox.Show("No se pudieron revisar las promociones: " & ex.Message & Environment.NewLine & Environment.NewLine &
                "¿Guardar sin aplicarlas?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
        End Try
        If premios Is Nothing OrElse premios.Count = 0 Then Return True

        ' Lo tomado del carrito se resta de los renglones originales; cada premio entra como
        ' renglón de promoción con lo tomado, para poder deshacerlo luego.
        For Each p In premios
            ' A prize is skipped when the cart does not hold enough of its article.
            If p.TomadoDelCarrito > 0D AndAlso Not RestarDelCarrito(dt, p.ArticuloId, p.TomadoDelCarrito) Then Continue For
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(p.ArticuloId)
            If info Is Nothing Then Continue For
            Dim dr = dt.NewRow()
            dr("ArticuloId") = p.ArticuloId
            dr("Codigo") = p.Codigo
            ' El código de la promoción va entre corchetes en la descripción.
            dr("Descripcion") = p.Descripcion & "  [" & p.PromocionCodigo & "]"
            dr("Cantidad") = p.Cantidad
            dr("Precio") = p.PrecioUnitario
            ' Promotion rows always go in the base unit.
            dr("Unidad") = info.UnidadBaseCodigo
            dr("UnidadBaseId") = info.UnidadBaseId
            dr("UnidadBaseCodigo") = info.UnidadBaseCodigo
            dr("UnidadAltId") = info.UnidadAltId
            dr("UnidadAltCodigo") = info.UnidadAltCodigo
            dr("FactorConversion") = info.FactorConversion
            dr("DescuentoPct") = 0D
            dr("Impuesto") = 0D : dr("Impuesto2") = 0D : dr("Impuesto3") = 0D : dr("Impuesto4") = 0D : dr("Impuesto5") = 0D
            dr("Importe") = 0D : dr("DetalleReferenciaId") = 0L
            dr("PrecioLista") = p.PrecioUnitario : dr("CostoPromedio") = p.CostoPromedio
            dr("PromocionId") = p.PromocionId
            ' Kept so DeshacerPromociones can give the taken quantity back.
            dr("PromocionTomado") = p.TomadoDelCarrito
            dr("PromocionDescuento") = p.DescuentoImporte
            dt.Rows.Add(dr)
        Next
        ActualizarTotal()
        Return True
    End Function

    ''' <summary>Quita los renglones de promoción y devuelve a los renglones originales lo que
    ''' cada promoción había tomado.</summary>
    Private Sub DeshacerPromociones(dt As DataTable)
        ' Rows emptied by a promotion come back first, so the taken quantity has a row to return to.
        Dim devueltas = FilasVaciadas(dt).Select(Function(v) dt.Rows.Add(v)).ToList()
        FilasVaciadas(dt).Clear()
        ' ToList takes a snapshot, because rows are removed inside the loop.
        For Each promo In dt.Rows.Cast(Of DataRow)().Where(Function(f) EsFilaDePromocion(f)).ToList()
            Dim tomado = If(IsDBNull(promo("PromocionTomado")), 0D, ConvertirDecimal(promo("PromocionTomado")))
            If tomado > 0D Then
                ' The taken quantity goes back to the first non-promotion row of the same article.
                Dim original = dt.Rows.Cast(Of DataRow)().
                    FirstOrDefault(Function(f) Not IsDBNull(f("ArticuloId")) AndAlso
                                               CInt(f("ArticuloId")) = CInt(promo("ArticuloId")) AndAlso
                                               Not EsFilaDePromocion(f))
                If original IsNot Nothing Then _
                    original("Cantidad") = ConvertirDecimal(original("Cantidad")) + tomado
            End If
            dt.Rows.Remove(promo)
        Next
        ' A returned row whose quantity went to another row of the same article stays empty.
        For Each f In devueltas.Where(Function(r) ConvertirDecimal(r("Cantidad")) <= 0D).ToList()
            dt.Rows.Remove(f)
        Next
    End Sub

    ''' <summary>Valores de los renglones que una promoción dejó en cero y se quitaron.</summary>
    Private Shared Function FilasVaciadas(dt As DataTable) As List(Of Object())
        Const clave = "FilasVaciadasPorPromocion"
        If Not dt.ExtendedProperties.Contains(clave) Then dt.ExtendedProperties(clave) = New List(Of Object())()
        Return DirectCast(dt.ExtendedProperties(clave), List(Of Object()))
    End Function

    ''' <summary>Resta de los renglones del artículo (que no sean de promoción) la cantidad
    ''' tomada; los que quedan en cero se quitan. False, sin tocar nada, si no alcanza.</summary>
    Private Shared Function RestarDelCarrito(dt As DataTable, articuloId As Integer, cantidad As Decimal) As Boolean
        Dim pendiente = cantidad
        If dt.Rows.Cast(Of DataRow)().Where(Function(f) Not EsFilaDePromocion(f) AndAlso Not IsDBNull(f("ArticuloId")) AndAlso
                                            CInt(f("ArticuloId")) = articuloId).Sum(Function(f) ConvertirDecimal(f("Cantidad"))) < cantidad Then Return False
        ' Snapshot, since emptied rows are removed while looping. Taking 5 from rows of 3 and 4
        ' removes the first, leaves 2 in the second, and returns True.
        For Each f In dt.Rows.Cast(Of DataRow)().ToList()
            If pendiente <= 0D Then Exit For
            If Not EsFilaDePromocion(f) AndAlso Not IsDBNull(f("ArticuloId")) AndAlso CInt(f("ArticuloId")) = articuloId Then
                Dim enCarrito = ConvertirDecimal(f("Cantidad"))
                Dim tomar = Math.Min(pendiente, enCarrito)
                f("Cantidad") = enCarrito - tomar
                pendiente -= tomar
                If ConvertirDecimal(f("Cantidad")) <= 0D Then
                    FilasVaciadas(dt).Add(f.ItemArray)
                    dt.Rows.Remove(f)
                End If
            End If
        Next
        Return pendiente <= 0D
    End Function

    ''' <summary>Precio efectivo de un renglón: en los renglones de kit, el importe menos el
    ''' descuento del kit, entre la cantidad; en los demás, el precio.</summary>
    Private Shared Function PrecioEfectivo(fila As DataRow) As Decimal
        Dim precio = ConvertirDecimal(fila("Precio"))
        If Not EsFilaDeKit(fila) Then Return precio
        Dim cantidad = ConvertirDecimal(fila("Cantidad"))
        ' Zero quantity returns the plain price to avoid dividing by zero.
        If cantidad = 0D Then Return precio
        ' Quantity 2 at 100 with a kit discount of 30 gives (200 − 30) / 2 = 85.0000.
        Return Math.Round((cantidad * precio - DescuentoKitDeFila(fila).GetValueOrDefault()) / cantidad, 4)
    End Function

    ''' <summary>Carga al grid los renglones disponibles de un documento de venta
    ''' (cotización o pedido) para poder modificarlo, y deja los campos
    ''' listos para guardarlos sobre el mismo folio.</summary>
    Public Function CargarParaModificar(documentoId As Long) As Boolean
        Try
            Dim consulta = ClienteApi.ObtenerDocumentoParaConsulta(documentoId)
            If Not consulta.Modificable Then
                MessageBox.Show(consulta.TipoNombre & " " & consulta.FolioTexto &
                                " ya no se puede modificar: solo las cotizaciones y pedidos abiertos de los que nadie " &
                                "ha tomado nada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            cboTipo.SelectedValue = consulta.TipoCodigo
            cboTipo.Enabled = False                     ' no se cambia de tipo al modificar

            ' A missing client becomes 0, which ClienteCambio treats as no client. The due date is
            ' set after this line so the saved date is the last one written, even if ClienteCambio
            ' runs here and sets the date from the client's term.
            cboCliente.SelectedValue = consulta.ClienteId.GetValueOrDefault()
            If consulta.AlmacenId.HasValue Then cboAlmacen.SelectedValue = consulta.AlmacenId.Value
            cboMoneda.SelectedValue = consulta.MonedaId
            If consulta.FechaVencimiento.HasValue Then dtpVencimiento.Value = consulta.FechaVencimiento.Value
            txtObservaciones.Text = If(consulta.Observaciones, "")
            chkEnviaDomicilio.Checked = consulta.EnviaDomicilio
            txtDireccionEntrega.Text = If(consulta.DireccionEntrega, "")
            If consulta.FechaEnvio.HasValue Then dtpFechaEnvio.Value = consulta.FechaEnvio.Value

            ' Only the quantities still available are loaded, priced with the current list.
            Dim lineas = ClienteApi.ObtenerLineasDisponiblesParaJalarVenta(documentoId, Sesion.SucursalPrincipalID,
                                                                           Me.ObtenerListaPrecioActual(), 0L)
            ' Rebuilds the table, so any rows already captured are discarded.
            InicializarGrid()
            Dim dt = TryCast(grid.DataSource, DataTable)
            For Each l In lineas
                ' Uses the base unit code when the line has no unit code of its own.
                dt.Rows.Add(l.ArticuloId, l.Codigo, l.Descripcion, l.CantidadDisponible, l.PrecioUnitario,
                            If(String.IsNullOrEmpty(l.UnidadCodigo), l.UnidadBaseCodigo, l.UnidadCodigo),
                            l.UnidadBaseId, l.UnidadBaseCodigo, l.UnidadAltId, l.UnidadAltCodigo, l.FactorConversion,
                            l.DescuentoPct, 0D, 0D, 0D, DBNull.Value, Nothing,
                            l.PrecioLista, l.CostoPromedio, 0D, 0D, 0D)
            Next

            ' El documento queda como el que se modifica, sin documento de referencia.
            documentoReferenciaSeleccionado = Nothing
            ' Set only after everything loaded. If an exception occurs, the form keeps its
            ' previous target.
            documentoAModificar = documentoId
            Text = "Modificar " & consulta.TipoNombre & " " & consulta.FolioTexto
            ActualizarTotal()
            Return True
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir el documento para modificarlo: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

End Class
