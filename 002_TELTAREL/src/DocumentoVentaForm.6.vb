' Saves the sale document shown in the form in one guarded pass. It first checks the document
' type, warehouse, currency and grid rows, then applies promotions and runs the price-change and
' below-cost checks. Each grid row becomes a LineaVentaDTO, a payment is added when the type
' handles cash, and the document is registered through ClienteApi. Invoice types may then get a
' SAT payment method and be stamped, and other types print a ticket. After any save the form is
' cleared with LimpiarTrasGuardar, and a save in edit mode closes the form with OK.
Partial Public Class DocumentoVentaForm
    Inherits Form


    Private Sub Guardar(sender As Object, e As EventArgs)
        If tipoActual Is Nothing Then
            MessageBox.Show("Selecciona el tipo de documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' A DataRowView as SelectedValue means the combo has no usable key value bound, so it
        ' counts as no selection; the same test is used for currency, client and payment form.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el almacen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If cboMoneda.SelectedValue Is Nothing OrElse TypeOf cboMoneda.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona la moneda del documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim tabla = TryCast(grid.DataSource, DataTable)
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            MessageBox.Show("Agrega al menos un articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' AplicarPromociones can cancel the save or remove rows, so the row count is checked again
        ' and an empty grid ends the save without a message.
        If Not AplicarPromociones() Then Exit Sub
        If tabla.Rows.Count = 0 Then Exit Sub

        ' The open cash session is looked up only for types that affect the cash drawer, and the
        ' same result feeds the price-change check and the payment block below.
        Dim cajaAfectada = If(tipoActual.AfectaCaja, ClienteApi.ObtenerSesionAbierta(Sesion.SucursalPrincipalID, Nothing), Nothing)

        If Not ValidarCambiosPrecioPendientes(tabla, cajaAfectada?.CajaId) Then Exit Sub

        If Not ValidarVentaBajoCosto(tabla) Then Exit Sub

        ' A missing client or a client value of 0 becomes Nothing, so the document is registered
        ' without a client.
        Dim clienteIdSeleccionado? As Integer = If(cboCliente.SelectedValue IsNot Nothing AndAlso Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso CInt(cboCliente.SelectedValue) <> 0, CInt(cboCliente.SelectedValue), New Integer?())

        Dim lineas As New List(Of LineaVentaDTO)
        For Each row As DataRow In tabla.Rows
            Dim cantidad = ConvertirDecimal(row("Cantidad"))
            ' The first non-positive quantity stops the whole save, and any lines already built
            ' are dropped.
            If cantidad <= 0 Then
                MessageBox.Show("Todas las cantidades deben ser mayores a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim drRef? As Long = Nothing
            ' A reference detail id is kept only when it is present and greater than zero.
            If Not row.IsNull("DetalleReferenciaId") AndAlso Convert.ToInt64(row("DetalleReferenciaId")) > 0 Then drRef = Convert.ToInt64(row("DetalleReferenciaId"))
            ' Elige con que unidad se va a registrar la linea.
            Dim unidadSeleccionada = Convert.ToString(row("Unidad"))
            Dim unidadIdLinea? As Integer = Nothing
            ' The alternate unit is used when the row's unit text matches its code, ignoring case,
            ' and its id is positive; otherwise the base unit is used if positive, else no unit.
            ' For example, Unidad "caja" with UnidadAltCodigo "CAJA" and UnidadAltId 7 gives 7.
            If String.Equals(unidadSeleccionada, Convert.ToString(row("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase) AndAlso CInt(row("UnidadAltId")) > 0 Then
                unidadIdLinea = CInt(row("UnidadAltId"))
            ElseIf CInt(row("UnidadBaseId")) > 0 Then
                unidadIdLinea = CInt(row("UnidadBaseId"))
            End If

            ' Both list-price fields take the same PrecioLista value, and Desglose is Nothing
            ' unless the cell holds a List(Of DesgloseAuxiliarDTO).
            lineas.Add(New LineaVentaDTO With {
                .ArticuloId = CInt(row("ArticuloId")),
                .AlmacenId = CInt(cboAlmacen.SelectedValue),
                .Cantidad = cantidad,
                .PrecioUnitario = ConvertirDecimal(row("Precio")),
                .PrecioListaBase = ConvertirDecimal(row("PrecioLista")),
                .PrecioListaCotizado = ConvertirDecimal(row("PrecioLista")),
                .DescuentoPct = ConvertirDecimal(row("DescuentoPct")),
                .UnidadId = unidadIdLinea,
                .DetalleReferenciaId = drRef,
                .KitArticuloId = If(Not IsDBNull(row("KitArticuloId")), Convert.ToInt32(row("KitArticuloId")), New Integer?()),
                .KitGrupo = If(Not IsDBNull(row("KitGrupo")), Convert.ToInt32(row("KitGrupo")), New Integer?()),
                .PromocionId = If(Not IsDBNull(row("PromocionId")), Convert.ToInt32(row("PromocionId")), New Integer?()),
                .PromocionTomado = If(IsDBNull(row("PromocionTomado")), 0D, ConvertirDecimal(row("PromocionTomado"))),
                .Observaciones = If(IsDBNull(row("Observaciones")), Nothing, CStr(row("Observaciones"))),
                .Desglose = TryCast(row("Desglose"), List(Of DesgloseAuxiliarDTO)),
                .DescuentoImporteExplicito = DescuentoKitDeFila(row)
            })
        Next

        Dim pagos As List(Of PagoDTO) = Nothing
        Dim cajaSesionId As Long? = Nothing
        Dim cajaId? As Integer = Nothing
        Dim cobrado As Boolean? = Nothing
        ' Cash-affecting types need a payment form and an open session. They send one payment
        ' equal to the sum of the Importe column, so rows of 100 and 50.50 give a single 150.50
        ' payment.
        If tipoActual.AfectaCaja Then
            If cboFormaPago.SelectedValue Is Nothing OrElse TypeOf cboFormaPago.SelectedValue Is DataRowView Then
                MessageBox.Show("Selecciona la forma de pago.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim sesionCaja = cajaAfectada
            If sesionCaja Is Nothing Then
                MessageBox.Show("No hay una caja abierta en esta sucursal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            cajaSesionId = sesionCaja.Id
            cajaId = sesionCaja.CajaId
            Dim importe = tabla.AsEnumerable().Sum(Function(f) ConvertirDecimal(f("Importe")))
            pagos = New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = CInt(cboFormaPago.SelectedValue), .Importe = importe}}
        ElseIf cobroElegibleActual AndAlso cboFormaPago.SelectedValue IsNot Nothing AndAlso Not TypeOf cboFormaPago.SelectedValue Is DataRowView AndAlso CInt(cboFormaPago.SelectedValue) > 0 Then
            Dim importe = tabla.AsEnumerable().Sum(Function(f) ConvertirDecimal(f("Importe")))
            pagos = New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = CInt(cboFormaPago.SelectedValue), .Importe = importe}}
            cobrado = True
        End If

        Dim esFactura = TiposDocumento.SeTimbraAlGuardar(tipoActual.Codigo)
        Dim timbrarDespues = False
        If esFactura Then
            ' Yes saves and then stamps, No saves unstamped, and any other answer cancels before
            ' anything is saved.
            Select Case MostrarResumenFactura(tabla)
                Case DialogResult.Yes
                    timbrarDespues = True
                Case DialogResult.No
                    timbrarDespues = False
                Case Else
                    Exit Sub
            End Select
        End If

        Dim ventaId As Long
        Try
            ' The apartado flag is sent only for types that affect apartados, and the CFDI use is
            ' sent only when its field is visible and a value was chosen.
            ventaId = ClienteApi.RegistrarDocumentoVenta(tipoActual.Codigo, Sesion.SucursalPrincipalID, CInt(cboAlmacen.SelectedValue), clienteIdSeleccionado, Sesion.UsuarioActualID, cajaSesionId, CInt(cboMoneda.SelectedValue), lineas, pagos, txtObservaciones.Text.Trim(), False, documentoReferenciaSeleccionado, dtpVencimiento.Value.Date, chkEnviaDomicilio.Checked, txtDireccionEntrega.Text.Trim(), If(Not chkEnviaDomicilio.Checked, New Date?(), dtpFechaEnvio.Value.Date), pesoTotalActual, cobrado, fichaBajoCosto, Nothing, fichaCambioPrecio, Nothing, Nothing, If(tipoActual.AfectaApartados, chkApartar.Checked, New Boolean?()), Nothing, If(txtUsoCfdi.Visible AndAlso usoCfdiElegido <> "", usoCfdiElegido, Nothing), Nothing, chkSinAfectarRepositorios.Visible AndAlso chkSinAfectarRepositorios.Checked, documentoAModificar, corrigeDocumentoId)
        Catch ex As Exception
            ' For invoices the message says nothing was stamped, because registration failed
            ' before any stamping step.
            MessageBox.Show($"{If(esFactura, "NO se guardó la factura (no se timbró nada):" & vbCrLf & vbCrLf, "")}{ex.Message}", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        If esFactura AndAlso MetodoSatElegido <> "" Then
            Try
                ' For the PPD method the SAT payment form is sent empty, and any other method
                ' sends the chosen form.
                Dim forma = If(MetodoSatElegido = "PPD", "", FormaSatElegida)
                ClienteApi.CambiarFormaPagoCfdi(ventaId, forma, MetodoSatElegido)
            Catch ex As Exception
                ' The document already exists at this point, so the form is still cleared, but
                ' stamping is skipped.
                MessageBox.Show($"{tipoActual.Nombre} guardada (documento {ventaId}), pero NO se guardó su método/forma SAT y NO se timbró:" & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Corrígela y tímbrala desde Fiscal > Panel de facturas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                LimpiarTrasGuardar()
                Exit Sub
            End Try
        End If

        If esFactura AndAlso Not timbrarDespues Then
            MessageBox.Show($"{tipoActual.Nombre} guardada (documento {ventaId}), SIN timbrar." & vbCrLf & vbCrLf & "Se timbra desde Fiscal > Panel de facturas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            LimpiarTrasGuardar()
            Exit Sub
        End If

        If esFactura Then
            Dim timbrado As FacturacionElectronicaPos.ResultadoTimbradoDTO = Nothing
            Dim detalleError = ""
            ' Both a failed result and an exception only fill detalleError, so the cursor is
            ' always restored below.
            Me.Cursor = Cursors.WaitCursor
            Try
                timbrado = ClienteApi.TimbrarDocumento(ventaId, Sesion.UsuarioActualID, Nothing, Nothing, Nothing)
                If Not timbrado.Exitoso Then detalleError = timbrado.MensajeError
            Catch ex As Exception
                detalleError = ex.Message
            End Try
            Me.Cursor = Cursors.Default

            ' An empty detalleError means stamping succeeded, and only then is the result's UUID
            ' used to offer sending the CFDI by email.
            If detalleError = "" Then
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, ventaId, timbrado.Uuid, Nothing, False)
            Else
                MessageBox.Show($"{tipoActual.Nombre} guardada (documento {ventaId}), pero NO se timbró:" & vbCrLf & detalleError & vbCrLf & vbCrLf & "Corrige lo que dice y vuelve a timbrarla desde Fiscal > Panel de facturas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            LimpiarTrasGuardar()
            Exit Sub
        End If

        ' Documents with a cash session print the cash ticket, and others try the invoice ticket.
        ' An empty result means printing raised no problem, which selects the information icon
        ' instead of the warning.
        Dim detalleImpresion = If(cajaSesionId.HasValue, TicketPos.IntentarAccion(Sub() ClienteApi.ImprimirTicket(ventaId)), TicketPos.IntentarImprimir(Function() ClienteApi.ImprimirTicketFactura(ventaId)))
        AvisoDocumentoGuardado.Mostrar(Me, $"{tipoActual.Nombre}{If(documentoAModificar.HasValue, " modificado (folio ", " registrado (folio ")}{ClienteApi.FolioVisibleDeDocumento(ventaId)}).{detalleImpresion}", Text, If(detalleImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), ventaId)

        ' The edit state is read before LimpiarTrasGuardar runs, and in edit mode the form then
        ' closes with OK.
        Dim eraEdicion = documentoAModificar.HasValue
        LimpiarTrasGuardar()
        If eraEdicion Then
            documentoAModificar = Nothing
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

End Class
