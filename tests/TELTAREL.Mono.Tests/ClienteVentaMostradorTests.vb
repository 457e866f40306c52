' Each test opens a shift on CAJA1, seeds articles under a random suffix so repeated runs never
' collide, drives VentaForm by calling its handlers and reading its controls by name, and then
' checks the outcome with SQL on the server. Cobrar and AbrirPedidosPorSurtir open modal windows
' and do not return until those windows close. A WinForms Timer ticking every 200 ms runs on the
' UI thread inside that modal loop and answers PagoForm, CambioVentaForm and PedidosPorSurtirForm.
' The detail-mode test changes till 1 and restores it in Finally, so the other tests still see
' grouped lines.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the counter point of sale (VentaForm) on the built server: two articles scanned by code, a
' customer chosen, charged in cash with change; the sale lands in ven_documentos with its lines.
Public Class ClienteVentaMostradorTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, True)
    End Sub


    <Fact>
    Public Sub Mostrador_DosArticulosClienteYCobroEnEfectivo()
        TurnoAbiertoEnCaja1()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        ArticuloConPrecio("A" & sufijo, 116D)
        ArticuloConPrecio("B" & sufijo, 58D)
        Dim clienteId = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id) VALUES (1, 'C{sufijo}', 'Cliente {sufijo}', true, 1) RETURNING id"))
        ' The count before the sale lets the final check expect exactly one new document.
        Dim antes = CLng(servidor.Consultar("SELECT COUNT(*) FROM ven_documentos"))
        Using f As New TELTAREL.VentaForm()
            f.Show()
            ' Pending window messages are pumped so the shown form finishes opening before its
            ' controls are set.
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboCliente").SelectedValue = clienteId
            ' A is scanned twice and B once; in grouped mode the two A scans merge into one line,
            ' so the ticket has 2 lines, not 3.
            For Each codigo In {"A" & sufijo, "A" & sufijo, "B" & sufijo}
                Dim txt = Campo(Of TextBox)(f, "txtCodigo")
                txt.Text = codigo
                ' The Enter key is handed straight to the key handler, as if it were typed in the
                ' code box.
                Llamar(f, "TxtCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            Next
            Assert.Equal(2, CInt(Campo(Of Label)(f, "lblPartidas").Text))
            Dim vioCambio = False
            ' The timer must be started before Cobrar is called, because Cobrar blocks until the
            ' payment window closes.
            Using reloj As New Timer With {.Interval = 200}
                AddHandler reloj.Tick, Sub()
                                           ' The list is copied with ToList because closing a
                                           ' window changes Application.OpenForms while the loop
                                           ' runs.
                                           For Each c In Application.OpenForms.OfType(Of TELTAREL.CambioVentaForm)().Where(Function(x) x.Visible).ToList()
                                               vioCambio = True
                                               c.Close()
                                           Next
                                           Dim pago = Application.OpenForms.OfType(Of TELTAREL.PagoForm)().FirstOrDefault(Function(p) p.Visible)
                                           If pago Is Nothing Then Return
                                           ' 400.00 in the cash row is more than the seeded 2×116
                                           ' + 58 = 290, so the sale gives change and
                                           ' CambioVentaForm appears.
                                           Campo(Of DataGridView)(pago, "grid").Rows(0).Cells("importe").Value = "400.00"
                                           Llamar(pago, "Aceptar", Nothing, EventArgs.Empty)
                                       End Sub
                reloj.Start()
                Llamar(f, "Cobrar", Nothing, EventArgs.Empty)
            End Using
            Assert.True(vioCambio)
            Assert.Contains("Cambio", Campo(Of Label)(f, "lblArticuloSeleccionado").Text)
            ' Zero lines after the charge shows that the ticket was cleared for the next sale.
            Assert.Equal(0, CInt(Campo(Of Label)(f, "lblPartidas").Text))
        End Using
        Assert.Equal(antes + 1, CLng(servidor.Consultar("SELECT COUNT(*) FROM ven_documentos")))
        ' The newest id is taken as this sale, which holds only while nothing else writes
        ' ven_documentos during the test.
        Dim doc = CLng(servidor.Consultar("SELECT MAX(id) FROM ven_documentos"))
        Assert.Equal(clienteId, CInt(servidor.Consultar($"SELECT cliente_id FROM ven_documentos WHERE id = {doc}")))
        ' There are two detail rows, one per grouped line, not one per scan.
        Assert.Equal(2L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id = {doc}")))
    End Sub

    ' Detail mode (the till's lines AMBOS, detail on): four scans of one article are four rows of 1, all at the
    ' price of the tier their sum reaches.
    <Fact>
    Public Sub Mostrador_ModoDetalle_CadaCapturaEsUnRenglonAlPrecioDeLaSuma()
        TurnoAbiertoEnCaja1()
        Dim codigo = "D" & Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim id = ArticuloConPrecio(codigo, 100D)
        ' The seeded first tier is capped at 2.99, so quantities from 1 to 2.99 stay at 100.
        servidor.Consultar($"UPDATE cat_articulo_precios_rango SET limite_superior = 2.99 WHERE articulo_id = {id}")
        ' A second tier from 3 upward at 80 is added, so a total of 4 falls in it.
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({id}, 2, NULL, 3, 999999.999, 80)")
        ' Every scan becomes its own row in this mode; the Finally block puts the till back to
        ' AGRUPADO so the other tests keep merging scans.
        servidor.Consultar("UPDATE cat_cajas SET modo_renglones = 'AMBOS', modo_detalle = true WHERE id = 1")
        Try
            Using f As New TELTAREL.VentaForm()
                f.Show()
                Application.DoEvents()
                For i = 1 To 4
                    Dim txt = Campo(Of TextBox)(f, "txtCodigo")
                    txt.Text = codigo
                    Llamar(f, "TxtCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
                Next
                Dim filas = Campo(Of DataTable)(f, "detalle").Rows.Cast(Of DataRow)().ToList()
                ' The price for quantity 4 must differ from the price for 1, which proves the tier
                ' changes; each of the four rows of 1 must carry the price for 4 (1+1+1+1 = 4 ≥
                ' 3).
                Dim escala = TELTAREL.ClienteApi.ObtenerPrecioVenta(id, 1, 1, 4D)
                Assert.NotEqual(TELTAREL.ClienteApi.ObtenerPrecioVenta(id, 1, 1, 1D), escala)
                Assert.Equal(4, filas.Count)
                Assert.All(filas, Sub(r) Assert.Equal(1D, CDec(r("cantidad"))))
                Assert.All(filas, Sub(r) Assert.Equal(escala, CDec(r("precio_unitario"))))
            End Using
        Finally
            servidor.Consultar("UPDATE cat_cajas SET modo_renglones = 'AGRUPADO', modo_detalle = false WHERE id = 1")
        End Try
    End Sub

    ' With the grid sorted by article, a quantity typed in its first row reprices that row.
    <Fact>
    Public Sub Mostrador_CantidadEnLaGrillaOrdenadaRecalculaSuRenglon()
        TurnoAbiertoEnCaja1()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        ArticuloConPrecio("A" & sufijo, 116D)
        ArticuloConPrecio("B" & sufijo, 58D)
        Using f As New TELTAREL.VentaForm()
            f.Show()
            Application.DoEvents()
            For Each codigo In {"A" & sufijo, "B" & sufijo}
                Dim txt = Campo(Of TextBox)(f, "txtCodigo")
                txt.Text = codigo
                Llamar(f, "TxtCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            Next
            ' A reference to B's DataRow is kept before sorting; sorting reorders the grid, not
            ' the table.
            Dim b = Campo(Of DataTable)(f, "detalle").Rows(1)
            ' With quantity 1 the line total equals the unit price, so 3 units must give 3 ×
            ' unidad.
            Dim unidad = CDec(b("total_linea"))
            Dim grid = Campo(Of DataGridView)(f, "grid")
            ' The test expects the descending sort to move B's line to grid row 0, so grid row 0
            ' and table row 1 become the same row while their indexes differ.
            grid.Sort(grid.Columns("descripcion"), System.ComponentModel.ListSortDirection.Descending)
            grid.Rows(0).Cells("cantidad").Value = 3D
            ' The edit made through the sorted grid must reprice the bound row B, not the table's
            ' row 0.
            Assert.Equal(3D * unidad, CDec(b("total_linea")))
        End Using
    End Sub

    ' An order to fill is loaded into the ticket from "Pedidos" and charged: its lines end filled.
    <Fact>
    Public Sub Mostrador_PedidoPorSurtirSeCargaYSeCobra()
        Dim usuario = TELTAREL.Sesion.UsuarioActualID
        TurnoAbiertoEnCaja1()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim lineas As New List(Of TELTAREL.LineaVentaDTO)
        For Each c In {"A", "B"}
            Dim id = ArticuloConPrecio(c & sufijo, 30D)
            ' Two lines of 2 at 30 make an order of 120.
            lineas.Add(New TELTAREL.LineaVentaDTO With {.ArticuloId = id, .AlmacenId = 1, .Cantidad = 2, .PrecioUnitario = 30D})
        Next
        Dim clienteId = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id) VALUES (1, 'C{sufijo}', 'Cliente {sufijo}', true, 1) RETURNING id"))
        ' The order is registered with no shift; its returned id is used in the last query to
        ' check how much of it was filled.
        Dim pedido = TELTAREL.ClienteApi.RegistrarDocumentoVenta("VN0102", 1, 1, clienteId, usuario, Nothing, 1, lineas, Nothing, "", False,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Using f As New TELTAREL.VentaForm()
            f.Show()
            Application.DoEvents()
            Using reloj As New Timer With {.Interval = 200}
                ' One tick handles each window as it appears: it picks the customer's order and
                ' loads it, closes any change window, then pays the payment window.
                AddHandler reloj.Tick, Sub()
                                           Dim lista = Application.OpenForms.OfType(Of TELTAREL.PedidosPorSurtirForm)().FirstOrDefault(Function(p) p.Visible)
                                           If lista IsNot Nothing Then
                                               Dim g = Campo(Of DataGridView)(lista, "gridPedidos")
                                               g.CurrentCell = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Cliente").Value) = "Cliente " & sufijo).Cells(0)
                                               Llamar(lista, "Cargar")
                                           End If
                                           For Each c In Application.OpenForms.OfType(Of TELTAREL.CambioVentaForm)().Where(Function(x) x.Visible).ToList()
                                               c.Close()
                                           Next
                                           Dim pago = Application.OpenForms.OfType(Of TELTAREL.PagoForm)().FirstOrDefault(Function(p) p.Visible)
                                           If pago Is Nothing Then Return
                                           ' 500.00 is more than the order's 120, so the charge
                                           ' gives change.
                                           Campo(Of DataGridView)(pago, "grid").Rows(0).Cells("importe").Value = "500.00"
                                           Llamar(pago, "Aceptar", Nothing, EventArgs.Empty)
                                       End Sub
                reloj.Start()
                Llamar(f, "AbrirPedidosPorSurtir", Nothing, EventArgs.Empty)
                ' Once the order list closes, the ticket holds the order's two lines and its
                ' customer.
                Assert.Equal(2, CInt(Campo(Of Label)(f, "lblPartidas").Text))
                Assert.Equal(clienteId, CInt(Campo(Of ComboBox)(f, "cboCliente").SelectedValue))
                Llamar(f, "Cobrar", Nothing, EventArgs.Empty)
            End Using
        End Using
        ' A line is still open while its cantidad is greater than cantidad_referenciada, so zero
        ' open lines means every line was filled by the charged sale.
        Assert.Equal(0L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id = {pedido} AND cantidad - COALESCE(cantidad_referenciada, 0) > 0")))
    End Sub
End Class
