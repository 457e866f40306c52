Imports System.Reflection
Imports System.Windows.Forms

' 002: the till screens (tills catalogue, surprise count, collections, returns,
' till prices) against the built server, logged in as the factory admin, on a shift of CAJA1.
Public Class ClienteCortesTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, True)
    End Sub

    ''' <summary>Corre la accion contestando (Si/Aceptar) cada aviso que abra el formulario; devuelve sus textos.</summary>
    Friend Shared Function Contestando(f As Form, accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f AndAlso x.Text = f.Text AndAlso x.Visible).ToList()
                                           textos.Add(String.Join(" ", ventana.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(ventana)))))
                                           ' Mono's message box answers by its buttons' texts (their DialogResult is not set).
                                           Dim boton = ventana.Controls.OfType(Of Button)().FirstOrDefault(Function(b) {"OK", "Yes", "Si", "Aceptar"}.Contains(b.Text.Replace("&", "").Replace("í", "i")))
                                           If boton IsNot Nothing Then boton.PerformClick()
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return textos
    End Function

    ' Tills catalogue: a till without a code is refused by the screen's message; with it, it is saved.
    <Fact>
    Public Sub Cajas_SinCodigoSeRechazaYConCodigoSeGuarda()
        Dim codigo = "C" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.CajasForm()
            Llamar(f, "Nueva")
            Campo(Of TextBox)(f, "txtDescripcion").Text = "Caja " & codigo
            Dim avisos = Contestando(f, Sub() Llamar(f, "Guardar"))
            Assert.Contains(avisos, Function(a) a.Contains("Captura el codigo de la caja."))
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Llamar(f, "Guardar")
        End Using
        Assert.Equal("Caja " & codigo, CStr(servidor.Consultar($"SELECT descripcion FROM cat_cajas WHERE codigo = '{codigo}'")))
    End Sub

    ' Till prices: a price that is no number is refused by the window's message; the public price typed is saved.
    <Fact>
    Public Sub PreciosCaja_ElPrecioCambiadoSeGuarda()
        Dim codigo = "P" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim id = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id) VALUES ('{codigo}', 'Articulo {codigo}', 1, 'PRODUCTO', 2, 1, true, 1) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({id}, 1, NULL, 0, 999999.999, 100)")
        Using f As New TELTAREL.PreciosArticuloCajaForm(id, 1)
            Dim filas = Campo(Of IEnumerable)(f, "filas").Cast(Of Object)().ToList()
            CType(filas(0).GetType().GetField("Item3").GetValue(filas(0)), TextBox).Text = "x"
            Assert.Contains(Contestando(f, Sub() Llamar(f, "Aceptar")), Function(a) a.Contains("no es valido"))
            CType(filas(0).GetType().GetField("Item3").GetValue(filas(0)), TextBox).Text = "125.50"
            Llamar(f, "Aceptar")
        End Using
        ' The scale keeps the price before tax; the till reads it back with its tax, as typed.
        Assert.Equal(125.5D, Math.Round(TELTAREL.ClienteApi.ObtenerPreciosCaja(id, 1, Nothing).Lineas.Single(Function(l) l.ListaPrecioId = 1).Precio, 2))
    End Sub
    ' Touch matrix: moving the second product of a line up puts it first.
    <Fact>
    Public Sub AcomodarMatriz_SubirPoneElProductoPrimero()
        Dim linea = CInt(servidor.Consultar($"INSERT INTO cat_lineas_articulo (codigo, descripcion, empresa_id) VALUES ('L{Guid.NewGuid().ToString("N").Substring(0, 6)}', 'Linea de prueba', 1) RETURNING id"))
        Dim ids = {"X", "Y"}.Select(Function(c) CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id) VALUES ('{c}{Guid.NewGuid().ToString("N").Substring(0, 6)}', 'Producto {c}', {linea}, 'PRODUCTO', 2, 1, true, 1) RETURNING id"))).ToList()
        Using f As New TELTAREL.AcomodarMatrizForm()
            Campo(Of ComboBox)(f, "cboLinea").SelectedValue = linea
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim segundo = CInt(grid.Rows(1).Cells("id").Value)
            grid.CurrentCell = grid.Rows(1).Cells("codigo")
            Llamar(f, "Mover", -1)
            Assert.Equal(segundo, CInt(grid.Rows(0).Cells("id").Value))
        End Using
    End Sub

    ' Documents manager: the day's documents of the branch list a sale registered on the server.
    <Fact>
    Public Sub GestorDocumentos_ListaLaVentaDelDia()
        Dim folio = CLng(servidor.Consultar("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, usuario_id, moneda_id, fecha, folio, total, saldo, estatus) SELECT id, 1, 1, 1, now(), 987654, 10, 0, 'PAGADO' FROM ven_tipos_documento WHERE codigo = 'VS0201' RETURNING folio"))
        Using f As New TELTAREL.GestorDocumentosForm()
            Campo(Of TextBox)(f, "txtFiltro").Text = "987654"
            Llamar(f, "Buscar")
            Assert.Equal(1, Campo(Of DataGridView)(f, "grid").Rows.Count)
        End Using
    End Sub
    ' Promotions: a 3x2 without its article is refused by the screen's message; with it, it is saved.
    <Fact>
    Public Sub Promociones_TresPorDosSeGuardaConSuArticulo()
        Dim codigo = "N" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim articulo = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id) VALUES ('{codigo}', 'Articulo {codigo}', 1, 'PRODUCTO', 2, 1, true, 1) RETURNING id"))
        Using f As New TELTAREL.PromocionesForm()
            f.Show()
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Campo(Of TextBox)(f, "txtNombre").Text = "Tres por dos " & codigo
            Assert.Contains(Contestando(f, Sub() Llamar(f, "CrearNxM", Nothing, EventArgs.Empty)), Function(a) a.Contains("Elige el articulo del N x M con F9."))
            f.GetType().GetField("nxmArticuloId", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, CType(articulo, Integer?))
            Dim avisos = Contestando(f, Sub() Llamar(f, "CrearNxM", Nothing, EventArgs.Empty))
            Assert.True(avisos.Count = 0, String.Join(" | ", avisos))
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_promociones WHERE codigo = '{codigo}'")))
    End Sub
    ' Promotions: a saved promotion that is not the list's first stays the selected one after the reload,
    ' so its conditions and premiums go to it.
    <Fact>
    Public Sub Promociones_LaGuardadaSigueSeleccionada()
        Dim codigo = "Z" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        servidor.Consultar($"INSERT INTO ven_promociones (empresa_id, codigo, nombre, prioridad, activo) VALUES ({TELTAREL.Sesion.EmpresaActivaId}, 'A{codigo}', 'Primera', 0, false) RETURNING id")
        Using f As New TELTAREL.PromocionesForm()
            f.Show()
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Campo(Of TextBox)(f, "txtNombre").Text = "Promocion " & codigo
            Llamar(f, "GuardarCabecera", Nothing, EventArgs.Empty)
            Assert.Equal(CInt(servidor.Consultar($"SELECT id FROM ven_promociones WHERE codigo = '{codigo}'")), Campo(Of Integer)(f, "promocionSeleccionadaId"))
        End Using
    End Sub
End Class

' 002: the till jobs (surprise count, returns, collections) as the factory till supervisor, who opens
' the shift of CAJA1 (only a till profile may hold one).
Public Class ClienteCortesSupervisorTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel
    Private Shared sesion As TELTAREL.ContextoSesion
    Private Shared puertoSesion As Integer

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        If sesion Is Nothing OrElse puertoSesion <> s.Puerto Then
            TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
            sesion = TELTAREL.ClienteApi.Login("supervisor", "supervisor", "")
            puertoSesion = s.Puerto
        End If
        TELTAREL.Sesion.Actual = sesion
        TELTAREL.Sesion.SucursalPrincipalID = 1
        TELTAREL.TicketPos.SinImprimir = True
    End Sub

    ''' <summary>Un articulo con precio publico y existencia en el almacen general.</summary>
    Private Function Articulo(codigo As String, precio As Decimal) As Integer
        Dim id = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('{codigo}', 'Articulo {codigo}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({id}, 1, NULL, 0, 999999.999, {precio})")
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({id}, 1, 100)")
        Return id
    End Function

    ''' <summary>El turno abierto del supervisor en CAJA1 (lo abre con 500 de fondo si no hay).</summary>
    Private Shared Function Turno() As TELTAREL.CajaSesionDTO
        Dim t = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        If t Is Nothing Then
            TELTAREL.ClienteApi.AbrirCaja(1, TELTAREL.Sesion.UsuarioActualID, 500D, "", 1, Nothing)
            t = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        End If
        Return t
    End Function

    ''' <summary>Una venta de mostrador de dos articulos en el turno, con el pago dado.</summary>
    Private Function Venta(turnoId As Long, clienteId As Integer?, formaPagoId As Integer) As Long
        Dim a = Articulo("A" & Guid.NewGuid().ToString("N").Substring(0, 6), 116D)
        Dim b = Articulo("B" & Guid.NewGuid().ToString("N").Substring(0, 6), 58D)
        Dim lineas = New List(Of TELTAREL.LineaVentaDTO) From {
            New TELTAREL.LineaVentaDTO With {.ArticuloId = a, .AlmacenId = 1, .Cantidad = 2, .PrecioUnitario = 116D},
            New TELTAREL.LineaVentaDTO With {.ArticuloId = b, .AlmacenId = 1, .Cantidad = 1, .PrecioUnitario = 58D}}
        Dim pagos = New List(Of TELTAREL.PagoDTO) From {New TELTAREL.PagoDTO With {.FormaPagoId = formaPagoId, .Importe = 290D, .Recibido = 290D}}
        Return TELTAREL.ClienteApi.RegistrarDocumentoVenta("VS0201", 1, 1, clienteId, TELTAREL.Sesion.UsuarioActualID, turnoId, 1, lineas, pagos, "", False,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

    ' Surprise count: 1000 counted on a shift opened with 500 records the count with its difference.
    <Fact>
    Public Sub Arqueo_ElConteoQuedaConLoEsperadoYLaDiferencia()
        Dim t = Turno()
        Using f As New TELTAREL.ArqueoCajaForm(t)
            f.Show()
            Dim conteo = ClienteCortesTests.Campo(Of TELTAREL.ConteoDenominacionesControl)(f, "conteo")
            ClienteCortesTests.Campo(Of TextBox)(conteo, "txtCantidad").Text = "1"
            conteo.AplicarPendiente()
            ClienteCortesTests.Llamar(f, "Registrar")
            Assert.Contains("Contado: $1,000.00", ClienteCortesTests.Campo(Of Label)(f, "lblResultado").Text)
        End Using
        Assert.Equal(1000D, CDec(servidor.Consultar($"SELECT efectivo_contado FROM ven_caja_arqueos WHERE caja_sesion_id = {t.Id} ORDER BY id DESC LIMIT 1")))
        Dim esperado = CDec(servidor.Consultar($"SELECT efectivo_esperado FROM ven_caja_arqueos WHERE caja_sesion_id = {t.Id} ORDER BY id DESC LIMIT 1"))
        Assert.Equal(1000D - esperado, CDec(servidor.Consultar($"SELECT diferencia FROM ven_caja_arqueos WHERE caja_sesion_id = {t.Id} ORDER BY id DESC LIMIT 1")))
    End Sub

    ' Returns: one unit of the first line of a cash sale, returned in cash, is registered against the ticket.
    <Fact>
    Public Sub Devolucion_UnRenglonEnEfectivoQuedaSobreElTicket()
        Dim t = Turno()
        Dim ticket = Venta(t.Id, Nothing, 1)
        Using f As New TELTAREL.GestorDevolucionesForm(False)
            f.Show()
            ClienteCortesTests.Llamar(f, "BuscarDias", 0, False)
            Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "gridTickets")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CLng(r.Cells("id").Value) = ticket).Cells("folio")
            ClienteCortesTests.Llamar(f, "TicketSeleccionado", grid, EventArgs.Empty)
            CType(ClienteCortesTests.Campo(Of DataGridView)(f, "gridRenglones").DataSource, DataTable).Rows(0)("cantidad_devolver") = 1D
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Campo(Of Button)(f, "btnRegistrar").PerformClick())
            Assert.Contains(avisos, Function(a) a.Contains("Captura el motivo de la devolucion."))
            ClienteCortesTests.Campo(Of TextBox)(f, "txtMotivo").Text = "No le quedo"
            avisos = ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Campo(Of Button)(f, "btnRegistrar").PerformClick())
            Assert.Contains(avisos, Function(a) a.Contains("Devolver 1 renglon"))
        End Using
        Assert.Equal(1, TELTAREL.ClienteApi.ObtenerDevolucionesDelTicket(ticket).Rows.Count)
        Assert.Equal(-116D, CDec(servidor.Consultar($"SELECT total FROM ven_documentos WHERE documento_referencia_id = {ticket}")))
    End Sub
    ' Collections: a customer's credit sale, charged 100 in cash at the till, keeps the rest as its balance.
    <Fact>
    Public Sub Cobro_AbonoEnEfectivoBajaElSaldoDeLaVenta()
        Dim t = Turno()
        Dim cliente = CInt(servidor.Consultar($"INSERT INTO cat_clientes (codigo, nombre, activo, empresa_id, limite_credito, plazo_credito_dias) VALUES ('K{Guid.NewGuid().ToString("N").Substring(0, 6)}', 'Cliente de cobranza', true, 1, 10000, 30) RETURNING id"))
        Dim venta = Me.Venta(t.Id, cliente, 5)
        Using f As New TELTAREL.CobrosForm(t, True)
            f.Show()
            ClienteCortesTests.Llamar(f, "BuscarDocs", cliente)
            Assert.Contains(ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Llamar(f, "Aceptar")), Function(a) a.Contains("Captura el importe que se cobra."))
            ClienteCortesTests.Campo(Of TextBox)(f, "txtMonto").Text = "100"
            ClienteCortesTests.Llamar(f, "Aceptar")
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        Assert.Equal(190D, CDec(servidor.Consultar($"SELECT saldo FROM ven_documentos WHERE id = {venta}")))
    End Sub
End Class
