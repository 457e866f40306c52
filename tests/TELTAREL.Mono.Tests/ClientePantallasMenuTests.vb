Imports System.Reflection
Imports System.Windows.Forms

' 002: screens that the main menu opens and that were empty forms until their code joined the build (reorder points,
' maquila price list, last prices of an article), against the built server, logged in as the factory admin.
Public Class ClientePantallasMenuTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
        TELTAREL.Sesion.SucursalPrincipalID = 1
        TELTAREL.TicketPos.SinImprimir = True
    End Sub

    Private Shared Function Campo(Of T)(f As Object, nombre As String) As T
        Return CType(f.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Sub Llamar(f As Object, metodo As String)
        f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
    End Sub

    Private Function Articulo(codigo As String, Optional puntoReorden As Decimal = 0D) As Integer
        Dim id = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('{codigo}', 'Articulo {codigo}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({id}, 1, NULL, 0, 999999.999, 60)")
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, punto_reorden) VALUES ({id}, 1, 100, {puntoReorden})")
        Return id
    End Function

    Private Shared Function Codigo(prefijo As String) As String
        Return prefijo & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
    End Function

    ''' <summary>Una venta de mostrador de 3 piezas a 58 al cliente dado, en el turno del supervisor (un cajero) en CAJA1.</summary>
    Private Sub Vender(articuloId As Integer, clienteId As Integer)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("supervisor", "supervisor", "")
        Dim t = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        If t Is Nothing Then
            TELTAREL.ClienteApi.AbrirCaja(1, TELTAREL.Sesion.UsuarioActualID, 500D, "", 1, Nothing)
            t = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        End If
        Dim lineas = New List(Of TELTAREL.LineaVentaDTO) From {New TELTAREL.LineaVentaDTO With {.ArticuloId = articuloId, .AlmacenId = 1, .Cantidad = 3, .PrecioUnitario = 58D}}
        Dim pagos = New List(Of TELTAREL.PagoDTO) From {New TELTAREL.PagoDTO With {.FormaPagoId = 1, .Importe = 174D, .Recibido = 174D}}
        TELTAREL.ClienteApi.RegistrarDocumentoVenta("VS0201", 1, 1, clienteId, TELTAREL.Sesion.UsuarioActualID, t.Id, 1, lineas, pagos, "", False,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
    End Sub

    ' Reorder points: after a sale of 3 today, the calculation on the screen (7 days of cover, the daily hour off) gives the
    ' sold article 3 a day x 7 = 21, an unsold one with a typed point goes back to 0, and the settings stay saved.
    ' Then the last prices of the sold article list the customer with the price charged; without an article the screen asks for one.
    <Fact>
    Public Sub VentaDelDia_FijaElPuntoDeReordenYSaleEnLosUltimosPrecios()
        Dim vendido = Articulo(Codigo("T-REO")), quieto = Articulo(Codigo("T-QUI"), 5D)
        Dim cliente = CInt(servidor.Consultar($"INSERT INTO cat_clientes (codigo, nombre, activo, empresa_id) VALUES ('{Codigo("K")}', 'Cliente de ultimos precios', true, 1) RETURNING id"))
        Vender(vendido, cliente)
        Using dialogos As New Dialogos(), f As New TELTAREL.PuntosReordenForm()
            f.Show()
            Campo(Of NumericUpDown)(f, "numCobertura").Value = 7
            Campo(Of NumericUpDown)(f, "numHistoria").Value = 30
            Campo(Of NumericUpDown)(f, "numHora").Value = -1
            Campo(Of Button)(f, "btnCalcular").PerformClick()
            Assert.Contains("7 días de cobertura sobre 30", dialogos.Ultimo())
            Assert.StartsWith("Listo:", Campo(Of Label)(f, "lblResultado").Text)
        End Using
        Assert.Equal(21D, CDec(servidor.Consultar($"SELECT punto_reorden FROM cat_existencias_articulo WHERE articulo_id = {vendido} AND almacen_id = 1")))
        Assert.Equal(0D, CDec(servidor.Consultar($"SELECT punto_reorden FROM cat_existencias_articulo WHERE articulo_id = {quieto} AND almacen_id = 1")))
        Dim cfg = TELTAREL.ClienteApi.ObtenerConfiguracionReorden()
        Assert.Equal({7, 30, -1}, {cfg.DiasCobertura, cfg.DiasHistoria, cfg.AutoHora})

        Using dialogos As New Dialogos(), f As New TELTAREL.UltimosPreciosArticuloForm()
            f.Show()
            Llamar(f, "Consultar")
            Assert.Contains("Elige primero un articulo", dialogos.Ultimo())
        End Using
        Using f As New TELTAREL.UltimosPreciosArticuloForm(vendido)
            f.Show()
            Dim fila = CType(Campo(Of DataGridView)(f, "grid").DataSource, DataTable).Rows.Cast(Of DataRow)().Single()
            Assert.Equal("Cliente de ultimos precios", CStr(fila("cliente")))
            Assert.Equal(58D, CDec(fila("precio_unitario")))
        End Using
    End Sub

    ' Maquila price list: a product added twice by its code with the same presentation is refused by the screen's message;
    ' with its own presentation both rows are saved for the processor with their prices.
    <Fact>
    Public Sub PreciosMaquila_LaListaSeGuardaConUnaPresentacionPorRenglon()
        Dim prod = Codigo("T-MAQ")
        Dim articuloId = Articulo(prod)
        Dim proveedor = CInt(servidor.Consultar($"INSERT INTO cat_proveedores (codigo, nombre, activo) VALUES ('{prod}', 'Maquiladora {prod}', true) RETURNING id"))
        Dim almacen = CInt(servidor.Consultar($"INSERT INTO cat_almacenes (codigo, nombre, sucursal_id, activo, tipo) VALUES ('{prod}', 'Maquila {prod}', 1, true, 'MAQUILA') RETURNING id"))
        Dim maquilador = TELTAREL.ClienteApi.GuardarMaquilador(0, proveedor, almacen, 1, 0D, Nothing, False, Nothing, 0D, "", True)
        Using dialogos As New Dialogos(), f As New TELTAREL.PreciosMaquilaForm()
            f.Show()
            Campo(Of ComboBox)(f, "cboMaquilador").SelectedValue = maquilador
            Dim tabla = Campo(Of DataTable)(f, "tabla")
            For Each precio In {3.5D, 4D}
                Campo(Of TextBox)(f, "txtCodigo").Text = prod
                Llamar(f, "AgregarPorCodigo")
                tabla.Rows(tabla.Rows.Count - 1)("Precio") = precio
            Next
            Assert.Equal("Empaquetado 1 kg", tabla.Rows(1)("Presentacion"))
            tabla.Rows(1)("Presentacion") = " "
            Campo(Of Button)(f, "btnGuardar").PerformClick()
            Assert.Contains("producto repetido", dialogos.Ultimo())
            Assert.Equal(0L, CLng(servidor.Consultar($"SELECT count(*) FROM maq_precios WHERE maquilador_id = {maquilador}")))
            tabla.Rows(1)("Presentacion") = "Granel"
            Campo(Of Button)(f, "btnGuardar").PerformClick()
        End Using
        Dim guardados = TELTAREL.ClienteApi.ListarPreciosMaquila(maquilador, True)
        Assert.Equal({"|3.5", "Granel|4"}, guardados.Where(Function(p) p.ArticuloId = articuloId).Select(Function(p) p.Presentacion & "|" & p.Precio.ToString("0.##", Globalization.CultureInfo.InvariantCulture)).OrderBy(Function(x) x).ToArray())

        ' The receiving sheet of that list: 10 kg of the Granel product brought in consume its recipe (1.1 of the input a kilo)
        ' from the maquila warehouse, and the receipt is charged at the list's price.
        Dim insumo = Articulo(Codigo("T-INS"))
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({insumo}, {almacen}, 50)")
        TELTAREL.ClienteApi.GuardarReceta(articuloId, 1D, 2, New List(Of TELTAREL.LineaRecetaDTO) From {New TELTAREL.LineaRecetaDTO With {.InsumoArticuloId = insumo, .Cantidad = 1.1D, .UnidadId = 2}}, New List(Of TELTAREL.CentroTrabajoRecetaDTO), "")
        Using dialogos As New Dialogos(), f As New TELTAREL.RecepcionPorListaForm(maquilador)
            f.Show()
            Campo(Of ComboBox)(f, "cboAlmacenPt").SelectedValue = 1
            Campo(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow)().Single(Function(r) "Granel".Equals(r.Cells("Presentacion").Value)).Cells("Kilos").Value = 10D
            Llamar(f, "Registrar")
            Assert.Contains("Total a pagar por la maquila: $40.00", dialogos.Textos.First())
        End Using
        Assert.Equal(40D, CDec(servidor.Consultar($"SELECT importe_maquila FROM maq_recepciones WHERE maquilador_id = {maquilador}")))
        Assert.Equal(39D, CDec(servidor.Consultar($"SELECT existencia FROM cat_existencias_articulo WHERE articulo_id = {insumo} AND almacen_id = {almacen}")))
    End Sub
End Class
