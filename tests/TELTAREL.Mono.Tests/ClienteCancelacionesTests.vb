' Drives the till's cancellation, return and shift-closing screens as the supervisor user, and
' checks each screen's effect with direct queries on the server's database.
' ClienteCancelacionesTests builds each sale through Venta, which reuses or opens the user's shift
' on caja 1 and prices two articles under new random codes. It then works VentaCancelacionForm and
' GestorDevolucionesForm through the ClienteCortesTests helpers, which reach their private fields
' and methods by name. ClienteCorteFormasPagoTests rings a sale through VentaForm and answers its
' modal payment windows from WinForms timers that tick while the blocking call runs. It then
' closes the shift in CajaCierreForm. Each screen must be worked in a user's order: search, then
' pick the row, then cancel, return or close.
Imports System.Windows.Forms

' 002: cancelling a sale and returning a card sale, as the factory till supervisor on a shift of CAJA1
' (two articles with 100 in stock each, sold through the server as the till does).
Public Class ClienteCancelacionesTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, "supervisor", "supervisor")
    End Sub

    ''' <summary>Una venta de dos articulos (2 x 116 y 1 x 58) en el turno del supervisor, pagada con la forma dada.</summary>
    Private Function Venta(forma As String) As (Id As Long, Articulos As Integer())
        ' Reuses the user's open shift on caja 1 if a previous test left one, so several sales in
        ' one server share a shift.
        Dim turno = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        If turno Is Nothing Then
            ' No shift yet: opens caja 1 with a zero fund and reads the new shift back, because
            ' the sale below needs its Id.
            TELTAREL.ClienteApi.AbrirCaja(1, TELTAREL.Sesion.UsuarioActualID, 0D, "", 1, Nothing)
            turno = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        End If
        ' Each call creates two new articles under a random "D" code, so stock counts start fresh
        ' for every test and are not shared with other sales.
        Dim ids = {116D, 58D}.Select(Function(precio)
                                         Dim codigo = "D" & Guid.NewGuid().ToString("N").Substring(0, 6)
                                         Dim id = ArticuloConPrecio(codigo, precio)
                                         Return id
                                     End Function).ToArray()
        Dim lineas = New List(Of TELTAREL.LineaVentaDTO) From {
            New TELTAREL.LineaVentaDTO With {.ArticuloId = ids(0), .AlmacenId = 1, .Cantidad = 2, .PrecioUnitario = 116D},
            New TELTAREL.LineaVentaDTO With {.ArticuloId = ids(1), .AlmacenId = 1, .Cantidad = 1, .PrecioUnitario = 58D}}
        ' When several companies define the same payment code, takes the row of the lowest
        ' empresa_id.
        Dim formaId = CInt(servidor.Consultar($"SELECT id FROM cat_formas_pago WHERE codigo = '{forma}' ORDER BY empresa_id LIMIT 1"))
        ' The single payment covers the whole ticket: 2 x 116 + 1 x 58 = 290. A bank is set only
        ' for the card code "TDC".
        Dim pagos = New List(Of TELTAREL.PagoDTO) From {New TELTAREL.PagoDTO With {.FormaPagoId = formaId, .Importe = 290D, .Recibido = 290D, .Referencia = "AUT77", .Banco = If(forma = "TDC", "BANORTE", Nothing)}}
        ' Returns the new document's id together with the article ids, so callers can look up its
        ' folio and check each article's stock.
        Return (TELTAREL.ClienteApi.RegistrarDocumentoVenta("VS0201", 1, 1, Nothing, TELTAREL.Sesion.UsuarioActualID, turno.Id, 1, lineas, pagos, "", False,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), ids)
    End Function

    ''' <summary>
    ''' Reads stock for warehouse 1 only, the warehouse every sale line here uses.
    ''' </summary>
    Private Function Existencia(articulo As Integer) As Decimal
        Return CDec(servidor.Consultar($"SELECT existencia FROM cat_existencias_articulo WHERE articulo_id = {articulo} AND almacen_id = 1"))
    End Function

    ' A cash sale found by its folio in VentaCancelacionForm: without a reason the screen refuses with its
    ' message; with one it is cancelled on the server and both articles are back in stock.
    <Fact>
    Public Sub Cancelacion_LaVentaQuedaCanceladaYSuExistenciaVuelve()
        ' Cash sale. The first article starts at 100 and the sale takes 2 of it, so 98 is asserted
        ' before any cancelling.
        Dim v = Venta("EFE")
        Assert.Equal(98D, Existencia(v.Articulos(0)))
        Using f As New TELTAREL.VentaCancelacionForm()
            f.Show()
            ' The screen searches by folio, so the sale's folio is read from the server rather
            ' than built from its id.
            ClienteCortesTests.Campo(Of TextBox)(f, "txtFolio").Text = CStr(servidor.Consultar($"SELECT folio FROM ven_documentos WHERE id = {v.Id}"))
            ClienteCortesTests.Llamar(f, "Buscar", Nothing, EventArgs.Empty)
            Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "grid")
            ' Single fails if the search shows no row, or more than one row, for this sale's id.
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(r.Cells("id").Value) = v.Id).Cells("folio")
            Dim boton = ClienteCortesTests.Campo(Of Button)(f, "btnCancelar")
            ' First click with an empty reason: the collected messages must include the screen's
            ' request for one.
            Assert.Contains(ClienteCortesTests.Contestando(f, Sub() boton.PerformClick()), Function(a) a.Contains("Captura el motivo de la cancelacion."))
            ClienteCortesTests.Campo(Of TextBox)(f, "txtMotivo").Text = "Se cobro dos veces"
            ' The second click carries the reason. Messages are joined into the failure text so a
            ' refusal from the server shows its own wording.
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() boton.PerformClick())
            Assert.True(avisos.Any(Function(a) a.Contains("Documento cancelado correctamente.")), String.Join(" | ", avisos))
        End Using
        Assert.Equal("CANCELADO", CStr(servidor.Consultar($"SELECT estatus FROM ven_documentos WHERE id = {v.Id}")))
        ' Both articles return to 100: the first gets its 2 back and the second its 1.
        Assert.Equal(100D, Existencia(v.Articulos(0)))
        Assert.Equal(100D, Existencia(v.Articulos(1)))
    End Sub

    ' A folio found: the row the search leaves selected can be cancelled without clicking it again.
    <Fact>
    Public Sub Cancelacion_LaBusquedaDejaListoElBotonDelRenglonElegido()
        Dim v = Venta("EFE")
        Using f As New TELTAREL.VentaCancelacionForm()
            f.Show()
            ClienteCortesTests.Campo(Of TextBox)(f, "txtFolio").Text = CStr(servidor.Consultar($"SELECT folio FROM ven_documentos WHERE id = {v.Id}"))
            ClienteCortesTests.Llamar(f, "Buscar", Nothing, EventArgs.Empty)
            ' Only the search has run, with no click on the grid, so the enabled button proves the
            ' search itself selects a row.
            Assert.True(ClienteCortesTests.Campo(Of Button)(f, "btnCancelar").Enabled)
        End Using
    End Sub

    ' A ticket paid by card: returning it in cash is refused with the server's reason; "Al mismo medio"
    ' registers the return on the card for the line's amount.
    <Fact>
    Public Sub Devolucion_UnaVentaConTarjetaSeRegresaAlMismoMedio()
        ' Card sale: Venta sets a bank on the payment because the code is "TDC".
        Dim v = Venta("TDC")
        Using f As New TELTAREL.GestorDevolucionesForm(False)
            f.Show()
            ' Loads the ticket list; the arguments are passed to the form's BuscarDias as they
            ' stand.
            ClienteCortesTests.Llamar(f, "BuscarDias", 0, False)
            Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "gridTickets")
            ' First, not Single: only the sale's row is needed, and the list may hold other
            ' tickets.
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CLng(r.Cells("id").Value) = v.Id).Cells("folio")
            ClienteCortesTests.Llamar(f, "TicketSeleccionado", grid, EventArgs.Empty)
            ' Writes the quantity into the bound DataTable, as typing in the grid would: one unit
            ' of the first line.
            CType(ClienteCortesTests.Campo(Of DataGridView)(f, "gridRenglones").DataSource, DataTable).Rows(0)("cantidad_devolver") = 1D
            ClienteCortesTests.Campo(Of TextBox)(f, "txtMotivo").Text = "Defectuoso"
            ' Registering in cash must be refused, and the refusal text explains that the ticket
            ' was paid by card or transfer.
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Campo(Of Button)(f, "btnRegistrar").PerformClick())
            Assert.True(avisos.Any(Function(a) a.Contains("se cobro con tarjeta o transferencia")), String.Join(" | ", avisos))
            ' After that refusal the screen shows the "same payment method" button, which this
            ' test then presses.
            Dim medio = ClienteCortesTests.Campo(Of Button)(f, "btnMedio")
            Assert.True(medio.Visible)
            avisos = ClienteCortesTests.Contestando(f, Sub() medio.PerformClick())
            Assert.True(avisos.Any(Function(a) a.Contains("al mismo medio de pago")), String.Join(" | ", avisos))
        End Using
        ' The return is the document that refers back to the sale through documento_referencia_id.
        Assert.Equal("MEDIO", CStr(servidor.Consultar($"SELECT forma_devolucion FROM ven_documentos WHERE documento_referencia_id = {v.Id}")))
        ' One unit of the 116 line returned, so the return's total is -116.
        Assert.Equal(-116D, CDec(servidor.Consultar($"SELECT total FROM ven_documentos WHERE documento_referencia_id = {v.Id}")))
    End Sub
