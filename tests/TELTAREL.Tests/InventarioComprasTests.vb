' Tests for physical counts, purchase returns, price tiers, branch prices, purchase costing,
' supplier links, production orders and promotions. The checks on pure rules call the shared
' functions directly. The database tests first call Base.Preparar, which creates a fresh
' PostgreSQL database named after the test, loads the schema, and points the shared Conexion at
' it, so the classes under test read and write there. Each test then seeds rows with Base.Escalar
' and checks the outcome with SQL. When TELTAREL_TEST_PG is unset, Preparar returns False and
' those tests end early without asserting.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>Tests that set Conexion share the collection BaseDeDatos, so they never run side by side.</summary>
<Collection("BaseDeDatos")>
Public Class InventarioComprasTests

    <Fact>
    Public Sub ConteoFisico_EstatusDelMarbeteSegunSusConteos()
        ' The e lambda takes the counts so far, the book quantity, the number of counts required
        ' and the policy.
        Dim e = Function(t As Decimal(), teorica As Decimal, req As Integer, pol As String) InventarioFisicoPos.EstatusTrasConteos(t, teorica, req, pol)
        Const C = InventarioFisicoPos.PoliticaConteosCoinciden, D = InventarioFisicoPos.PoliticaSoloDiferencias
        ' With no counts recorded the tag stays pending.
        Assert.Equal("PENDIENTE", e({}, 10D, 2, C))
        ' Two counts required: one is not enough, even when it matches the books.
        Assert.Equal("CONTADO", e({10D}, 10D, 2, C))
        ' Two matching counts of 8 reconcile even though they differ from the 10 on the books.
        Assert.Equal("RECONCILIADO", e({8D, 8D}, 10D, 2, C))
        Assert.Equal("DISCREPANCIA", e({8D, 9D}, 10D, 2, C))
        ' A third count that repeats the second settles the discrepancy.
        Assert.Equal("RECONCILIADO", e({8D, 9D, 9D}, 10D, 2, C))
        ' Only differences are recounted: a first count equal to the books is final.
        Assert.Equal("RECONCILIADO", e({10D}, 10D, 2, D))
        ' Under the differences-only policy a first count of 7 against 10 is not final, so the tag
        ' waits for a recount.
        Assert.Equal("CONTADO", e({7D}, 10D, 2, D))
        ' With one count required, a single count settles the tag.
        Assert.Equal("RECONCILIADO", e({7D}, 10D, 1, C))
    End Sub

    <Fact>
    Public Sub DevolucionCompra_ImporteProporcionalALoDevuelto()
        ' 1160 × 2 / 8 = 290, the share of the total for the units returned.
        Assert.Equal(290D, DevolucionesComprasPos.ImporteDevuelto(1160D, 8D, 2D))
        ' 100 × 1 / 3 gives 33.3333, kept to four decimals.
        Assert.Equal(33.3333D, DevolucionesComprasPos.ImporteDevuelto(100D, 3D, 1D))
        ' A line with zero quantity yields 0 instead of dividing by zero.
        Assert.Equal(0D, DevolucionesComprasPos.ImporteDevuelto(100D, 0D, 1D))
    End Sub

    ''' <summary>
    ''' A TOTAL count on the shipped schema: 10 on the books, counted 8 twice, closes with one
    ''' stock-out of 2 and leaves 8 in the warehouse; an unsettled tag blocks the close.
    ''' Runs when TELTAREL_TEST_PG points at a PostgreSQL server.
    ''' </summary>
    <Fact>
    Public Sub InventarioFisico_CerrarAjustaLaExistenciaALoContado()
        If Not Base.Preparar() Then Return
        Dim almacenId = CInt(Base.Escalar("INSERT INTO cat_almacenes (nombre, activo, sucursal_id) VALUES ('Bodega', true, 1) RETURNING id"))
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, empresa_id) VALUES ('A1', 'Tornillo', true, 5, 1) RETURNING id"))
        Dim otro = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, empresa_id) VALUES ('A2', 'Tuerca', true, 1, 1) RETURNING id"))
        ' Books start at 10 for A1 and 3 for A2 in the new warehouse.
        Base.Escalar("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, apartado) VALUES (" & art & "," & almacenId & ",10,0), (" & otro & "," & almacenId & ",3,0)")

        Dim inv = InventarioFisicoPos.IniciarInventarioFisico(almacenId, 1, 1, "prueba", "TOTAL", 2, Nothing, Nothing, InventarioFisicoPos.PoliticaConteosCoinciden, Nothing, True)
        Dim m1 = InventarioFisicoPos.ObtenerMarbetePorCodigo(inv, "A1").Rows(0)
        Dim m2 = InventarioFisicoPos.ObtenerMarbetePorCodigo(inv, "A2").Rows(0)
        ' The first count is below the two required, so it stays CONTADO.
        Assert.Equal("CONTADO", InventarioFisicoPos.RegistrarConteo(CLng(m1("id")), 8D, 1, Nothing, "", "", False, False))
        Assert.Equal("RECONCILIADO", InventarioFisicoPos.RegistrarConteo(CLng(m1("id")), 8D, 1, Nothing, "", "", False, False))
        InventarioFisicoPos.RegistrarConteo(CLng(m2("id")), 3D, 1, Nothing, "", "", False, False)
        ' A2 has only one count and is not yet reconciled, so closing is refused.
        Assert.Throws(Of InvalidOperationException)(Function() InventarioFisicoPos.CerrarInventarioFisico(inv, 1))

        ' The second count of 3 matches the first, which reconciles A2.
        InventarioFisicoPos.RegistrarConteo(CLng(m2("id")), 3D, 1, Nothing, "", "", False, False)
        Dim movimientos = InventarioFisicoPos.CerrarInventarioFisico(inv, 1)
        ' Only A1 differs from its books (8 against 10), so closing yields one movement; A2
        ' matched and needs none.
        Assert.Single(movimientos)
        Assert.Equal(8D, Convert.ToDecimal(Base.Escalar("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=" & art & " AND almacen_id=" & almacenId)))
        Assert.Equal(3D, Convert.ToDecimal(Base.Escalar("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=" & otro & " AND almacen_id=" & almacenId)))
    End Sub

    ''' <summary>A tag counted 8 and then 9 against 10 on the books ends in discrepancy: the counter's
    ''' report shows that one tag once, 1 of 1 tags, 100%.</summary>
    <Fact>
    Public Sub DesempenoContadores_UnMarbeteRecontadoCuentaUnaVez()
        If Not Base.Preparar() Then Return
        Dim almacenId = CInt(Base.Escalar("INSERT INTO cat_almacenes (nombre, activo, sucursal_id) VALUES ('Bodega', true, 1) RETURNING id"))
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, empresa_id) VALUES ('A1', 'Tornillo', true, 5, 1) RETURNING id"))
        Base.Escalar("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, apartado) VALUES (" & art & "," & almacenId & ",10,0)")
        Dim inv = InventarioFisicoPos.IniciarInventarioFisico(almacenId, 1, 1, "prueba", "TOTAL", 2, Nothing, Nothing, InventarioFisicoPos.PoliticaConteosCoinciden, Nothing, True)
        Dim m = CLng(InventarioFisicoPos.ObtenerMarbetePorCodigo(inv, "A1").Rows(0)("id"))
        InventarioFisicoPos.RegistrarConteo(m, 8D, 1, Nothing, "", "", False, False)
        Assert.Equal("DISCREPANCIA", InventarioFisicoPos.RegistrarConteo(m, 9D, 1, Nothing, "", "", False, False))
        ' Yesterday to tomorrow brackets today's counts. The only counter is user 1, so Rows(0) is
        ' that counter's row.
        Dim fila = ReportesInventarioFisicoPos.ObtenerDesempenoContadores(Date.Today.AddDays(-1), Date.Today.AddDays(1)).Rows(0)
        ' The same tag counted twice still counts once: 1 tag ended in discrepancy, which is 100%
        ' of 1.
        Assert.Equal({1D, 100D}, {Convert.ToDecimal(fila("acabaron_en_discrepancia")), Convert.ToDecimal(fila("pct_discrepancia"))})
    End Sub

    ''' <summary>A negative residue of 0.001 kg is cleaned by an entry at the article's average cost, which stays 20.</summary>
    <Fact>
    Public Sub LimpiezaResiduo_ElNegativoConservaElCostoPromedio()
        If Not Base.Preparar() Then Return
        Dim kg = CInt(Base.Escalar("INSERT INTO cat_unidades_medida (codigo, descripcion) VALUES ('KG', 'Kilogramo') RETURNING id"))
        Dim alm = CInt(Base.Escalar("INSERT INTO cat_almacenes (nombre, activo, sucursal_id) VALUES ('Bodega', true, 1) RETURNING id"))
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, costo_ultimo, unidad_base_id) VALUES ('H1', 'Harina', true, 20, 22, " & kg & ") RETURNING id"))
        ' Stock is left at −0.001, far below the 0.01 threshold passed next.
        Base.Escalar("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, apartado) VALUES (" & art & "," & alm & ",-0.001,0)")
        ' |−0.001| is under 0.01, so exactly one row is cleaned.
        Assert.Equal(1, InventarioPos.LimpiarResiduosInsignificantes(0.01D, 1).Ajustados)
        Assert.Equal(0D, Convert.ToDecimal(Base.Escalar("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=" & art)))
        ' The article carries a last cost of 22 that differs from its average of 20, so this check
        ' tells which cost the cleaning entry used.
        Assert.Equal(20D, Convert.ToDecimal(Base.Escalar("SELECT costo_promedio FROM cat_articulos WHERE id=" & art)))
    End Sub

    ''' <summary>
    ''' A purchase of 8 pieces for 1160 on credit: returning 2 takes them out of stock and 290 off
    ''' what is owed; returning more than is left is refused; cancelling the return puts both back.
    ''' </summary>
    <Fact>
    Public Sub DevolucionCompra_SacaDelAlmacenYAbonaAlSaldo()
        If Not Base.Preparar() Then Return
        ' Seeds the CE0104 and CS0201 document types and returns a new branch. The purchase insert
        ' below looks up CE0104 by code.
        Dim suc = Base.Sucursal()
        Dim alm = CInt(Base.Escalar("INSERT INTO cat_almacenes (nombre, activo, sucursal_id) VALUES ('Bodega', true, " & suc & ") RETURNING id"))
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio) VALUES ('T1', 'Tornillo', true, 125) RETURNING id"))
        Dim prov = CInt(Base.Escalar("INSERT INTO cat_proveedores (nombre) VALUES ('Proveedor') RETURNING id"))
        Base.Escalar("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, apartado) VALUES (" & art & "," & alm & ",8,0)")
        ' The INSERT … SELECT resolves the type id from its code. Total and balance both start at
        ' 1160 with the document open.
        Dim compra = CLng(Base.Escalar("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, proveedor_id, usuario_id, moneda_id, total, saldo, estatus) " &
                                       "SELECT id, " & suc & ", " & alm & ", 1, '', " & prov & ", 1, 1, 1160, 1160, 'ABIERTO' FROM ven_tipos_documento WHERE codigo='CE0104' RETURNING id"))
        ' 8 × 125 = 1000 net plus 160 tax gives a line total of 1160.
        Dim renglon = CLng(Base.Escalar("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, cantidad, cantidad_devuelta, precio_unitario, costo_unitario, impuesto_importe, importe_neto, total_linea) " &
                                        "VALUES (" & compra & ", 1, " & art & ", 'T1', 'Tornillo', " & alm & ", 8, 0, 125, 125, 160, 1000, 1160) RETURNING id"))
        Dim existencia = Function() Convert.ToDecimal(Base.Escalar("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=" & art))
        Dim saldo = Function() Convert.ToDecimal(Base.Escalar("SELECT saldo FROM ven_documentos WHERE id=" & compra))

        Dim r = DevolucionesComprasPos.RegistrarDevolucionCompra(compra, New List(Of LineaDevolucionCompraDTO) From {New LineaDevolucionCompraDTO With {.DetalleId = renglon, .Cantidad = 2D}}, 1, "Llego golpeado")
        Assert.Equal(290D, r.TotalDevuelto)
        Assert.Equal(290D, r.MontoAplicadoASaldo)
        Assert.Equal(6D, existencia())
        ' 1160 − 290 = 870 still owed.
        Assert.Equal(870D, saldo())
        ' Only 6 units remain returnable, so a return of 7 is refused.
        Assert.Throws(Of InvalidOperationException)(Function() DevolucionesComprasPos.RegistrarDevolucionCompra(compra, New List(Of LineaDevolucionCompraDTO) From {New LineaDevolucionCompraDTO With {.DetalleId = renglon, .Cantidad = 7D}}, 1, "Otra"))

        ' Cancelling the return restores stock, balance and returned quantity, as checked next.
        DevolucionesComprasPos.CancelarDevolucionCompra(r.DocumentoDevolucionId, 1, "Error de captura")
        Assert.Equal(8D, existencia())
        Assert.Equal(1160D, saldo())
        Assert.Equal(0D, Convert.ToDecimal(Base.Escalar("SELECT cantidad_devuelta FROM ven_documentos_detalle WHERE id=" & renglon)))
    End Sub

    <Fact>
    Public Sub PreciosPorRango_TramosContiguosYUltimoAbierto()
        Dim r = PreciosPos.PrepararLineasRango(New List(Of LineaPrecioRangoInfo) From {
            New LineaPrecioRangoInfo With {.ListaPrecioId = 2, .LimiteInferior = 10D, .LimiteSuperior = 0D, .Precio = 90D},
            New LineaPrecioRangoInfo With {.ListaPrecioId = 2, .LimiteInferior = 1D, .LimiteSuperior = 0D, .Precio = 100D},
            New LineaPrecioRangoInfo With {.ListaPrecioId = 3, .LimiteInferior = 1D, .LimiteSuperior = 5D, .Precio = 0D}})
        ' The list with every price at zero is dropped; each tier ends a cent before the next.
        Assert.Equal(2, r.Count)
        ' List 2 has tiers starting at 1 and 10, so the lower tier ends at 10 − 0.01 = 9.99.
        Assert.Equal(9.99D, r.Single(Function(l) l.LimiteInferior = 1D).LimiteSuperior)
        ' The last tier has no next one and gets the open upper bound 999999.999.
        Assert.Equal(999999.999D, r.Single(Function(l) l.LimiteInferior = 10D).LimiteSuperior)
    End Sub

    ''' <summary>
    ''' The branch's own price wins over the general list price; another branch gets the general
    ''' one; an article with no price cannot be sold.
    ''' </summary>
    <Fact>
    Public Sub Precio_LaSucursalAntesQueLaListaGeneral()
        If Not Base.Preparar() Then Return
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, empresa_id) VALUES ('P1', 'Pinza', true, 50, 1) RETURNING id"))
        Dim sinPrecio = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, empresa_id) VALUES ('P2', 'Lima', true, 5, 1) RETURNING id"))
        ' The general price is 100 on list 1, and branch 7 has its own price of 90.
        Base.Escalar("INSERT INTO cat_articulo_precios (articulo_id, lista_precio_id, precio, activo) VALUES (" & art & ", 1, 100, true)")
        Base.Escalar("INSERT INTO cat_articulo_precios_sucursal (articulo_id, sucursal_id, lista_precio_id, precio, activo) VALUES (" & art & ", 7, 1, 90, true)")
        Assert.Equal(90D, PreciosPos.ObtenerPrecio(art, 7, 1, 1D))
        ' Branch 8 has no price of its own and falls back to the general 100.
        Assert.Equal(100D, PreciosPos.ObtenerPrecio(art, 8, 1, 1D))
        ' P2 has no price rows at all.
        Assert.Throws(Of InvalidOperationException)(Function() PreciosPos.ObtenerPrecio(sinPrecio, 7, 1, 1D))
    End Sub

    ''' <summary>
    ''' A credit purchase of 10 boxes of 12 at 100 each plus 60 of freight: the stock grows by 120
    ''' pieces at (1000 + 60) / 120 each, the average cost blends with the 12 already there at 5, and
    ''' the supplier is owed 1060.
    ''' </summary>
    <Fact>
    Public Sub Compra_CostoDeEntradaConFleteYCostoPromedio()
        If Not Base.Preparar() Then Return
        Dim suc = Base.Sucursal()
        Dim alm = CInt(Base.Escalar("INSERT INTO cat_almacenes (nombre, activo, sucursal_id) VALUES ('Bodega', true, " & suc & ") RETURNING id"))
        Dim caja = CInt(Base.Escalar("INSERT INTO cat_unidades_medida (codigo, descripcion) VALUES ('CJ', 'Caja') RETURNING id"))
        ' The box is the alternate unit, worth 12 base pieces.
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, empresa_id, unidad_alterna_id, factor_conversion) VALUES ('C1', 'Clavo', true, 5, 1, " & caja & ", 12) RETURNING id"))
        Dim prov = CInt(Base.Escalar("INSERT INTO cat_proveedores (nombre, limite_credito) VALUES ('Proveedor', 5000) RETURNING id"))
        ' The purchase needs a base currency row.
        Base.Escalar("INSERT INTO sis_monedas (codigo, nombre, tipo_cambio, es_base) VALUES ('MXN', 'Peso', 1, true)")
        Base.Escalar("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, apartado) VALUES (" & art & "," & alm & ",12,0)")

        ' Buys 10 boxes at 100 each, with freight of 60 passed separately.
        Dim compra = ComprasPos.RegistrarCompra("CE0104", prov, suc, alm, 1, Nothing,
            New List(Of LineaCompraDTO) From {New LineaCompraDTO With {.ArticuloId = art, .Cantidad = 10D, .CostoUnitario = 100D, .UnidadId = caja}},
            "prueba", fleteImporte:=60D)
        ' 12 already in stock plus 10 × 12 = 120 received gives 132.
        Assert.Equal(132D, Convert.ToDecimal(Base.Escalar("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=" & art)))
        ' (1000 + 60) / 120 = 8.8333 per piece after rounding to four places.
        Assert.Equal(Math.Round(1060D / 120D, 4), Convert.ToDecimal(Base.Escalar("SELECT costo_unitario FROM inv_movimientos_inventario WHERE documento_id=" & compra)))
        ' (12 × 5 + 120 × 8.8333) / 132 = 1119.996 / 132, which rounds to 8.4848.
        Assert.Equal(Math.Round((12D * 5D + 120D * Math.Round(1060D / 120D, 4)) / 132D, 4), Math.Round(Convert.ToDecimal(Base.Escalar("SELECT costo_promedio FROM cat_articulos WHERE id=" & art)), 4))
        ' The supplier is owed goods plus freight: 1000 + 60.
        Assert.Equal(1060D, Convert.ToDecimal(Base.Escalar("SELECT saldo FROM ven_documentos WHERE id=" & compra)))
    End Sub

    <Fact>
    Public Sub ProveedoresDeArticulo_SeGuardanYElPrincipalPasaAlArticulo()
        If Not Base.Preparar() Then Return
        ' The article belongs to the session's active company.
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, empresa_id) VALUES ('F1', 'Frijol', true, " & Sesion.EmpresaActivaId & ") RETURNING id"))
        Dim prov = CInt(Base.Escalar("INSERT INTO cat_proveedores (nombre) VALUES ('Granos') RETURNING id"))
        ' Los disparadores que el arranque pone entre la relacion y el articulo.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ProveedoresDeArticuloPos.AsegurarEstructura(cn)
        End Using
        ' Saving the single supplier link lets the structure set up above copy that supplier onto
        ' the article as its principal supplier.
        ProveedoresDeArticuloPos.Guardar(art, {New ArticuloProveedorDTO With {.ProveedorId = prov, .ClaveProveedor = "G-7"}})
        Assert.Equal(prov, CInt(Base.Escalar("SELECT proveedor_principal_id FROM cat_articulos WHERE id=" & art)))
    End Sub

    ''' <summary>An order whose recipe uses an insumo with no average cost yet is created, that row costed at 0.</summary>
    <Fact>
    Public Sub OrdenProduccion_InsumoSinCostoPromedioSeCreaConCosto0()
        If Not Base.Preparar() Then Return
        Dim kg = CInt(Base.Escalar("INSERT INTO cat_unidades_medida (codigo, descripcion) VALUES ('Kg', 'Kilogramo') RETURNING id"))
        Dim alm = CInt(Base.Escalar("INSERT INTO cat_almacenes (nombre, activo, sucursal_id) VALUES ('Bodega', true, 1) RETURNING id"))
        Dim pan = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, tipo_producto, unidad_base_id) VALUES ('P1', 'Pan', true, 'FABRICACION', " & kg & ") RETURNING id"))
        ' The flour has no average cost (NULL), which is the case under test.
        Dim harina = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo, costo_promedio, unidad_base_id) VALUES ('H1', 'Harina', true, NULL, " & kg & ") RETURNING id"))
        Dim receta = CInt(Base.Escalar("INSERT INTO pro_recetas (articulo_id, cantidad_rendimiento, unidad_id) VALUES (" & pan & ", 1, " & kg & ") RETURNING id"))
        Base.Escalar("INSERT INTO pro_recetas_detalle (receta_id, renglon, insumo_articulo_id, cantidad, unidad_id) VALUES (" & receta & ", 1, " & harina & ", 2, " & kg & ")")
        ' The order is for 3 of bread, whose recipe takes 2 kg of flour per unit, in the same
        ' warehouse for source and target.
        Dim orden = ProduccionPos.CrearOrden(pan, 3D, 1, alm, alm, 1, "")
        Assert.Equal(0D, Convert.ToDecimal(Base.Escalar("SELECT costo_unitario FROM pro_ordenes_produccion_detalle WHERE orden_id=" & orden)))
    End Sub

    ''' <summary>Two non-cumulative promotions on 100 of value each: a cart worth 120 earns only the first.</summary>
    <Fact>
    Public Sub Promociones_NoAcumulablePorImporteConsumeLoQueUsa()
        If Not Base.Preparar() Then Return
        Dim art = CInt(Base.Escalar("INSERT INTO cat_articulos (codigo, descripcion, activo) VALUES ('J1', 'Jabon', true) RETURNING id"))
        ' A price of 30 makes 4 units worth 120.
        Base.Escalar("INSERT INTO cat_articulo_precios (articulo_id, lista_precio_id, precio) VALUES (" & art & ", 1, 30)")
        ' Two identical promotions, each non-cumulative, needing 100 of J1 and giving 10% off it.
        For Each codigo In {"PA", "PB"}
            Dim promo = CInt(Base.Escalar("INSERT INTO ven_promociones (empresa_id, codigo, nombre, base_condicion, acumulable) VALUES (1, '" & codigo & "', '" & codigo & "', 'IMPORTE', false) RETURNING id"))
            Base.Escalar("INSERT INTO ven_promociones_condicion (promocion_id, renglon, alcance, articulo_id, importe_minimo) VALUES (" & promo & ", 1, 'ARTICULO', " & art & ", 100)")
            Base.Escalar("INSERT INTO ven_promociones_premio (promocion_id, renglon, tipo_premio, articulo_id, cantidad, valor) VALUES (" & promo & ", 1, 'PORCENTAJE', " & art & ", 1, 10)")
        Next
        ' The cart is worth 120. PA uses 100 of it, and the 20 left cannot meet PB's minimum of
        ' 100.
        Dim premios = PromocionesPos.Evaluar(1, New ContextoPromocionDTO With {.SucursalId = 1, .ListaPrecioId = 1},
                                             New List(Of LineaCarritoPromoDTO) From {New LineaCarritoPromoDTO With {.ArticuloId = art, .Cantidad = 4D, .PrecioUnitario = 30D}})
        Assert.Equal({"PA"}, premios.Select(Function(p) p.PromocionCodigo).ToArray())
    End Sub

    ''' <summary>A database of its own, built from database/pg/esquema_postgres.sql.</summary>
    Private NotInheritable Class Base
        ''' <summary>
        ''' Set by Preparar and read by every Escalar call. The collection attribute keeps tests
        ''' that reset it from running side by side.
        ''' </summary>
        Private Shared _cadena As String

        ''' <summary>
        ''' The caller's file path locates the schema, and the calling test's name becomes the
        ''' database name.
        ''' </summary>
        Public Shared Function Preparar(<CallerFilePath> Optional fuente As String = "", <CallerMemberName> Optional prueba As String = "") As Boolean
            Dim pg = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
            If String.IsNullOrWhiteSpace(pg) Then Return False
            Dim b As New NpgsqlConnectionStringBuilder(pg)
            ' One database per test: a new name is a new data source, whose type cache knows citext.
            Dim nombre = "teltarel_test_" & prueba.ToLowerInvariant()
            Using cn As New NpgsqlConnection(pg)
                cn.Open()
                ' Runs on the server named in the variable, not on the database being dropped.
                ' WITH (FORCE) ends any sessions still open on it, for example from an earlier
                ' run.
                Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & nombre & " WITH (FORCE); CREATE DATABASE " & nombre, cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' From here on, the connection string targets the new database.
            b.Database = nombre
            _cadena = b.ConnectionString
            Dim esquema = Path.Combine(Path.GetDirectoryName(fuente), "..", "..", "database", "pg", "esquema_postgres.sql")
            ' The extensions go in before the schema script, which is loaded right after.
            Escalar("CREATE EXTENSION IF NOT EXISTS citext SCHEMA public; CREATE EXTENSION IF NOT EXISTS unaccent SCHEMA public; CREATE EXTENSION IF NOT EXISTS pg_trgm SCHEMA public")
            Escalar(File.ReadAllText(esquema))
            ' Points the application's shared connection settings at the test database, so the
            ' business classes under test use it.
            Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
            Conexion.Password = b.Password : Conexion.BaseDatos = nombre
            Conexion.ConfigurarComoServidor()
            Return True
        End Function

        ''' <summary>A branch with its company, and the purchase document types as the bootstrap seeds
        ''' them from TiposDocumento.Catalogo.</summary>
        Public Shared Function Sucursal() As Integer
            ' The two purchase-side document types, CE0104 for a direct purchase and CS0201 for
            ' its return.
            Escalar("INSERT INTO ven_tipos_documento (codigo, nombre, genero, naturaleza, afecta_inventario, afecta_caja, afecta_contabilidad, afecta_cxc_cxp, afecta_apartados, requiere_documento_referencia, requiere_autorizacion, activo, proceso_negocio, orden_proceso, modulo_codigo) VALUES " &
                    "('CE0104', 'Compra directa', 'COMPRA', 'CARGO', true, false, false, true, false, false, false, true, 'COMPRA_CICLO', 4, 'CXP'), " &
                    "('CS0201', 'Devolucion de compra', 'DEVOLUCION', 'ABONO', true, false, false, true, false, true, false, true, 'DEVOLUCION_COMPRA', 1, 'CXP')")
            Dim emp = CInt(Escalar("INSERT INTO tes_empresas (nombre, codigo) VALUES ('Empresa', 'E') RETURNING id"))
            Return CInt(Escalar("INSERT INTO sis_sucursales (nombre, codigo, empresa_id) VALUES ('Centro', 'C', " & emp & ") RETURNING id"))
        End Function

        ''' <summary>
        ''' Opens a new connection per call and returns the first column of the first row.
        ''' Multi-statement scripts such as the schema pass through it as well.
        ''' </summary>
        Public Shared Function Escalar(sql As String) As Object
            Using cn As New NpgsqlConnection(_cadena)
                cn.Open()
                Using cmd As New NpgsqlCommand(sql, cn)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function
    End Class

End Class
