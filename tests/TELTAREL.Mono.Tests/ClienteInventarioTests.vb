Imports System.Reflection
Imports System.Windows.Forms

' 002: the inventory, transfer and production screens against the built server, logged in as the factory admin.
Public Class ClienteInventarioTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel
    Private ReadOnly bodega As Integer

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        ' A second warehouse of the branch, there before the login that reads the warehouses the user sees.
        bodega = CInt(If(s.Consultar("SELECT id FROM cat_almacenes WHERE codigo = 'ALM-INV2'"),
                         s.Consultar("INSERT INTO cat_almacenes (codigo, nombre, sucursal_id, activo) VALUES ('ALM-INV2', 'Bodega de prueba', 1, true) RETURNING id")))
        TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Function Campo(Of T)(f As Object, nombre As String) As T
        Return CType(f.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Function Llamar(f As Object, metodo As String, ParamArray args As Object()) As Object
        Return f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(f, args)
    End Function

    ''' <summary>Corre la accion aceptando cada aviso (ventana modal) que se abra; devuelve sus textos.</summary>
    Private Shared Function Contestando(f As Form, accion As Action) As String
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f AndAlso x.Modal AndAlso x.Visible).ToList()
                                           textos.Add(String.Join(" ", ventana.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(ventana)))))
                                           Dim boton = ventana.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse b.DialogResult = DialogResult.OK)
                                           If boton IsNot Nothing Then boton.PerformClick() Else ventana.DialogResult = DialogResult.OK
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return String.Join(" | ", textos)
    End Function

    Private Shared Function Codigo(prefijo As String) As String
        Return prefijo & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
    End Function

    ''' <summary>Un articulo activo de compra por pieza con IVA 16 y precio, dado de alta por la API del cliente.</summary>
    Private Shared Function Articulo(cod As String) As Integer
        Return TELTAREL.ClienteApi.GuardarArticulo(New TELTAREL.ArticuloGuardarDTO With {
            .EmpresaId = 1, .Codigo = cod, .Descripcion = "ARTICULO " & cod, .UnidadBaseId = 2, .ImpuestoId = 1, .TipoProducto = "COMPRA",
            .CostoUltimo = 10D, .Precio1 = 20D, .Activo = True, .FactorConversion = 1D, .PermiteFraccion = True})
    End Function

    Private Function Existencia(articuloId As Integer, almacenId As Integer) As Decimal
        Return CDec(If(servidor.Consultar($"SELECT existencia FROM cat_existencias_articulo WHERE articulo_id = {articuloId} AND almacen_id = {almacenId}"), 0D))
    End Function

    ' Articles: the card refuses a save without description with its message, and saves the typed article with its family, unit and tax.
    <Fact>
    Public Sub Articulos_SinDescripcionAvisaYConEllaSeGuarda()
        Dim cod = Codigo("T-ART")
        Using f As New TELTAREL.ArticulosForm(Nothing)
            f.Show()
            f.Limpiar()
            Campo(Of TextBox)(f, "txtCodigo").Text = cod
            Assert.Contains("descripcion", Contestando(f, Sub() Llamar(f, "Guardar")))
            Assert.Equal(0L, CLng(servidor.Consultar($"SELECT count(*) FROM cat_articulos WHERE codigo = '{cod}'")))
            Campo(Of TextBox)(f, "txtDescripcion").Text = "FRIJOL PINTO KILO " & cod
            Campo(Of ComboBox)(f, "cboUnidadBase").SelectedValue = 3
            Campo(Of ComboBox)(f, "cboImpuesto").SelectedValue = 1
            Campo(Of TextBox)(f, "txtPrecio").Text = "32"
            Llamar(f, "Guardar")
            Dim id = CInt(Campo(Of TextBox)(f, "txtId").Text)
            Assert.False(f.EsCatalogo())
            Assert.Equal(3, CInt(servidor.Consultar($"SELECT unidad_base_id FROM cat_articulos WHERE id = {id} AND codigo = '{cod}' AND activo")))
        End Using
    End Sub

    ' An article with two presentations: the kilo opened from the articles card gets its 25 and 50 kg packs in the
    ' presentations screen (the kilo as its own pack is refused by the screen's message).
    <Fact>
    Public Sub Articulos_ElKiloQuedaConDosPresentaciones()
        Dim cod = Codigo("T-KG")
        Dim kilo = Articulo(cod), b25 = Articulo(cod & "-B25"), b50 = Articulo(cod & "-B50")
        Using f As New TELTAREL.ArticuloPresentacionesForm(kilo, cod, "FRIJOL KILO")
            f.Show()
            Assert.Contains("si mismo", Contestando(f, Sub() Llamar(f, "AplicarFuente", kilo)))
            For Each bulto In {(b25, "25"), (b50, "50")}
                Llamar(f, "AplicarFuente", bulto.Item1)
                Campo(Of TextBox)(f, "txtFactor").Text = bulto.Item2
                Contestando(f, Sub() Llamar(f, "Guardar", Nothing, EventArgs.Empty))
            Next
        End Using
        Dim presentaciones = TELTAREL.ClienteApi.ObtenerPaqueteConversion(kilo).Rows.Cast(Of DataRow)()
        Assert.Equal({25D, 50D}, presentaciones.Select(Function(r) CDec(r("factor_nominal"))).OrderBy(Function(x) x).ToArray())
    End Sub

    ' A stock adjustment: an entry typed in the movement screen shows in the article's kardex, an unknown code is refused by the
    ' screen's message, and the count typed in the adjustment screen leaves the stock at what was counted.
    <Fact>
    Public Sub Movimiento_EntradaSaleEnElKardexYElAjusteDejaLoContado()
        Dim cod = Codigo("T-MOV")
        Dim id = Articulo(cod)
        Using f As New TELTAREL.MovimientoInventarioForm(False, False, False)
            f.Show()
            Campo(Of ComboBox)(f, "cboTipo").SelectedValue = "IE0201"
            Campo(Of ComboBox)(f, "cboAlmacen").SelectedValue = 1
            Campo(Of TextBox)(f, "txtArticulo").Text = "NO-EXISTE-" & cod
            Assert.Contains("No hay un articulo", Contestando(f, Sub() Llamar(f, "AgregarPorTexto")))
            Campo(Of TextBox)(f, "txtArticulo").Text = cod
            Campo(Of TextBox)(f, "txtCantidadCaptura").Text = "4"
            Llamar(f, "AgregarPorTexto")
            Llamar(f, "Guardar")
        End Using
        Dim kardex = TELTAREL.ClienteApi.ObtenerKardex(id, 1, Date.Today.AddDays(-1), Date.Today.AddDays(1))
        Assert.Contains(kardex.Rows.Cast(Of DataRow)(), Function(r) CDec(r("cantidad")) = 4D)
        Assert.Equal(4D, Existencia(id, 1))

        Using f As New TELTAREL.AjusteExistenciaForm()
            f.Show()
            Campo(Of ComboBox)(f, "cboAlmacen").SelectedValue = 1
            Campo(Of TextBox)(f, "txtBuscar").Text = cod
            Llamar(f, "Buscar")
            Assert.Contains("no hay nada que ajustar", Contestando(f, Sub() Llamar(f, "Aplicar")))
            Campo(Of List(Of TELTAREL.AjusteRenglonDTO))(f, "renglones").Single().ExistenciaReal = 10D
            Llamar(f, "Aplicar")
        End Using
        Assert.Equal(10D, Existencia(id, 1))
    End Sub

    ' A transfer between two warehouses: requested in its screen (an empty request is refused by its message), picked from
    ' the general warehouse and received in the requesting one through the reception screen.
    <Fact>
    Public Sub Traspaso_PedidoSurtidoYRecibidoPasaLaExistencia()
        Dim cod = Codigo("T-TRA")
        Dim id = Articulo(cod)
        TELTAREL.ClienteApi.RegistrarMovimientoInventario("IE0201", 1, 1, New List(Of TELTAREL.LineaMovimientoInventarioDTO) From {
            New TELTAREL.LineaMovimientoInventarioDTO With {.ArticuloId = id, .Cantidad = 8D, .CostoUnitario = 10D}}, "existencia inicial")
        Using f As New TELTAREL.SolicitudTraspasoForm(False, Nothing, "", "")
            f.Show()
            Campo(Of ComboBox)(f, "cboSucursal").SelectedValue = 1
            Campo(Of ComboBox)(f, "cboAlmacen").SelectedValue = bodega
            Assert.Contains("al menos un articulo", Contestando(f, Sub() Llamar(f, "Solicitar")))
            Campo(Of TextBox)(f, "txtArticulo").Text = cod
            Campo(Of TextBox)(f, "txtCantidad").Text = "3"
            Llamar(f, "Agregar")
            Llamar(f, "Solicitar")
        End Using
        Dim solicitud = CLng(servidor.Consultar($"SELECT d.id FROM ven_documentos d JOIN ven_documentos_detalle dd ON dd.documento_id = d.id WHERE dd.articulo_id = {id} AND d.almacen_id = {bodega}"))
        Dim pendiente = TELTAREL.ClienteApi.ObtenerLineasPendientesSurtido(solicitud, 1).Rows(0)
        Dim envio = TELTAREL.ClienteApi.RegistrarSurtidoTraspaso(1, 1, TELTAREL.Sesion.UsuarioActualID, solicitud, New List(Of TELTAREL.LineaSurtidoTraspasoDTO) From {
            New TELTAREL.LineaSurtidoTraspasoDTO With {.ArticuloId = id, .Cantidad = 3D, .DetalleReferenciaId = CLng(pendiente("id"))}}, "", "EA")
        Assert.Equal(5D, Existencia(id, 1))
        Using f As New TELTAREL.RecepcionTraspasoForm(False, envio, "")
            f.Show()
            Campo(Of ComboBox)(f, "cboSucursal").SelectedValue = 1
            Campo(Of ComboBox)(f, "cboAlmacen").SelectedValue = bodega
            Llamar(f, "CargarEnvio", CType(CInt(envio), Integer?))
            Llamar(f, "Recibir")
        End Using
        Assert.Equal(3D, Existencia(id, bodega))
    End Sub

    ' Production: a recipe typed in its screen (the product as its own input is refused by the screen's message) is consumed
    ' when its production order is finished, and the finished product enters the warehouse.
    <Fact>
    Public Sub Produccion_LaOrdenTerminadaConsumeSuReceta()
        Dim producto = Codigo("T-PT"), insumo = Codigo("T-MP")
        Dim productoId = Articulo(producto), insumoId = Articulo(insumo)
        TELTAREL.ClienteApi.RegistrarMovimientoInventario("IE0201", 1, 1, New List(Of TELTAREL.LineaMovimientoInventarioDTO) From {
            New TELTAREL.LineaMovimientoInventarioDTO With {.ArticuloId = insumoId, .Cantidad = 10D, .CostoUnitario = 5D}}, "materia prima")
        Using f As New TELTAREL.RecetaForm()
            f.Show()
            Campo(Of TextBox)(f, "txtProducto").Text = producto
            Llamar(f, "CargarProducto")
            Campo(Of TextBox)(f, "txtInsumo").Text = producto
            Assert.Contains("su propia receta", Contestando(f, Sub() Llamar(f, "AgregarInsumo")))
            Campo(Of TextBox)(f, "txtInsumo").Text = insumo
            Campo(Of TextBox)(f, "txtCantidad").Text = "2"
            Llamar(f, "AgregarInsumo")
            Llamar(f, "Guardar")
        End Using
        Dim orden = TELTAREL.ClienteApi.CrearOrden(productoId, 3D, 1, 1, 1, TELTAREL.Sesion.UsuarioActualID, "orden de prueba")
        TELTAREL.ClienteApi.TerminarOrden(orden, TELTAREL.Sesion.UsuarioActualID)
        Assert.Equal(4D, Existencia(insumoId, 1))
        Assert.Equal(3D, Existencia(productoId, 1))
    End Sub
End Class
