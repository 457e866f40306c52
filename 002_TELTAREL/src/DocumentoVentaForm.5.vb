' Handles the sale-document lines behind the grid's DataTable: pulling rows from a prior document
' in the chain, loading a simplified invoice for correction, removing rows or kits, editing the
' auxiliary breakdown, and recomputing totals. Each path that changes rows ends in
' ActualizarTotal. That method sends every article row to the server calculation in one batch,
' writes back prices, taxes, amounts and margin, and shows the total and weight. The list of
' changed list prices that CargarPartidasCambiadas fills is keyed by ArticuloId and read back
' through PartidaCambiadaDeFila. Before saving, ValidarCambiosPrecioPendientes either stores the
' authorization the save will consume or restores list prices.
Imports TELTAREL.Core

Partial Public Class DocumentoVentaForm
    Inherits Form

    ' Proceso de negocio cuya cadena de documentos se consulta al jalar.

    ' Uso CFDI (clave SAT) elegido para el documento.
    ' Peso total en vivo, junto al Total.
    ' Modo con el que se calcula la columna Margen.

    ' Peso (kg) con la cantidad de cada renglon en su unidad efectiva. Se
    ' guarda a cada recalculo del total.
    ' Precio que traia cada renglon antes de que el calculo del total lo
    ' cambiara.

    ' Id de la FACTURA_SIMPLIFICADA que se esta corrigiendo. Nothing en altas
    ' normales de documento.
    ' Cambio de precio autorizado, pendiente de consumirse al guardar el
    ' documento.
    Private pendienteAutorizacionPrecio As (UsuarioAutorizoId As Integer,
        UsuarioAutorizoNombre As String, Renglones As List(Of DataRow))?

    Private Sub JalarDocumento(sender As Object, e As EventArgs)
        ' Pulling needs a document type that sits in the process chain, because its order is what
        ' the search dialog filters by.
        If tipoActual Is Nothing OrElse tipoActual.OrdenProceso Is Nothing Then Return

        ' The customer filter stays Nothing when the combo is still bound to a DataRowView or
        ' holds 0, so the search is not restricted to a customer.
        Dim clienteId As Integer? = Nothing
        If cboCliente.SelectedValue IsNot Nothing AndAlso
           Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso
           CInt(cboCliente.SelectedValue) <> 0 Then
            clienteId = CInt(cboCliente.SelectedValue)
        End If

        Using buscar As New BuscarDocumentoCadenaForm(
            PROCESO_NEGOCIO, tipoActual.OrdenProceso.Value, "cliente_id", clienteId,
            False, False, False, Nothing)
            If buscar.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The chosen source is stored even when it yields no rows, so the reference survives a
            ' failed pull.
            documentoReferenciaSeleccionado = buscar.SelectedDocumentoId
            Dim agregados = JalarLineasDe(buscar.SelectedDocumentoId)
            If agregados = 0 Then
                MessageBox.Show("Ese documento ya no tiene renglones disponibles para jalar.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ' Trae del documento origen los renglones con saldo disponible, con la
    ' lista de precios actual. Regresa los renglones agregados.
    Private Function JalarLineasDe(origenId As Long, Optional conLeyenda As Boolean = True) As Integer
        Dim dt As DataTable = TryCast(grid.DataSource, DataTable)
        ' GetValueOrDefault sends 0 outside a correction, while a correction passes the simplified
        ' invoice's id so its own consumption of balance can be taken into account by the server.
        Dim lineas = ClienteApi.ObtenerLineasDisponiblesParaJalarVenta(
            origenId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(),
            corrigeDocumentoId.GetValueOrDefault())
        ' No rows leaves the grid and the changed-price map untouched, and the caller decides
        ' whether to warn.
        If lineas.Count = 0 Then Return 0

        For Each l In lineas
            ' The values are positional and must follow the table's column order; the unit falls
            ' back to the base unit code when the line carries none, and DetalleReferenciaId is
            ' what later marks the row as pulled.
            Dim r As DataRow = dt.Rows.Add(l.ArticuloId, l.Codigo, l.Descripcion,
                l.CantidadDisponible, l.PrecioUnitario,
                If(String.IsNullOrEmpty(l.UnidadCodigo), l.UnidadBaseCodigo, l.UnidadCodigo),
                l.UnidadBaseId, l.UnidadBaseCodigo, l.UnidadAltId, l.UnidadAltCodigo,
                l.FactorConversion, 0D, 0D, 0D, 0D,
                l.DetalleReferenciaId, Nothing, l.PrecioLista, l.CostoPromedio,
                0D, 0D, 0D)
            If Not String.IsNullOrWhiteSpace(l.Observaciones) Then
                r("Observaciones") = l.Observaciones
            End If
        Next
        PintarObsPartida()
        ' Avisa de las partidas cuyo precio de lista cambio desde el documento.
        CargarPartidasCambiadas(origenId, conLeyenda)
        ' Recalculating at the end also replaces the pulled prices wherever the batch calculation
        ' returns a different unit price.
        ActualizarTotal()
        Return lineas.Count
    End Function
    ' Partidas cuyo precio de lista cambio desde el documento jalado: clave
    ' ArticuloId.


    ' Corrige una FACTURA_SIMPLIFICADA: levanta aqui la simplificada capturada,
    ' con el mismo cliente, articulos, precios y almacen, sin timbrar.
    Public Sub CargarParaCorregir(doc As DocumentoConsultaDTO)
        Dim avisos As New List(Of String)()

        ' Id de la simplificada: al guardar el nuevo se le pasa como corrige.
        corrigeDocumentoId = doc.Id
        cboTipo.SelectedValue = doc.TipoCodigo
        If doc.ClienteId IsNot Nothing Then cboCliente.SelectedValue = doc.ClienteId.Value
        If doc.AlmacenId IsNot Nothing Then cboAlmacen.SelectedValue = doc.AlmacenId.Value
        cboMoneda.SelectedValue = doc.MonedaId
        If doc.FechaVencimiento IsNot Nothing Then dtpVencimiento.Value = doc.FechaVencimiento.Value
        ' Uso CFDI de la simplificada: queda como elegido por defecto.
        If Not String.IsNullOrWhiteSpace(doc.UsoCfdi) Then
            usoCfdiElegido = doc.UsoCfdi.Trim()
            ActualizarUsoCfdi()
        End If
        ' Se copia el envio a domicilio.
        chkEnviaDomicilio.Checked = doc.EnviaDomicilio
        txtDireccionEntrega.Text = If(doc.DireccionEntrega, "")

        ' The grid is rebuilt empty before rows are added, so rows from an earlier load do not
        ' remain.
        InicializarGrid()
        Dim dt As DataTable = TryCast(grid.DataSource, DataTable)
        ' Solo los renglones con articulo del catalogo.
        Dim capturados = doc.Renglones.Where(Function(r) r.ArticuloId > 0).ToList()

        If doc.DocumentoReferenciaId IsNot Nothing Then
            ' Simplificada hija de otro documento: se jalan las lineas del
            ' padre y se les copian la cantidad, el precio y las observaciones
            ' capturados.
            documentoReferenciaSeleccionado = doc.DocumentoReferenciaId.Value
            JalarLineasDe(doc.DocumentoReferenciaId.Value, conLeyenda:=False)
            ' Repetidos se reparten por orden de renglon.
            Dim usadas As New HashSet(Of Integer)
            ' Each captured row takes the first unused grid row with the same article, so two
            ' captured rows of article 5 land on the first and second pulled rows of article 5. A
            ' captured row with no match is dropped, and unmatched pulled rows keep their
            ' available quantity and current price.
            For Each ren In capturados
                For i = 0 To dt.Rows.Count - 1
                    If usadas.Contains(i) Then Continue For
                    If CInt(dt.Rows(i)("ArticuloId")) = ren.ArticuloId Then
                        usadas.Add(i)
                        dt.Rows(i)("Cantidad") = ren.Cantidad
                        dt.Rows(i)("Precio") = ren.PrecioUnitario
                        dt.Rows(i)("Observaciones") = If(Not String.IsNullOrWhiteSpace(ren.Observaciones),
                                                       CObj(ren.Observaciones), DBNull.Value)
                        Exit For
                    End If
                Next
            Next
            ' Only an entirely empty pull is reported; partial matches are not.
            If dt.Rows.Count = 0 Then
                avisos.Add($"La remisión {doc.DocumentoReferenciaTexto} ya no tiene renglones disponibles: jala otra.")
            End If
        Else
            ' Simplificada de venta directa: cada renglon se vuelve a capturar
            ' con la misma cantidad y precio, validado contra el catalogo
            ' (paquetes y control auxiliar no se levantan aqui).
            For Each ren In capturados
                ' A missing catalog entry, a kit article, a row captured inside a kit, or an
                ' article that needs auxiliary control is skipped with a warning rather than
                ' added.
                Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(ren.ArticuloId)
                If info Is Nothing OrElse info.EsKit OrElse
                   Not String.IsNullOrEmpty(ren.KitCodigo) OrElse
                   ClienteApi.RequiereControlAuxiliar(ren.ArticuloId) Then
                    avisos.Add($"{ren.Codigo} {ren.Descripcion}: vuelve a capturarlo (paquete o control auxiliar).")
                    Continue For
                End If
                ' The row counts as captured in the alternate unit only when its stored unit id
                ' equals the catalog's alternate unit id; otherwise the base unit code is shown.
                Dim enAlt As Boolean = ren.UnidadId.HasValue AndAlso
                                       ren.UnidadId.Value = info.UnidadAltId
                ' PrecioLista is set to the captured price, so a denied price authorization
                ' restores the captured price rather than today's list price. DetalleReferenciaId
                ' is 0, so these rows never count as pulled.
                Dim r As DataRow = dt.Rows.Add(ren.ArticuloId, info.Codigo,
                    If(String.IsNullOrWhiteSpace(ren.Descripcion), info.Descripcion, ren.Descripcion),
                    ren.Cantidad, ren.PrecioUnitario,
                    If(enAlt, info.UnidadAltCodigo, info.UnidadBaseCodigo),
                    info.UnidadBaseId, info.UnidadBaseCodigo,
                    info.UnidadAltId, info.UnidadAltCodigo, info.FactorConversion,
                    ren.DescuentoPct, 0D, 0D, ren.PrecioUnitario,
                    0L, Nothing, ren.PrecioUnitario, info.CostoPromedio,
                    0D, 0D, 0D)
                If Not String.IsNullOrWhiteSpace(ren.Observaciones) Then
                    r("Observaciones") = ren.Observaciones
                End If
            Next
        End If

        txtObservaciones.Text = If(doc.Observaciones, "")
        PintarObsPartida()
        ' The total is computed before the SAT block, so the payment combo's state reflects the
        ' loaded lines.
        ActualizarTotal()

        ' Metodo y forma de pago SAT de la simplificada, si el combo esta
        ' disponible.
        If doc.CfdiMetodoPago <> "" AndAlso cboMetodoSat.Visible AndAlso cboMetodoSat.Enabled Then
            ' satElegidoAMano keeps the copied choice from being treated as automatic, while
            ' pintandoSat marks the changes as programmatic; Finally clears it even if setting the
            ' combo throws.
            satElegidoAMano = True
            pintandoSat = True
            Try
                ' PPD selects index 1 and any other method index 0; the payment form is copied
                ' only for PUE.
                cboMetodoSat.SelectedIndex = If(doc.CfdiMetodoPago = "PPD", 1, 0)
                If doc.CfdiMetodoPago = "PUE" Then PonerFormaSat(doc.CfdiFormaPago)
            Finally
                pintandoSat = False
            End Try
            PintarSat()
        End If

        Text = $"Corregir {doc.TipoNombre} {doc.FolioTexto} (sin timbrar)"

        ' All warnings are collected and shown once at the end instead of interrupting the load.
        If avisos.Count > 0 Then
            MessageBox.Show(Me, String.Join(Environment.NewLine, avisos),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' Quita la fila actual del grid. Si es parte de un paquete, pregunta si se
    ' quita el paquete completo.
    Private Sub QuitarRenglon(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim drv As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        ' Kit rows are grouped by KitGrupo, and every row of the table with the same group number
        ' is a sibling.
        If drv IsNot Nothing AndAlso EsFilaDeKit(drv.Row) Then
            Dim dt As DataTable = TryCast(grid.DataSource, DataTable)
            Dim kitGrupo As Integer = Convert.ToInt32(drv.Row("KitGrupo"))
            Dim hermanos As List(Of DataRow) = dt.Rows _
                .Cast(Of DataRow).Where(Function(f) Convert.ToInt32(f("KitGrupo")) = kitGrupo).ToList()
            ' A group of one is removed without asking; answering No removes nothing, not even the
            ' current row.
            If hermanos.Count <= 1 OrElse MessageBox.Show(
                    $"Ese renglon es parte de un paquete de {hermanos.Count} articulos." &
                    Environment.NewLine & Environment.NewLine &
                    "¿Quitar el paquete completo?",
                    Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                For Each h In hermanos
                    dt.Rows.Remove(h)
                Next
                ActualizarTotal()
                Return
            End If
        Else
            ' Non-kit rows are removed through the grid, which deletes the bound DataRow.
            grid.Rows.Remove(grid.CurrentRow)
            ActualizarTotal()
        End If
    End Sub

    Private Sub EditarControlAuxiliar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' DirectCast assumes the row is bound to a DataRowView, which holds once the IsNewRow
        ' guard passes.
        Dim dr As DataRow = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row
        If Not ClienteApi.RequiereControlAuxiliar(CInt(dr("ArticuloId"))) Then
            MessageBox.Show("Este articulo no tiene control auxiliar (serie/lote/ubicacion/TMC) configurado.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim cantidad As Decimal = ConvertirDecimal(dr("Cantidad"))
        Dim existente As List(Of DesgloseAuxiliarDTO) = TryCast(dr("Desglose"), List(Of DesgloseAuxiliarDTO))
        ' The target quantity is converted to the base unit from the captured quantity, unit codes
        ' and factor, with a null factor passed as 0, and any existing breakdown is handed over
        ' for editing.
        Using frm As New ControlAuxiliarForm(
            dr("Descripcion").ToString(),
            ControlAuxiliarForm.ObjetivoEnBase(cantidad,
                Convert.ToString(dr("Unidad")),
                Convert.ToString(dr("UnidadAltCodigo")),
                If(IsDBNull(dr("FactorConversion")), 0D, Convert.ToDecimal(dr("FactorConversion")))),
            existente)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The breakdown is replaced only on OK; cancelling keeps the previous one.
            dr("Desglose") = frm.Resultado
        End Using
    End Sub

    Private Sub ActualizarTotal()
        Dim dt As DataTable = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return

        ' Todas las lineas se calculan juntas, con el descuento explicito de
        ' los kits.
        Dim lineas As New List(Of LineaVentaDTO)()
        Dim filas As New List(Of DataRow)()
        For Each row As DataRow In dt.Rows
            ' Rows without an article are skipped, so lineas and filas stay parallel and
            ' calculo(i) belongs to filas(i).
            If IsDBNull(row("ArticuloId")) Then Continue For
            lineas.Add(New LineaVentaDTO With {
                .ArticuloId = CInt(row("ArticuloId")),
                .Cantidad = ConvertirDecimal(row("Cantidad")),
                .PrecioUnitario = ConvertirDecimal(row("Precio")),
                .DescuentoPct = ConvertirDecimal(row("DescuentoPct")),
                .DescuentoImporteExplicito = DescuentoKitDeFila(row)
            })
            filas.Add(row)
        Next

        Dim total As Decimal = 0D
        Dim pesoTotal As Decimal = 0D
        If lineas.Count > 0 Then
            ' Con el cliente del documento.
            Dim calculo = ClienteApi.CalcularDetalleVentaLote(lineas, 0, Nothing,
                                                              ClienteSeleccionadoId())
            ' Peso unitario de cada producto y suma en la unidad efectiva.
            Dim pesoPorId = ClienteApi.ObtenerPesosUnitarios(
                lineas.Select(Function(l) l.ArticuloId).Distinct().ToList()).
                ToDictionary(Function(p) p.ArticuloId, Function(p) p.Peso)
            For i As Integer = 0 To filas.Count - 1
                Dim det = calculo(i)
                Dim row = filas(i)
                ' Only the first price before any change is kept in precioAntesDeHermana, so
                ' repeated recalculations do not overwrite the original with an already-adjusted
                ' price.
                If det.Linea IsNot Nothing AndAlso
                   det.Linea.PrecioUnitario <> ConvertirDecimal(row("Precio")) Then
                    ' El calculo cambio el precio: el grid pone lo que se cobra.
                    If Not precioAntesDeHermana.ContainsKey(row) Then
                        precioAntesDeHermana(row) = ConvertirDecimal(row("Precio"))
                    End If
                    row("Precio") = det.Linea.PrecioUnitario
                End If
                row("Impuesto") = det.ImpuestoImporte
                row("Impuesto2") = det.Impuesto2Importe
                row("Impuesto3") = det.Impuesto3Importe
                row("Impuesto4") = det.Impuesto4Importe
                row("Impuesto5") = det.Impuesto5Importe
                row("Importe") = det.TotalLinea
                total += det.TotalLinea
                ' Margin uses the effective price and the current margin mode, so it is refreshed
                ' on every recalculation.
                row("Margen") = AutorizacionCambiosPrecioPos.MargenDesdePrecio(
                    ConvertirDecimal(row("CostoPromedio")), PrecioEfectivo(row), modoMargen)
                Dim peso As Decimal = 0D
                ' Articles with no weight returned leave peso at 0 and add nothing.
                pesoPorId.TryGetValue(CInt(row("ArticuloId")), peso)
                If peso > 0D Then
                    Dim cant = ConvertirDecimal(row("Cantidad"))
                    ' Si se capturo en la unidad alterna se multiplica por el
                    ' factor de conversion.
                    Dim cantBase As Decimal = cant
                    ' The alternate unit is detected by comparing unit codes without regard to
                    ' case. For example, 3 boxes with factor 12 and 0.5 kg per base unit add 3 ×
                    ' 12 × 0.5 = 18 kg, and a factor of 0 or less leaves the quantity as captured.
                    If String.Equals(Convert.ToString(row("Unidad")),
                                     Convert.ToString(row("UnidadAltCodigo")),
                                     StringComparison.OrdinalIgnoreCase) Then
                        Dim fac = ConvertirDecimal(row("FactorConversion"))
                        If fac > 0D Then cantBase = cant * fac
                    End If
                    pesoTotal += cantBase * peso
                End If
            Next
        End If
        lblTotal.Text = $"Total: ${total:N2}"
        lblPeso.Text = $"Peso: {pesoTotal:N2} kg"
        ' The weight is stored so other code can read it without recomputing.
        pesoTotalActual = pesoTotal
        ActualizarResaltadoGrid()
    End Sub

    Private Shared Function ConvertirDecimal(valor As Object) As Decimal
        ' Null and DBNull become 0, and text that does not parse also yields 0, because TryParse
        ' leaves resultado at its default.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Dim resultado As Decimal
        Decimal.TryParse(valor.ToString(), resultado)
        Return resultado
    End Function

    Private Shared Function EsFilaJalada(fila As DataRow) As Boolean
        ' A row counts as pulled only with a positive DetalleReferenciaId; null or 0 means
        ' captured here.
        Return Not fila.IsNull("DetalleReferenciaId") AndAlso
               Convert.ToInt64(fila("DetalleReferenciaId")) > 0L
    End Function

    Private Function PartidaCambiadaDeFila(fila As DataRow) As PartidaPrecioCambiadoDTO
        ' Only pulled rows with an article can have a changed price, and the lookup is by article,
        ' so every pulled row of the same article shares one entry.
        If partidasCambiadas.Count = 0 OrElse Not EsFilaJalada(fila) OrElse
           IsDBNull(fila("ArticuloId")) Then Return Nothing
        Dim partida As PartidaPrecioCambiadoDTO = Nothing
        Return If(partidasCambiadas.TryGetValue(CInt(fila("ArticuloId")), partida), partida, Nothing)
    End Function

    Private Sub CargarPartidasCambiadas(documentoOrigenId As Long, Optional conLeyenda As Boolean = True)
        ' Clearing first keeps marks from a previously pulled document from applying to the new
        ' one.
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
            partidasCambiadas(cambio.ArticuloId) = cambio
        Next
        ' Sin leyenda, las partidas quedan marcadas y no se muestra el aviso.
        If Not conLeyenda Then Return
        MessageBox.Show("Se respeta el precio del documento. Cambio el precio de lista de " &
                        CStr(cambios.Count) & " partida(s):" & Environment.NewLine &
                        String.Join(Environment.NewLine, cambios.Select(
                            Function(c) "  " & c.Codigo & " " & c.Descripcion & ": documento " &
                                        FormatoPos.Moneda(c.PrecioDocumento) & " -> hoy " &
                                        If(c.SinPrecioHoy, "sin precio de lista", FormatoPos.Moneda(c.PrecioHoy)))),
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Function ValidarCambiosPrecioPendientes(dt As DataTable, cajaId As Integer?) As Boolean
        ' Earlier results are cleared on every call, so an authorization from a previous attempt
        ' is never reused.
        pendienteAutorizacionPrecio = Nothing
        fichaCambioPrecio = Nothing
        If Not ClienteApi.ExigeAutorizacionCambioPrecio(cajaId) Then Return True

        ' Promotion rows are excluded, and the lock flags are read by position, so
        ' requiereAutorizacion must match candidatas index for index.
        Dim candidatas As List(Of DataRow) = dt.Rows.Cast(Of DataRow)() _
            .Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim requiereAutorizacion = EvaluarCandadoPrecio(candidatas)
        Dim cambiadas As List(Of DataRow) = candidatas _
            .Where(Function(f, indice) requiereAutorizacion(indice)).ToList()
        If cambiadas.Count = 0 Then Return True

        Dim detalle As String = "Cambios de precio en el documento:" & Environment.NewLine &
            String.Join(Environment.NewLine, cambiadas.Select(
                Function(f) "  " & f("Codigo").ToString() & " " & f("Descripcion").ToString() &
                            ": lista " & ConvertirDecimal(f("PrecioLista")).ToString("N2") &
                            " -> venta " & ConvertirDecimal(f("Precio")).ToString("N2") &
                            If(ConvertirDecimal(f("CostoPromedio")) > 0D,
                               " (costo " & ConvertirDecimal(f("CostoPromedio")).ToString("N2") & ")",
                               "")))
        Dim resultado As ResultadoAutorizacion = MotorAutorizacionesPos.SolicitarAutorizacion(
            True, "CAMBIO_PRECIO", detalle, tipoActual?.Id, tipoActual?.Codigo,
            Nothing, Nothing, Nothing, Nothing, "CAMBIO_PRECIO_VENTA",
            Sesion.SucursalPrincipalID, False)
        ' A denial puts every changed row back to its PrecioLista, recalculates, and returns False
        ' so the caller can stop saving.
        If Not resultado.Autorizado Then
            For Each fila In cambiadas
                fila("Precio") = fila("PrecioLista")
            Next
            ActualizarTotal()
            MessageBox.Show("Cambios de precio no autorizados. Se restauraron los precios de lista.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        fichaCambioPrecio = resultado.Ficha
        ' The authorizing user and the changed rows are kept for the save to consume together with
        ' the form from the authorization.
        pendienteAutorizacionPrecio = (resultado.UsuarioAutorizoId.Value,
                                       resultado.UsuarioAutorizoNombre, cambiadas)
        Return True
    End Function

End Class
