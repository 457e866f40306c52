Imports System.Reflection
Imports System.Windows.Forms

' 002: screens that the main menu opens and that were empty forms until their code joined the build (reorder points,
' maquila price list, last prices of an article), against the built server, logged in as the factory admin.
Public Class ClientePantallasMenuTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, enCaja:=True)
    End Sub


    Private Shared Function Codigo(prefijo As String) As String
        Return prefijo & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
    End Function


    ' Reorder points: after a sale of 3 today, the calculation on the screen (7 days of cover, the daily hour off) gives the
    ' sold article 3 a day x 7 = 21, an unsold one with a typed point goes back to 0, and the settings stay saved.
    ' Then the last prices of the sold article list the customer with the price charged; without an article the screen asks for one.
    <Fact>
    Public Sub VentaDelDia_FijaElPuntoDeReordenYSaleEnLosUltimosPrecios()
        Dim vendido = ArticuloConPrecio(Codigo("T-REO"), 60D), quieto = ArticuloConPrecio(Codigo("T-QUI"), 60D, 5D)
        Dim cliente = CInt(servidor.Consultar($"INSERT INTO cat_clientes (codigo, nombre, activo, empresa_id) VALUES ('{Codigo("K")}', 'Cliente de ultimos precios', true, 1) RETURNING id"))
        VentaDelSupervisor(vendido, cliente, 3, 58D)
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
        Dim articuloId = ArticuloConPrecio(prod, 60D)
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
        Dim insumo = ArticuloConPrecio(Codigo("T-INS"), 60D)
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

    ' A listing with a filter opened through the hub gets, once shown, its count label under the grid and only the
    ' buttons it lacks: the report viewer brings Imprimir, so Excel and PDF are added beside it.
    <Fact>
    Public Sub ListadoAbiertoPorElMenu_LlevaConteoYLosBotonesQueLeFaltan()
        Dim reporte = TELTAREL.ClienteApi.ObtenerReportesDisponibles().First(Function(r) r.Codigo = "VENTAS_POR_DIA")
        Using f As New TELTAREL.VisorReporteForm(reporte)
            TELTAREL.SesionUI.AbrirFormularioConPermiso(reporte.Permiso, f, Nothing)
            Application.DoEvents()
            Dim controles = Todos(f).ToList()
            Assert.Contains(controles.OfType(Of Label)(), Function(l) l.Name.StartsWith("lblConteoGrid"))
            Assert.Equal({"Excel", "Imprimir", "PDF"}, controles.OfType(Of Button)().Select(Function(b) b.Text).Where(Function(t) t = "Imprimir" OrElse t = "Excel" OrElse t = "PDF").OrderBy(Function(t) t).ToArray())
        End Using
    End Sub
End Class
