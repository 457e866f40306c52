' Tests for DocumentoVentaForm, each opened with a document type code and driven through private
' handlers called by the inherited Llamar: Guardar, AgregarPorCodigoKeyDown, JalarDocumento and
' AplicarPromociones. Articles come from ArticuloConPrecio and customers from SQL. A
' five-character suffix from a new GUID keeps every code unique on the shared server. Outcomes are
' read from the server's tables or from the DataTable behind the form's grid. Dialogs raised
' during a handler are answered by the local Contestando, whose collected texts carry the screen's
' messages.
Imports System.Reflection
Imports System.Windows.Forms

' 002: quotes, orders and delivery notes (DocumentoVentaForm) on the built server: an order for a
' customer with two articles is saved; without articles the screen refuses with its message; a quotation
' pulled into a delivery note after a price change brings the screen's warning; a price typed with the grid
' sorted goes to the chosen row; a promotion reapplied on a second save keeps the unit it took.
Public Class ClienteDocumentoVentaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, True)
    End Sub

    ''' <summary>
    ''' Runs accion while a 200 ms timer answers dialogs. Each visible form other than f counts if
    ''' its title equals f's or it is Mono's MessageBoxForm. For each one, the timer records all its
    ''' private string fields joined by spaces, which catches the message whatever field holds it.
    ''' It then sets DialogResult to Yes, which closes a modal window. Ticks only fire while accion
    ''' pumps messages, so a handler that shows nothing leaves the list empty. Disposing the timer
    ''' stops answering once accion returns.
    ''' </summary>
    Private Shared Function Contestando(f As Form, accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       ' ToList snapshots OpenForms, because setting DialogResult
                                       ' closes windows and would change the collection during the
                                       ' loop.
                                       For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f AndAlso x.Visible AndAlso (x.Text = f.Text OrElse x.GetType().Name = "MessageBoxForm")).ToList()
                                           textos.Add(String.Join(" ", ventana.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(ventana)))))
                                           ventana.DialogResult = DialogResult.Yes
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return textos
    End Function

    <Fact>
    Public Sub Pedido_SinArticulosSeRechazaYConDosSeGuarda()
        ' First five hex digits of a new GUID, upper-cased, so codes like "A" & sufijo do not
        ' collide with earlier runs.
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        For Each c In {"A", "B"}
            Dim id = ArticuloConPrecio(c & sufijo, 50D)
        Next
        Dim clienteId = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id) VALUES (1, 'C{sufijo}', 'Cliente {sufijo}', true, 1) RETURNING id"))
        Using f As New TELTAREL.DocumentoVentaForm("VN0102")
            f.Show()
            Application.DoEvents()
            ' Guardar with an empty grid must yield the refusal text.
            Dim avisos = Contestando(f, Sub() Llamar(f, "Guardar", Nothing, EventArgs.Empty))
            Assert.Contains(avisos, Function(a) a.Contains("Agrega al menos un articulo."))
            Campo(Of ComboBox)(f, "cboCliente").SelectedValue = clienteId
            For Each c In {"A", "B"}
                Dim txt = Campo(Of TextBox)(f, "txtBuscarArticulo")
                txt.Text = c & sufijo
                ' Simulates pressing Enter in the search box, with the box as sender.
                Llamar(f, "AgregarPorCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            Next
            Contestando(f, Sub() Llamar(f, "Guardar", Nothing, EventArgs.Empty))
        End Using
        ' The customer is new, so the highest id of this type for it is the document just saved.
        Dim doc = CLng(servidor.Consultar($"SELECT MAX(d.id) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE t.codigo = 'VN0102' AND d.cliente_id = {clienteId}"))
        ' One detail row per article added: A and B.
        Assert.Equal(2L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id = {doc}")))
    End Sub

    ''' <summary>A quotation pulled into a delivery note after its article's price changed: the screen warns
    ''' that the list price moved and keeps the quotation's price.</summary>
    <Fact>
    Public Sub Remision_AlJalarUnaCotizacionAvisaDelPrecioQueCambio()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim id = ArticuloConPrecio("P" & sufijo, 50D)
        Dim clienteId = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id) VALUES (1, 'C{sufijo}', 'Cliente {sufijo}', true, 1) RETURNING id"))
        Using f As New TELTAREL.DocumentoVentaForm("VN0101")
            f.Show()
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboCliente").SelectedValue = clienteId
            Dim txt = Campo(Of TextBox)(f, "txtBuscarArticulo")
            txt.Text = "P" & sufijo
            Llamar(f, "AgregarPorCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            ' Saves the quotation with the article at its price of 50.
            Contestando(f, Sub() Llamar(f, "Guardar", Nothing, EventArgs.Empty))
        End Using
        ' Exactly one document for the new customer confirms the first save.
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_documentos WHERE cliente_id = {clienteId}")))
        ' Raises the list price to 60 after the quotation was stored at 50, so pulling it in finds
        ' a changed price.
        servidor.Consultar($"UPDATE cat_articulo_precios_rango SET precio = 60 WHERE articulo_id = {id}")
        Using f As New TELTAREL.DocumentoVentaForm("VS0103")
            f.Show()
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboCliente").SelectedValue = clienteId
            Dim avisos As List(Of String)
            ' A second timer picks the first row in the document search dialog. Ticks while its
            ' grid is still empty are skipped until rows load.
            Using elegir As New Timer With {.Interval = 200}
                AddHandler elegir.Tick, Sub()
                                            For Each dialogo In Application.OpenForms.OfType(Of TELTAREL.BuscarDocumentoCadenaForm)().Where(Function(x) x.Visible).ToList()
                                                Dim grid = Campo(Of DataGridView)(dialogo, "grid")
                                                If grid.Rows.Count = 0 Then Continue For
                                                ' Setting CurrentCell on folio makes row 0 current,
                                                ' the row Seleccionar acts on.
                                                grid.CurrentCell = grid.Rows(0).Cells("folio")
                                                Llamar(dialogo, "Seleccionar", Nothing, EventArgs.Empty)
                                            Next
                                        End Sub
                elegir.Start()
                avisos = Contestando(f, Sub() Llamar(f, "JalarDocumento", Nothing, EventArgs.Empty))
            End Using
            ' The warning must name one changed line and the article's code.
            Assert.Contains(avisos, Function(a) a.Contains("Cambio el precio de lista de 1 partida(s)") AndAlso a.Contains("P" & sufijo))
            ' IsNewRow excludes the grid's blank add-row, leaving the single line pulled from the
            ' quotation.
            Assert.Equal(1, Campo(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
        End Using
    End Sub

    ''' <summary>With the grid sorted by code (B above A), a price typed in the search box goes to the row the
    ''' cashier chose, not to the table row at the same position.</summary>
    <Fact>
    Public Sub Pedido_ConElGridOrdenadoElPrecioVaAlRenglonElegido()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Using f As New TELTAREL.DocumentoVentaForm("VN0102")
            f.Show()
            Application.DoEvents()
            Dim txt = Campo(Of TextBox)(f, "txtBuscarArticulo")
            For Each c In {"A", "B"}
                ArticuloConPrecio(c & sufijo, 50D)
                txt.Text = c & sufijo
                Llamar(f, "AgregarPorCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            Next
            Dim grid = Campo(Of DataGridView)(f, "grid")
            ' Both codes share the suffix, so descending order puts "B…" above "A…". B is still
            ' the second row of the DataTable.
            grid.Sort(grid.Columns("Codigo"), System.ComponentModel.ListSortDirection.Descending)
            ' Display row 0 is B's row, while table row 0 is A's. This is the mismatch under test.
            grid.CurrentCell = grid.Rows(0).Cells("Codigo")
            ' Re-reads the DataTable on each call, keyed by code, so prices are compared by row
            ' content regardless of view order.
            Dim precios = Function() DirectCast(grid.DataSource, DataTable).Rows.Cast(Of DataRow)().ToDictionary(Function(r) CStr(r("Codigo")), Function(r) CDec(r("Precio")))
            Dim precioA = precios()("A" & sufijo)
            ' A number typed in the search box and confirmed with Enter is expected to land as the
            ' price of the current row.
            txt.Text = "57"
            Llamar(f, "AgregarPorCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            Assert.Equal(57D, precios()("B" & sufijo))
            Assert.Equal(precioA, precios()("A" & sufijo))
        End Using
    End Sub

    ''' <summary>A promotion that gives away the one unit carried (1 free of 1) empties the article's row; each
    ''' save attempt undoes and reapplies the promotions, and the unit stays in the document.</summary>
    <Fact>
    Public Sub Pedido_AlReaplicarLaPromocionNoSePierdeLoTomado()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim id = ArticuloConPrecio("R" & sufijo, 50D)
        Dim promo = CInt(servidor.Consultar($"INSERT INTO ven_promociones (empresa_id, codigo, nombre, base_condicion) VALUES (1, 'P{sufijo}', 'Regalo {sufijo}', 'CANTIDAD') RETURNING id"))
        ' Condition: at least 1 unit of the article.
        servidor.Consultar($"INSERT INTO ven_promociones_condicion (promocion_id, alcance, articulo_id, cantidad_minima) VALUES ({promo}, 'ARTICULO', {id}, 1)")
        ' Prize: 1 unit of the same article free, taken from what is carried. With 1 carried, the
        ' whole unit becomes the prize.
        servidor.Consultar($"INSERT INTO ven_promociones_premio (promocion_id, tipo_premio, articulo_id, cantidad, sale_de_lo_llevado) VALUES ({promo}, 'GRATIS', {id}, 1, true)")
        Using f As New TELTAREL.DocumentoVentaForm("VN0102")
            f.Show()
            Application.DoEvents()
            Dim txt = Campo(Of TextBox)(f, "txtBuscarArticulo")
            txt.Text = "R" & sufijo
            Llamar(f, "AgregarPorCodigoKeyDown", txt, New KeyEventArgs(Keys.Enter))
            ' Two calls stand for two save attempts. The second must not lose the unit the first
            ' turned into the prize.
            For intento = 1 To 2
                Llamar(f, "AplicarPromociones")
            Next
            Dim filas = DirectCast(Campo(Of DataGridView)(f, "grid").DataSource, DataTable).Rows.Cast(Of DataRow)().ToList()
            ' Quantity across all rows must still total 1.
            Assert.Equal(1D, filas.Sum(Function(r) CDec(r("Cantidad"))))
            ' Exactly one row remains, and it carries the promotion's id.
            Assert.Equal(promo, CInt(filas.Single()("PromocionId")))
        End Using
    End Sub
End Class
