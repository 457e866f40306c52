Imports System.Reflection
Imports System.Windows.Forms

' 002: the sales screens (customer file, charge, pending ticket settlement)
' against the built server, logged in as the factory admin, on a shift of CAJA1.
Public Class ClienteVentasTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, True)
    End Sub

    ''' <summary>Corre la accion contestando (Si/Aceptar) cada aviso que abra el formulario; devuelve sus textos.</summary>
    Private Shared Function Contestando(f As Form, accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f AndAlso x.Text = f.Text AndAlso x.Visible).ToList()
                                           textos.Add(String.Join(" ", ventana.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(ventana)))))
                                           Dim boton = ventana.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse b.DialogResult = DialogResult.OK)
                                           If boton IsNot Nothing Then boton.PerformClick() Else ventana.DialogResult = DialogResult.OK
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return textos
    End Function

    Private Function FormaPago(codigo As String) As Integer
        Return CInt(servidor.Consultar($"SELECT id FROM cat_formas_pago WHERE codigo = '{codigo}' ORDER BY empresa_id LIMIT 1"))
    End Function

    ''' <summary>Escribe el importe (y la referencia) en el renglon de la forma dada del cobro.</summary>
    Private Shared Sub Renglon(pago As TELTAREL.PagoForm, formaId As Integer, importe As Decimal, Optional referencia As String = Nothing)
        Dim grid = Campo(Of DataGridView)(pago, "grid")
        If Not grid.Rows.Cast(Of DataGridViewRow)().Any(Function(r) CInt(r.Cells("forma").Value) = formaId) Then Llamar(pago, "ElegirFormaDePago", formaId)
        Dim fila = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("forma").Value) = formaId)
        fila.Cells("importe").Value = importe.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        If referencia IsNot Nothing Then fila.Cells("referencia").Value = referencia
        Llamar(pago, "RecalcularTotales")
    End Sub

    ' Customers: a file without a name is refused by the screen's message; with name and RFC it is
    ' saved, and reopening it loads what was saved.
    <Fact>
    Public Sub Clientes_SinNombreSeRechazaYConNombreSeGuarda()
        Dim rfc = "XAX" & Date.Now.ToString("yyMMdd") & Guid.NewGuid().ToString("N").Substring(0, 3).ToUpperInvariant()
        Dim id As Integer
        Using f As New TELTAREL.ClientesForm(Nothing)
            f.Show()
            Campo(Of TextBox)(f, "txtRfc").Text = rfc
            Dim avisos = Contestando(f, Sub() Assert.False(CBool(Llamar(f, "Guardar"))))
            Assert.Contains(avisos, Function(a) a.Contains("Escribe el nombre del cliente."))
            Campo(Of TextBox)(f, "txtNombre").Text = "Cliente " & rfc
            Campo(Of TextBox)(f, "txtCpFiscal").Text = "64000"
            Assert.True(CBool(Llamar(f, "Guardar")))
            id = f.IdGuardado
        End Using
        Assert.Equal(rfc, CStr(servidor.Consultar($"SELECT rfc FROM cat_clientes WHERE id = {id} AND cp_fiscal = '64000'")))
        Using f As New TELTAREL.ClientesForm(id)
            Assert.Equal("Cliente " & rfc, Campo(Of TextBox)(f, "txtNombre").Text)
        End Using
    End Sub

    ' Charge: cash and card on one ticket; the card needs its reference, a card may not pass the
    ' total, and the cash handed over gives change.
    <Fact>
    Public Sub Cobro_EfectivoYTarjetaConCambio()
        Dim efe = FormaPago("EFE"), tdc = FormaPago("TDC")
        Using pago As New TELTAREL.PagoForm(290D, Nothing, 1, 1, Nothing, False, "", False, "", True, "Cobro", False)
            pago.Show()
            Renglon(pago, efe, 200D)
            Renglon(pago, tdc, 90D)
            Dim avisos = Contestando(pago, Sub() Llamar(pago, "Aceptar", Nothing, EventArgs.Empty))
            Assert.Contains(avisos, Function(a) a.Contains("pide una referencia"))
            Renglon(pago, efe, 0D)
            Renglon(pago, tdc, 300D, "AUT123")
            avisos = Contestando(pago, Sub() Llamar(pago, "Aceptar", Nothing, EventArgs.Empty))
            Assert.Contains(avisos, Function(a) a.Contains("Solo el efectivo da cambio"))
            Renglon(pago, tdc, 90D)
            Renglon(pago, efe, 250D)
            ' The card's bank and authorization are asked in its own window (TarjetaPagoForm).
            ClienteCorteFormasPagoTests.ConTarjeta("AUT123", Sub() Llamar(pago, "Aceptar", Nothing, EventArgs.Empty))
            Assert.Equal(DialogResult.OK, pago.DialogResult)
            Assert.Equal(50D, pago.Cambio)
            Assert.Equal(290D, pago.Pagos.Sum(Function(p) p.Importe))
            Assert.Equal(200D, pago.Pagos.Single(Function(p) p.FormaPagoId = efe).Importe)
            Assert.Equal("Auth AUT123", pago.Pagos.Single(Function(p) p.FormaPagoId = tdc).Referencia)
            Assert.NotEmpty(pago.Pagos.Single(Function(p) p.FormaPagoId = tdc).Banco)
        End Using
    End Sub

    ' A ticket left pending payment (a till that does not charge) is settled at a charging till:
    ' the screen shows it, the charge takes cash with change, and the ticket ends LIQUIDADO.
    <Fact>
    Public Sub TicketPendiente_SeLiquidaEnCaja()
        ' The ticket is made at a floor till that does not charge (its shift seeded, then closed);
        ' the admin has no cashier profile to open tills, so its CAJA1 shift is seeded too.
        Dim usuario = TELTAREL.Sesion.UsuarioActualID
        Dim piso = CInt(servidor.Consultar($"INSERT INTO cat_cajas (codigo, descripcion, sucursal_id, almacen_id, cobra, activo) VALUES ('P{Guid.NewGuid().ToString("N").Substring(0, 5)}', 'Piso', 1, 1, false, true) RETURNING id"))
        Dim turnoPiso = CLng(servidor.Consultar($"INSERT INTO ven_caja_sesiones (caja_id, estatus, fondo_inicial, sucursal_id, usuario_apertura_id, fecha_apertura) VALUES ({piso}, 'ABIERTA', 0, 1, {usuario}, now()) RETURNING id"))
        Dim codigo = "T" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim art = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('{codigo}', 'Articulo {codigo}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({art}, 1, 100)")
        Dim lineas = New List(Of TELTAREL.LineaVentaDTO) From {New TELTAREL.LineaVentaDTO With {.ArticuloId = art, .AlmacenId = 1, .Cantidad = 3, .PrecioUnitario = 10D}}
        Dim ticket = TELTAREL.ClienteApi.RegistrarDocumentoVenta("VS0201", 1, 1, Nothing, usuario, turnoPiso, 1, lineas, Nothing, "", True,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal("PENDIENTE_PAGO", CStr(servidor.Consultar($"SELECT estatus FROM ven_documentos WHERE id = {ticket}")))
        Dim total = CDec(servidor.Consultar($"SELECT total FROM ven_documentos WHERE id = {ticket}"))
        servidor.Consultar($"UPDATE ven_caja_sesiones SET estatus = 'CERRADA', fecha_cierre = now() WHERE id = {turnoPiso}")
        TurnoAbiertoEnCaja1()

        Using f As New TELTAREL.LiquidarTicketForm(ticket)
            f.Show()
            Llamar(f, "Cargar")
            Assert.True(Campo(Of Button)(f, "btnCobrar").Enabled)
            ' The charge window opens modally: its cash row is set over the total and accepted.
            Dim pagado As Decimal = Math.Ceiling(total / 100D) * 100D + 100D
            Using reloj As New Timer With {.Interval = 200}
                AddHandler reloj.Tick, Sub()
                                           Dim pago = Application.OpenForms.OfType(Of TELTAREL.PagoForm)().FirstOrDefault(Function(p) p.Visible)
                                           If pago IsNot Nothing Then
                                               Campo(Of DataGridView)(pago, "grid").Rows(0).Cells("importe").Value = pagado.ToString(Globalization.CultureInfo.InvariantCulture)
                                               Llamar(pago, "Aceptar", Nothing, EventArgs.Empty)
                                           End If
                                       End Sub
                reloj.Start()
                Contestando(f, Sub() Llamar(f, "Cobrar", Nothing, EventArgs.Empty))
            End Using
        End Using
        Assert.Equal("LIQUIDADO", CStr(servidor.Consultar($"SELECT estatus FROM ven_documentos WHERE id = {ticket}")))
    End Sub

    ' Orders to fill: a customer order of two articles is listed by the till's warehouse with its
    ' lines, and choosing it hands it over for the point of sale to load.
    <Fact>
    Public Sub PedidosPorSurtir_ElPedidoDelClienteSeListaYSeElige()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim lineas As New List(Of TELTAREL.LineaVentaDTO)
        For Each c In {"A", "B"}
            Dim id = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('{c}{sufijo}', 'Articulo {c}{sufijo}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
            servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({id}, 1, 100)")
            lineas.Add(New TELTAREL.LineaVentaDTO With {.ArticuloId = id, .AlmacenId = 1, .Cantidad = 2, .PrecioUnitario = 25D})
        Next
        Dim clienteId = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id) VALUES (1, 'C{sufijo}', 'Cliente {sufijo}', true, 1) RETURNING id"))
        Dim pedido = TELTAREL.ClienteApi.RegistrarDocumentoVenta("VN0102", 1, 1, clienteId, TELTAREL.Sesion.UsuarioActualID, Nothing, 1, lineas, Nothing, "", False,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Using f As New TELTAREL.PedidosPorSurtirForm(1)
            f.Show()
            Dim grid = Campo(Of DataGridView)(f, "gridPedidos")
            Dim fila = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Cliente").Value) = "Cliente " & sufijo)
            grid.CurrentCell = fila.Cells(0)
            Llamar(f, "Cargar")
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.Equal(pedido, f.Elegido.Id)
            Assert.Equal(2, f.Elegido.Renglones.Count)
        End Using
    End Sub

    ' Bulk SAT validation: the SAT's answer file applied in ValidarClientesSatForm marks the
    ' customer whose RFC, name and zip it confirms as validated, and one it refuses as not.
    <Fact>
    Public Sub ValidacionSat_LaRespuestaDelSatMarcaAlCliente()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 3).ToUpperInvariant()
        Dim rfcBueno = "AAA" & Date.Now.ToString("yyMMdd") & sufijo, rfcMalo = "BBB" & Date.Now.ToString("yyMMdd") & sufijo
        Dim bueno = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, rfc, cp_fiscal, activo) VALUES (1, 'V{sufijo}', 'Cliente Bueno {sufijo}', '{rfcBueno}', '64000', true) RETURNING id"))
        Dim malo = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, rfc, cp_fiscal, activo) VALUES (1, 'W{sufijo}', 'Cliente Malo {sufijo}', '{rfcMalo}', '64000', true) RETURNING id"))
        Using f As New TELTAREL.ValidarClientesSatForm()
            f.Show()
            Llamar(f, "AplicarRespuesta", $"1|{rfcBueno}|CLIENTE BUENO {sufijo}|64000|RFC valido, y susceptible de recibir facturas" & vbCrLf &
                                           $"2|{rfcMalo}|CLIENTE MALO {sufijo}|64000|RFC no registrado en el padron de contribuyentes")
            Assert.Contains("1 validado(s)", Campo(Of Label)(f, "lblResultado").Text)
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM cat_clientes WHERE id = {bueno} AND sat_validado_datos IS NOT NULL")))
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM cat_clientes WHERE id = {malo} AND sat_validado_datos IS NULL AND sat_validacion_resultado LIKE '%no registrado%'")))
    End Sub
End Class
