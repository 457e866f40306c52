' Drives the physical inventory and maquila screens by reflection, with a server session from the
' base class. Data is set up partly through ClienteApi calls and partly by SQL through
' servidor.Consultar, and results are checked both on the forms and in the database. Llamar
' invokes form methods by name as the UI would, often as event handlers with (Nothing,
' EventArgs.Empty). Dialogos wraps each block so the last message shown can be read through
' Ultimo(). Article, supplier and warehouse codes take a GUID fragment, so repeated runs against
' the same database do not collide.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the physical inventory (counting by tags) and the maquila material screens against the built server, as the factory admin.
Public Class ClienteInventarioFisicoTests
    Inherits ClienteContraServidor

    ''' <summary>
    ''' The base constructor is expected to have logged in; every test here relies on Sesion.Actual.
    ''' </summary>
    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    ''' <summary>
    ''' Shadows the base helper. It searches public and non-public instance methods by name, so an
    ''' overloaded name makes GetMethod throw AmbiguousMatchException. A missing name returns
    ''' Nothing and Invoke then fails.
    ''' </summary>
    Private Shared Shadows Function Llamar(f As Object, metodo As String, ParamArray args As Object()) As Object
        Return f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(f, args)
    End Function

    ''' <summary>
    ''' Creates an active article in company 1 through the API and returns its new id; each test
    ''' uses it for both inputs and products.
    ''' </summary>
    Private Shared Function Articulo(cod As String) As Integer
        Return TELTAREL.ClienteApi.GuardarArticulo(New TELTAREL.ArticuloGuardarDTO With {
            .EmpresaId = 1, .Codigo = cod, .Descripcion = "ARTICULO " & cod, .UnidadBaseId = 2, .ImpuestoId = 1, .TipoProducto = "COMPRA",
            .CostoUltimo = 10D, .Precio1 = 20D, .Activo = True, .FactorConversion = 1D, .PermiteFraccion = True})
    End Function

    ''' <summary>
    ''' A missing stock row comes back as Nothing and is read as 0.
    ''' </summary>
    Private Function Existencia(articuloId As Integer, almacenId As Integer) As Decimal
        Return CDec(If(servidor.Consultar($"SELECT existencia FROM cat_existencias_articulo WHERE articulo_id = {articuloId} AND almacen_id = {almacenId}"), 0D))
    End Function

    ' Physical inventory: a blind double count of one article is opened in its screen, its tag is counted twice with
    ' different totals in the capture screen (the second time by a counter given in the counters screen), the difference
    ' is resolved (a resolution without reason is refused by the form's message) and closing the count leaves the stock
    ' at what was settled.
    <Fact>
    Public Sub InventarioFisico_ContadoResueltoYCerradoDejaLaExistencia()
        ' Six uppercase hex characters from a new GUID keep the code unique per run.
        Dim cod = "T-IFI" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim id = Articulo(cod)
        ' Starting stock: 7 units at cost 10 in warehouse 1. The resolved count of 6 must later
        ' produce one adjustment of -1.
        TELTAREL.ClienteApi.RegistrarMovimientoInventario("IE0201", 1, 1, New List(Of TELTAREL.LineaMovimientoInventarioDTO) From {
            New TELTAREL.LineaMovimientoInventarioDTO With {.ArticuloId = id, .Cantidad = 7D, .CostoUnitario = 10D}}, "existencia inicial")
        Dim inventario As Long
        Using dialogos As New Dialogos(), f As New TELTAREL.InventarioFisicoForm()
            f.Show()
            Campo(Of ComboBox)(f, "cboAlmacen").SelectedValue = 1
            Campo(Of List(Of Integer))(f, "articulosPuntuales").Add(id)
            Campo(Of ComboBox)(f, "cboTipo").SelectedIndex = 3
            Campo(Of NumericUpDown)(f, "numConteos").Value = 2
            ' Called the way the button's Click handler is, with no sender.
            Llamar(f, "IniciarConteo", Nothing, EventArgs.Empty)
            Assert.Contains("iniciado", dialogos.Ultimo())
            ' The count's id is reached through the tag created for this article.
            inventario = CLng(servidor.Consultar($"SELECT inventario_fisico_id FROM inv_inventarios_fisicos_marbetes WHERE articulo_id = {id}"))

            ' The second count is another person's: a counter given in the counters screen.
            Dim contador = "CONTADOR " & cod
            Using k As New TELTAREL.ContadoresInventarioForm()
                k.Show()
                Campo(Of TextBox)(k, "txtCodigo").Text = cod
                Campo(Of TextBox)(k, "txtNombre").Text = contador
                Llamar(k, "Guardar")
            End Using
            Using c As New TELTAREL.CapturaMarbeteForm(inventario)
                c.Show()
                ' Two passes over tag 1 with 5 and then 6. Before the second pass the counter is
                ' switched to the one just saved, matched by its "code - name" text.
                For Each contado In {"5", "6"}
                    If contado = "6" Then Campo(Of ComboBox)(c, "cboContador").SelectedIndex = Campo(Of ComboBox)(c, "cboContador").FindStringExact(cod & " - " & contador)
                    Campo(Of TextBox)(c, "txtNumero").Text = "1"
                    Llamar(c, "BuscarMarbete")
                    Campo(Of TextBox)(c, "txtCantidad").Text = contado
                    ' The third argument is passed as False to GuardarCaptura.
                    Llamar(c, "GuardarCaptura", Nothing, EventArgs.Empty, False)
                Next
                ' Two different totals (5 vs 6) for the same tag must be reported as a
                ' discrepancy.
                Assert.Contains("DISCREPANCIA", Campo(Of Label)(c, "lblResultado").Text)
            End Using

            Dim grid = Campo(Of DataGridView)(f, "grid")
            ' Reloads the list so the new count is present, selects its row, and then loads the
            ' detail tabs for it.
            Llamar(f, "CargarInventarios")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CLng(r.Cells("id").Value) = inventario).Cells("id")
            Llamar(f, "CargarDetalle", Nothing, EventArgs.Empty)
            Dim discrepancia = Campo(Of DataGridView)(f, "gridDiscrepancias").Rows(0)
            ' The follow-up tabs: counted twice, the counter among who counted, each counter's one tag in discrepancy.
            Assert.Equal("2", CStr(discrepancia.Cells("veces").Value))
            Assert.Contains(contador, CStr(Campo(Of DataGridView)(f, "gridRecuento").Rows(0).Cells("conto").Value))
            Assert.Equal({"1", "1"}, Campo(Of DataGridView)(f, "gridProductividad").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("en_discrepancia").Value)).ToArray())
            ' The counts column holds the totals joined by "/", e.g. "5/6"; they are parsed with
            ' invariant culture so the check does not depend on the machine's decimal separator.
            Assert.Equal({5D, 6D}, CStr(discrepancia.Cells("conteos").Value).Split("/"c).Select(Function(x) Decimal.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray())
            Using r As New TELTAREL.ResolverMarbeteForm(CLng(discrepancia.Cells("id").Value), CStr(discrepancia.Cells("descripcion").Value), CStr(discrepancia.Cells("conteos").Value))
                r.Show()
                Campo(Of TextBox)(r, "txtCantidad").Text = "6"
                ' The first Aceptar has no reason typed and must be refused; the second, with a
                ' reason, sets DialogResult.OK.
                Llamar(r, "Aceptar", Nothing, EventArgs.Empty)
                Assert.Contains("Escribe el motivo", dialogos.Ultimo())
                Campo(Of TextBox)(r, "txtMotivo").Text = "Se encontro una caja mas en el rack"
                Llamar(r, "Aceptar", Nothing, EventArgs.Empty)
                Assert.Equal(DialogResult.OK, r.DialogResult)
            End Using
            Llamar(f, "CerrarInventario", Nothing, EventArgs.Empty)
            ' Closing turns the one resolved difference (7 on hand vs 6 counted) into a single
            ' adjustment.
            Assert.Contains("Ajustes generados: 1", dialogos.Ultimo())
            ' Reads three columns of this count's row after closing: the filter text, 0 tags
            ' uncounted and 1 ready.
            Assert.Equal({"1 articulo(s)", "0", "1"}, {"filtro_descripcion", "sin_contar", "listos"}.Select(Function(c) CStr(grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(r.Cells("id").Value) = inventario).Cells(c).Value)).ToArray())
        End Using
        Assert.Equal("CERRADO", CStr(servidor.Consultar($"SELECT estatus FROM inv_inventarios_fisicos WHERE id = {inventario}")))
        ' Stock equals the resolved quantity: 7 - 1 = 6.
        Assert.Equal(6D, Existencia(id, 1))
    End Sub

    ' Count cycles: a cycle without family, picked in the screen right after one with a family and saved, stays without family.
    <Fact>
    Public Sub CicloConteo_SinFamiliaElegidoTrasUnoConFamiliaSeGuardaSinFamilia()
        ' A fresh line with a random code, so the cycle with a family points at a line of its own.
        Dim linea = CInt(servidor.Consultar($"INSERT INTO cat_lineas_articulo (codigo, descripcion, empresa_id) VALUES ('C{Guid.NewGuid().ToString("N").Substring(0, 6)}', 'Linea del ciclo', 1) RETURNING id"))
        Dim conFamilia = TELTAREL.ClienteApi.GuardarCicloConteo(0, 1, linea, "", 1, 1, True)
        Dim sinFamilia = TELTAREL.ClienteApi.GuardarCicloConteo(0, 1, Nothing, "NORMAL", 1, 1, True)
        Using f As New TELTAREL.CiclosConteoForm()
            f.Show()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            ' Selects the cycle's row and raises the selection handler by hand, as clicking the
            ' row would.
            Dim Elegir = Sub(ciclo As Integer)
                             grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id").Value) = ciclo).Cells("almacen")
                             Llamar(f, "GridSeleccion", grid, EventArgs.Empty)
                         End Sub
            ' Order matters: selecting the cycle with a family first fills the editor with its
            ' line, and the next selection must clear it.
            Elegir(conFamilia)
            Elegir(sinFamilia)
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
        End Using
        ' A stored NULL line reads as 0; any leftover line id fails the check.
        Assert.Equal(0, CInt(servidor.Consultar($"SELECT COALESCE(linea_id, 0) FROM inv_ciclos_conteo WHERE id = {sinFamilia}")))
    End Sub

    ' Maquila material: 20 of the input sent to the maquilador from the general warehouse in the send screen (saving with no
    ' line is refused by its message), 5 returned in the return screen, and a receipt that declares 12 consumed against the
    ' recipe's 11 shows its 9.09% deviation in the yield report.
    <Fact>
    Public Sub Maquila_EnvioYDevolucionMuevenElMaterialYElRendimientoMideLoDeclarado()
        Dim cod = "T-MQE" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim insumo = Articulo(cod), producto = Articulo(cod & "-PT")
        TELTAREL.ClienteApi.RegistrarMovimientoInventario("IE0201", 1, 1, New List(Of TELTAREL.LineaMovimientoInventarioDTO) From {
            New TELTAREL.LineaMovimientoInventarioDTO With {.ArticuloId = insumo, .Cantidad = 30D, .CostoUnitario = 10D}}, "existencia inicial")
        Dim proveedor = CInt(servidor.Consultar($"INSERT INTO cat_proveedores (codigo, nombre, activo) VALUES ('{cod}', 'Maquiladora {cod}', true) RETURNING id"))
        ' A warehouse of type MAQUILA, tied to the new supplier as the maquilador's own stock
        ' location.
        Dim almacen = CInt(servidor.Consultar($"INSERT INTO cat_almacenes (codigo, nombre, sucursal_id, activo, tipo) VALUES ('{cod}', 'Maquila {cod}', 1, true, 'MAQUILA') RETURNING id"))
        Dim maquilador = TELTAREL.ClienteApi.GuardarMaquilador(0, proveedor, almacen, 1, 0D, Nothing, False, Nothing, 0D, "", True)
        ' Each tuple is (flag passed to the form, quantity): False sends 20 out, True returns 5.
        ' The empty-save refusal is only checked on the send pass.
        For Each movimiento In {(False, "20"), (True, "5")}
            Using dialogos As New Dialogos(), f As New TELTAREL.MovimientoMaterialMaquilaForm(movimiento.Item1)
                f.Show()
                Campo(Of ComboBox)(f, "cboMaquilador").SelectedValue = maquilador
                Campo(Of ComboBox)(f, "cboAlmacen").SelectedValue = 1
                If Not movimiento.Item1 Then
                    Llamar(f, "Guardar")
                    Assert.Contains("al menos un material", dialogos.Ultimo())
                End If
                Campo(Of TextBox)(f, "txtArticulo").Text = cod
                Campo(Of TextBox)(f, "txtCantidad").Text = movimiento.Item2
                Llamar(f, "Agregar")
                Llamar(f, "Guardar")
                Assert.Contains("registrado (folio", Campo(Of Label)(f, "lblResultado").Text)
            End Using
        Next
        ' General warehouse: 30 - 20 + 5 = 15. Maquila warehouse: 20 - 5 = 15.
        Assert.Equal(15D, Existencia(insumo, 1))
        Assert.Equal(15D, Existencia(insumo, almacen))

        ' Recipe of 1.1 units of input per unit of product, so 10 units need 11 in theory.
        TELTAREL.ClienteApi.GuardarReceta(producto, 1D, 2, New List(Of TELTAREL.LineaRecetaDTO) From {New TELTAREL.LineaRecetaDTO With {.InsumoArticuloId = insumo, .Cantidad = 1.1D, .UnidadId = 2}}, New List(Of TELTAREL.CentroTrabajoRecetaDTO), "")
        Dim consumo = TELTAREL.ClienteApi.ProponerConsumoMaquila(producto, 10D, almacen)
        ' Declares 12 consumed instead of the proposed amount; (12 - 11) / 11 = 9.09%.
        consumo.Single().CantidadDeclarada = 12D
        TELTAREL.ClienteApi.RegistrarRecepcionMaquila(maquilador, producto, 10D, 1, 4D, consumo, TELTAREL.Sesion.UsuarioActualID, "", Nothing, Nothing, "")
        ' The declared 12 leave the maquila warehouse: 15 - 12 = 3.
        Assert.Equal(3D, Existencia(insumo, almacen))
        Using dialogos As New Dialogos(), f As New TELTAREL.ReporteRendimientoMaquilaForm()
            f.Show()
            Campo(Of ComboBox)(f, "cboMaquilador").SelectedValue = maquilador
            Llamar(f, "Buscar")
            Dim renglon = Campo(Of DataGridView)(f, "grid").Rows(0)
            Assert.Equal({11D, 12D, 9.09D}, {"cantidad_teorica", "cantidad_declarada", "desviacion_pct"}.Select(Function(c) CDec(renglon.Cells(c).Value)).ToArray())
            Assert.StartsWith("1 recepcion(es), 1 insumo(s)", Campo(Of Label)(f, "lblTotal").Text)
        End Using
    End Sub

    ' Maquila receipt: a product loaded by its code and then another code typed over it is received as the new product.
    <Fact>
    Public Sub RecepcionMaquila_OtroCodigoSobreElProductoCargadoCambiaElProducto()
        Dim cod = "T-MQC" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim primero = Articulo(cod), segundo = Articulo(cod & "-B")
        Using dialogos As New Dialogos(), f As New TELTAREL.RecepcionMaquilaForm()
            f.Show()
            ' Loads the first product by id, then types the second code over it; resolving must
            ' switch productoId to the second article.
            Llamar(f, "CargarProductoPorId", primero)
            Campo(Of TextBox)(f, "txtCodigoProducto").Text = cod & "-B"
            Llamar(f, "ResolverCodigoProducto")
            Assert.Equal(segundo, Campo(Of Integer)(f, "productoId"))
        End Using
    End Sub

    ' Receipt by list with the grid sorted the other way: the kilos typed on the first shown row price that row.
    <Fact>
    Public Sub RecepcionPorLista_ConLaRejillaOrdenadaLosKilosCuentanEnSuRenglon()
        Dim cod = "T-MQL" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim a = Articulo(cod & "-A"), b = Articulo(cod & "-B")
        Dim proveedor = CInt(servidor.Consultar($"INSERT INTO cat_proveedores (codigo, nombre, activo) VALUES ('{cod}', 'Maquiladora {cod}', true) RETURNING id"))
        Dim almacen = CInt(servidor.Consultar($"INSERT INTO cat_almacenes (codigo, nombre, sucursal_id, activo, tipo) VALUES ('{cod}', 'Maquila {cod}', 1, true, 'MAQUILA') RETURNING id"))
        Dim maquilador = TELTAREL.ClienteApi.GuardarMaquilador(0, proveedor, almacen, 1, 0D, Nothing, False, Nothing, 0D, "", True)
        TELTAREL.ClienteApi.GuardarPreciosMaquila(maquilador, New List(Of TELTAREL.PrecioMaquilaDTO) From {
            New TELTAREL.PrecioMaquilaDTO With {.ArticuloId = a, .Precio = 3D}, New TELTAREL.PrecioMaquilaDTO With {.ArticuloId = b, .Precio = 5D}})
        Using dialogos As New Dialogos(), f As New TELTAREL.RecepcionPorListaForm(maquilador)
            f.Show()
            Dim tabla = Campo(Of System.Data.DataTable)(f, "tabla")
            ' Sorting the view by product descending puts the "-B" article first on screen while
            ' it stays second in the table.
            tabla.DefaultView.Sort = "Producto DESC"
            ' Takes the DataRow behind the first displayed grid row, not tabla.Rows(0), so the
            ' check follows the sorted view.
            Dim fila = CType(Campo(Of DataGridView)(f, "grid").Rows(0).DataBoundItem, System.Data.DataRowView).Row
            fila("Kilos") = 10D
            ' Index 0 is the displayed row: 10 kilos at b's price of 5 must give 50 on that row.
            Llamar(f, "KilosCambio", 0)
            Assert.Equal(b, CInt(fila("ArticuloId")))
            Assert.Equal(50D, CDec(fila("Maquila")))
        End Using
    End Sub
End Class