End Class

' 002: the corte of a shift (a server of its own, so the shift holds only this sale): the till supervisor
' opens CAJA1 with no fund, sells two articles at the counter (VentaForm, 336.40 with tax) charged 200 in
' cash and the rest by card (its bank and authorization in the card window), and the closing screen shows each form's total as the server computes it; closed counting the
' 200 bill, the corte expects 200 and has no difference.
Public Class ClienteCorteFormasPagoTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, "supervisor", "supervisor")
    End Sub

    ''' <summary>Corre la accion contestando la ventana de la tarjeta: el primer banco y la autorizacion dada.</summary>
    Friend Shared Sub ConTarjeta(autorizacion As String, accion As Action)
        ' A WinForms timer ticks on the UI thread even while accion blocks in a modal window, so
        ' it can fill the card dialog. Disposing it when the Using ends stops the polling.
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       ' ToList copies the open windows first, because Aceptar can
                                       ' close one while the loop runs.
                                       For Each t In Application.OpenForms.OfType(Of TELTAREL.TarjetaPagoForm)().Where(Function(x) x.Visible).ToList()
                                           ' Presses the first bank button and types the given
                                           ' authorization, then accepts the dialog.
                                           ClienteCortesTests.Campo(Of List(Of Button))(t, "botonesBanco")(0).PerformClick()
                                           ClienteCortesTests.Campo(Of TextBox)(t, "txtAutorizacion").Text = autorizacion
                                           ClienteCortesTests.Llamar(t, "Aceptar", Nothing, EventArgs.Empty)
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
    End Sub

    <Fact>
    Public Sub Corte_EfectivoYTarjetaPorFormaDePago()
        ' Opens caja 1 with a zero fund, so the cash expected at closing is only the cash charged.
        TELTAREL.ClienteApi.AbrirCaja(1, TELTAREL.Sesion.UsuarioActualID, 0D, "", 1, Nothing)
        ' A new suffix keeps the article codes unique on a server that is reused across test runs.
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        For Each a In {("A", 116D), ("B", 58D)}
            ' impuesto_id 1 gives the article its tax. One price range for quantities 0 to
            ' 999999.999 prices any amount sold, and 100 units are put in stock.
            Dim id = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('{a.Item1}{sufijo}', 'Articulo {a.Item1}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
            servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({id}, 1, NULL, 0, 999999.999, {a.Item2})")
            servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({id}, 1, 100)")
        Next
        ' Card payment id, taken from the lowest company as in Venta.
        Dim tdc = CInt(servidor.Consultar("SELECT id FROM cat_formas_pago WHERE codigo = 'TDC' ORDER BY empresa_id LIMIT 1"))
        Dim avisos As New List(Of String)
        Using f As New TELTAREL.VentaForm()
            f.Show()
            Application.DoEvents()
            ' A scanned twice and B once: 2 x 116 + 58 = 290 before tax, which is 336.40 once tax
            ' is added.
            For Each codigo In {"A" & sufijo, "A" & sufijo, "B" & sufijo}
                Dim txt = ClienteCortesTests.Campo(Of TextBox)(f, "txtCodigo")
                txt.Text = codigo
                ' Calls the private key handler with Enter, as a scanner would after typing the
                ' code.
                f.GetType().GetMethod("TxtCodigoKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, {txt, New KeyEventArgs(Keys.Enter)})
            Next
            Dim cobrado = False
            ' Polls every 200 ms while Cobrar blocks on the payment window below.
            Using reloj As New Timer With {.Interval = 200}
                AddHandler reloj.Tick, Sub()
                                           ' Closes any change window, and any message box
                                           ' carrying the sale form's caption, so Cobrar is not
                                           ' left waiting on them.
                                           For Each c In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso (TypeOf x Is TELTAREL.CambioVentaForm OrElse x.Text = f.Text AndAlso x IsNot f)).ToList()
                                               ' Keeps the string fields of each closed window, so
                                               ' a failed count below can show what those windows
                                               ' said.
                                               avisos.Add(String.Join(" ", c.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(q) q.FieldType Is GetType(String)).Select(Function(q) CStr(q.GetValue(c)))))
                                               c.Close()
                                           Next
                                           Dim pago = Application.OpenForms.OfType(Of TELTAREL.PagoForm)().FirstOrDefault(Function(p) p.Visible)
                                           ' cobrado makes the payment be filled only once, even
                                           ' if the window stays visible across several ticks.
                                           If pago Is Nothing OrElse cobrado Then Return
                                           cobrado = True
                                           ' Charges 200.00 in cash in the first row; the card
                                           ' form chosen next takes the remaining 136.40.
                                           ClienteCortesTests.Campo(Of DataGridView)(pago, "grid").Rows(0).Cells("importe").Value = "200.00"
                                           ClienteCortesTests.Llamar(pago, "ElegirFormaDePago", tdc)
                                           ' Aceptar opens the card window, so it runs inside
                                           ' ConTarjeta, which answers that window with
                                           ' authorization "4711".
                                           ConTarjeta("4711", Sub() ClienteCortesTests.Llamar(pago, "Aceptar", Nothing, EventArgs.Empty))
                                       End Sub
                reloj.Start()
                ClienteCortesTests.Llamar(f, "Cobrar", Nothing, EventArgs.Empty)
            End Using
        End Using
        Dim turno = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        ' Two payment rows for the shift, one cash and one card. The messages gathered from closed
        ' windows explain a failure.
        Assert.True(2L = CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_documentos_pagos p JOIN ven_documentos d ON d.id = p.documento_id WHERE d.caja_sesion_id = {turno.Id}")), String.Join(" | ", avisos))
        ' The closing screen works on the shift that was just read back from the server.
        Using f As New TELTAREL.CajaCierreForm(turno, True)
            f.Show()
            ' The closing screen shows the per-payment-method totals in one label, found by its
            ' "voucher" wording: 200 in cash, 136.40 by card.
            Dim formas = f.Controls.OfType(Of Label)().Single(Function(l) l.Text.Contains("voucher")).Text
            Assert.Contains("(1 operacion):  $200.00", formas)
            Assert.Contains("(1 voucher):  $136.40", formas)
            ' Expected cash is the zero fund plus the 200 charged in cash. The card amount is not
            ' counted as cash.
            Assert.Equal("200.00", ClienteCortesTests.Campo(Of Label)(f, "lblEsperado").Text)
            Dim conteo = ClienteCortesTests.Campo(Of TELTAREL.ConteoDenominacionesControl)(f, "conteo")
            Dim rejilla = ClienteCortesTests.Campo(Of DataGridView)(conteo, "grid")
            rejilla.CurrentCell = rejilla.Rows(2).Cells(0)
            ClienteCortesTests.Campo(Of TextBox)(conteo, "txtCantidad").Text = "1"
            ' Commits the typed quantity to the selected denomination row; otherwise the count
            ' would still be pending when the shift is closed.
            conteo.AplicarPendiente()
            ' DialogResult OK means the close was accepted. Otherwise the messages captured during
            ' Aceptar are shown.
            Dim cierre = ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Llamar(f, "Aceptar", Nothing, EventArgs.Empty))
            Assert.True(f.DialogResult = DialogResult.OK, String.Join(" | ", cierre))
        End Using
        Assert.Equal(200D, CDec(servidor.Consultar($"SELECT efectivo_esperado FROM ven_caja_sesiones WHERE id = {turno.Id}")))
        ' The counted cash equals the expected 200, so the stored difference is zero.
        Assert.Equal(0D, CDec(servidor.Consultar($"SELECT diferencia FROM ven_caja_sesiones WHERE id = {turno.Id}")))
    End Sub
End Class
