' Opens the application's catalogue, inventory-process, sales, purchasing, accounting and treasury
' windows from the main form, each through a pair of methods. A handler with the (sender, e) event
' signature forwards to a parameterless method. That method builds a new form instance and passes
' it to SesionUI.AbrirFormularioConPermiso, together with a permission key and this form as owner.
' Several screens share one form class and differ only in the code or mode string given to its
' constructor, and several entry points share one permission key. One entry opens a server page
' instead of a form.
Imports System.Data.Common

Partial Public Class PrincipalForm
    Inherits Form

    ''' <summary>
    ''' No handler in this file forwards to this method, so it runs only when called by name. Like
    ''' the methods below, it builds the form before the call, because VB evaluates every argument
    ''' before the helper's body runs.
    ''' </summary>
    Private Sub CatalogoGestorDocumentos()
        SesionUI.AbrirFormularioConPermiso("posGestorDocumentos", New GestorDocumentosForm, Me)
    End Sub
    ''' <summary>
    ''' None of these handlers has a Handles clause, so each runs only once it is attached to an
    ''' event with AddHandler or a delegate. The (Object, EventArgs) signature is what allows that
    ''' attachment. The real work stays in the parameterless method, so other code can open the same
    ''' screen without building event arguments.
    ''' </summary>
    Private Sub CajasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        CatalogoCajas()
    End Sub
    Private Sub CatalogoCajas()
        SesionUI.AbrirFormularioConPermiso("posCajas", New CajasForm, Me)
    End Sub
    ''' <summary>
    ''' The handler and target names differ here (AcomodarMatriz versus AcomodarArticulos), so a
    ''' search for one name will not find the other. The permission key posAcomodarMatriz follows
    ''' the handler's wording.
    ''' </summary>
    Private Sub CatalogoAcomodarMatriz(sender As Object, e As EventArgs)
        CatalogoAcomodarArticulos()
    End Sub
    Private Sub CatalogoAcomodarArticulos()
        SesionUI.AbrirFormularioConPermiso("posAcomodarMatriz", New AcomodarMatrizForm, Me)
    End Sub
    Private Sub CatalogoFormasPago(sender As Object, e As EventArgs)
        ' This call shares its name with the enclosing handler. VB resolves it to the
        ' parameterless overload because no arguments are passed, so it forwards rather than
        ' recurses. Adding an optional-parameter overload with the same name could change which
        ' overload this call picks.
        CatalogoFormasPago()
    End Sub
    Private Sub CatalogoFormasPago()
        ' The form comes from the factory NuevoCatalogoFormasPago rather than New, as with the
        ' groups, zones, sellers and price-list catalogues below. The factory's return value is
        ' the only thing the helper receives, so any setup it does is complete before the
        ' permission helper is entered.
        SesionUI.AbrirFormularioConPermiso("posFormasPago", NuevoCatalogoFormasPago(), Me)
    End Sub
    Private Sub CatalogoPromociones(sender As Object, e As EventArgs)
        CatalogoPromociones()
    End Sub
    Private Sub CatalogoPromociones()
        SesionUI.AbrirFormularioConPermiso("posPromociones", New PromocionesForm, Me)
    End Sub
    Private Sub CatalogoConceptosGasto(sender As Object, e As EventArgs)
        CatalogoConceptosGastos()
    End Sub
    Private Sub CatalogoConceptosGastos()
        SesionUI.AbrirFormularioConPermiso("gtoConceptos", New ConceptosGastoForm, Me)
    End Sub
    Private Sub CatalogoFamiliasGasto(sender As Object, e As EventArgs)
        CatalogoFamiliasGastos()
    End Sub
    Private Sub CatalogoFamiliasGastos()
        SesionUI.AbrirFormularioConPermiso("gtoFamilias", New FamiliasGastoForm, Me)
    End Sub
    Private Sub AuditoriaExistencias(sender As Object, e As EventArgs)
        AuditoriaExistencias()
    End Sub
    Private Sub AuditoriaExistencias()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaExistencias", New AuditoriaExistenciasForm, Me)
    End Sub
    Private Sub ProcesoImpuestosFamilia(sender As Object, e As EventArgs)
        ProcesoImpuestosFamilia()
    End Sub
    Private Sub ProcesoImpuestosFamilia()
        SesionUI.AbrirFormularioConPermiso("invProcImpuestosFamilia", New ActualizarImpuestosFamiliaForm, Me)
    End Sub
    Private Sub ProcesoNombreCorto(sender As Object, e As EventArgs)
        ProcesoNombresCortos()
    End Sub
    Private Sub ProcesoNombresCortos()
        SesionUI.AbrirFormularioConPermiso("invProcNombresCortos", New GenerarNombresCortosForm, Me)
    End Sub
    Private Sub ProcesoPuntosReorden(sender As Object, e As EventArgs)
        ProcesoPuntosReorden()
    End Sub
    Private Sub ProcesoPuntosReorden()
        SesionUI.AbrirFormularioConPermiso("invProcPuntosReorden", New PuntosReordenForm, Me)
    End Sub
    Private Sub ProcesoArticulosSinVenta(sender As Object, e As EventArgs)
        ProcesoArticulosSinVenta()
    End Sub
    Private Sub ProcesoArticulosSinVenta()
        SesionUI.AbrirFormularioConPermiso("invProcSinVenta", New ArticulosSinVentaForm, Me)
    End Sub
    Private Sub RevisarUnidades(sender As Object, e As EventArgs)
        RevisarUnidades()
    End Sub
    Private Sub RevisarUnidades()
        SesionUI.AbrirFormularioConPermiso("invRevisarUnidades", New RevisarUnidadesForm, Me)
    End Sub
    Private Sub CatalogoClientes(sender As Object, e As EventArgs)
        CatalogoClientes()
    End Sub
    Private Sub CatalogoClientes()
        ' ClientesForm is given Nothing for its one argument, and ProveedoresForm further down
        ' gets Nothing for both. What these arguments change is decided by those constructors.
        SesionUI.AbrirFormularioConPermiso("posClientes", New ClientesForm(Nothing), Me)
    End Sub
    Private Sub CatalogoGruposClientes(sender As Object, e As EventArgs)
        CatalogoGruposClientes()
    End Sub
    Private Sub CatalogoGruposClientes()
        SesionUI.AbrirFormularioConPermiso("posGruposClientes", NuevoCatalogoGruposClientes(), Me)
    End Sub
    Private Sub CatalogoZonas(sender As Object, e As EventArgs)
        CatalogoZonas()
    End Sub
    Private Sub CatalogoZonas()
        SesionUI.AbrirFormularioConPermiso("posZonas", NuevoCatalogoZonas(), Me)
    End Sub
    Private Sub CatalogoVendedores(sender As Object, e As EventArgs)
        CatalogoVendedores()
    End Sub
    Private Sub CatalogoVendedores()
        SesionUI.AbrirFormularioConPermiso("posVendedores", NuevoCatalogoVendedores(), Me)
    End Sub
    Private Sub CatalogoListasPrecios(sender As Object, e As EventArgs)
        CatalogoListasPrecios()
    End Sub
    Private Sub CatalogoListasPrecios()
        SesionUI.AbrirFormularioConPermiso("posListasPrecios", NuevoCatalogoListasPrecios(), Me)
    End Sub
    Private Sub CatalogoDatosFiscalesReceptores(sender As Object, e As EventArgs)
        CatalogoDatosFiscalesReceptores()
    End Sub
    Private Sub CatalogoDatosFiscalesReceptores()
        ' This fiscal-receptor entry opens CatalogoClientesForm under key posCatalogoClientes.
        ' That is a different class and a different key from the ClientesForm entry above.
        SesionUI.AbrirFormularioConPermiso("posCatalogoClientes", New CatalogoClientesForm, Me)
    End Sub
    Private Sub CatalogoValidarClientesSat(sender As Object, e As EventArgs)
        CatalogoValidarClientesSat()
    End Sub
    Private Sub CatalogoValidarClientesSat()
        ' This entry reuses the posClientes key, so anyone allowed to open the client catalogue
        ' can also open ValidarClientesSatForm. Separating the two would need a distinct key here.
        SesionUI.AbrirFormularioConPermiso("posClientes", New ValidarClientesSatForm, Me)
    End Sub
    Private Sub CotizacionVN0101(sender As Object, e As EventArgs)
        DocumentoVentaCotizacion()
    End Sub
    Private Sub DocumentoVentaCotizacion()
        ' One DocumentoVentaForm class serves the quotation, order and remission entries; only the
        ' code string differs: "VN0101", "VN0102" and "VS0103". The query screens below receive
        ' the same strings through ConsultaVentasForm, so a code changed here must also change in
        ' its matching query entry.
        SesionUI.AbrirFormularioConPermiso("posDocCotizacion", New DocumentoVentaForm("VN0101"), Me)
    End Sub
    Private Sub PedidoVentaVN0102(sender As Object, e As EventArgs)
        DocumentoVentaPedido()
    End Sub
    Private Sub DocumentoVentaPedido()
        SesionUI.AbrirFormularioConPermiso("posDocPedido", New DocumentoVentaForm("VN0102"), Me)
    End Sub
    Private Sub RemisionVentaVS0103(sender As Object, e As EventArgs)
        DocumentoVentaRemision()
    End Sub
    Private Sub DocumentoVentaRemision()
        SesionUI.AbrirFormularioConPermiso("posDocRemision", New DocumentoVentaForm("VS0103"), Me)
    End Sub
    Private Sub ConsultaVentas(sender As Object, e As EventArgs)
        ConsultaVentasCotizacion()
    End Sub
    Private Sub ConsultaVentasCotizacion()
        SesionUI.AbrirFormularioConPermiso("posConsultaCotizaciones", New ConsultaVentasForm("VN0101"), Me)
    End Sub
    Private Sub PedidosVenta(sender As Object, e As EventArgs)
        PedidosVenta()
    End Sub
    Private Sub PedidosVenta()
        SesionUI.AbrirFormularioConPermiso("posConsultaPedidosVenta", New ConsultaVentasForm("VN0102"), Me)
    End Sub
    Private Sub RemisionesVenta(sender As Object, e As EventArgs)
        RemisionesVenta()
    End Sub
    Private Sub RemisionesVenta()
        SesionUI.AbrirFormularioConPermiso("posConsultaRemisiones", New ConsultaVentasForm("VS0103"), Me)
    End Sub
    Private Sub FacturasVenta(sender As Object, e As EventArgs)
        FacturasVenta()
    End Sub
    Private Sub FacturasVenta()
        ' The query set reuses the three sales document codes and adds "VS0104". No
        ' DocumentoVentaForm entry in this file uses that code.
        SesionUI.AbrirFormularioConPermiso("posConsultaFacturas", New ConsultaVentasForm("VS0104"), Me)
    End Sub
    Private Sub VentasMostrador(sender As Object, e As EventArgs)
        ConsultaVentasMostrador()
    End Sub
    Private Sub ConsultaVentasMostrador()
        ' Passes Nothing as the code and "VENTA_MOSTRADOR" as a second argument, so this screen is
        ' selected by that string rather than by a document code. ConsultaTodosMovimientosVenta
        ' below uses the parameterless constructor and passes neither argument.
        SesionUI.AbrirFormularioConPermiso("posConsultaVentas", New ConsultaVentasForm(Nothing, "VENTA_MOSTRADOR"), Me)
    End Sub
    Private Sub TodosLosMovimientos(sender As Object, e As EventArgs)
        ConsultaTodosMovimientosVenta()
    End Sub
    Private Sub ConsultaTodosMovimientosVenta()
        SesionUI.AbrirFormularioConPermiso("posConsultaTodosMovimientosVenta", New ConsultaVentasForm, Me)
    End Sub
    Private Sub GestionarCfdiS(sender As Object, e As EventArgs)
        GestionarCfdiS()
    End Sub
    Private Sub GestionarCfdiS()
        ' ConsultaCfdiForm is built with Nothing. The screen is opened under an fis-prefixed key,
        ' unlike the pos keys around it.
        SesionUI.AbrirFormularioConPermiso("fisConsultaCfdi", New ConsultaCfdiForm(Nothing), Me)
    End Sub
    Private Sub SeguimientoVenta(sender As Object, e As EventArgs)
        SeguimientoVenta()
    End Sub
    Private Sub SeguimientoVenta()
        ' Sales follow-up reuses SeguimientoCompraForm with 0L and "VENTA", under the
        ' cxpSeguimiento key. SeguimientoCompra further down opens the same class through its
        ' parameterless constructor under the same key, so one permission governs both screens.
        SesionUI.AbrirFormularioConPermiso("cxpSeguimiento", New SeguimientoCompraForm(0L, "VENTA"), Me)
    End Sub
    Private Sub VentasPorCliente(sender As Object, e As EventArgs)
        ReporteVentasPorCliente()
    End Sub
    Private Sub ReporteVentasPorCliente()
        SesionUI.AbrirFormularioConPermiso("posRepPorCliente", New ReporteVentasClienteForm, Me)
    End Sub
    Private Sub HistorialCliente(sender As Object, e As EventArgs)
        HistorialCliente()
    End Sub
    Private Sub HistorialCliente()
        SesionUI.AbrirFormularioConPermiso("venHistorialCliente", New HistorialVentasClienteForm, Me)
    End Sub
    Private Sub UltimosPreciosArticulo(sender As Object, e As EventArgs)
        UltimosPrecios()
    End Sub
    Private Sub UltimosPrecios()
        SesionUI.AbrirFormularioConPermiso("venUltimosPreciosArticulo", New UltimosPreciosArticuloForm, Me)
    End Sub
    Private Sub VentasPorArticulo(sender As Object, e As EventArgs)
        ReporteVentasPorArticulo()
    End Sub
    Private Sub ReporteVentasPorArticulo()
        SesionUI.AbrirFormularioConPermiso("posRepVentasPorArticulo", New ReporteVentasArticuloForm, Me)
    End Sub
    Private Sub AntiguedadSaldosCliente(sender As Object, e As EventArgs)
        ReporteAntiguedadSaldosCliente()
    End Sub
    Private Sub ReporteAntiguedadSaldosCliente()
        SesionUI.AbrirFormularioConPermiso("posRepAntiguedadSaldosCliente", New ReporteAntiguedadSaldosClienteForm, Me)
    End Sub
    Private Sub ReportePendientesSurtir(sender As Object, e As EventArgs)
        ReportePendientesSurtir()
    End Sub
    Private Sub ReportePendientesSurtir()
        ' Both sales pending reports share the key posRepPendientesVenta and the class
        ' ReportePendientesVentaForm. Only the mode string differs: "SURTIR" here and "FACTURAR"
        ' below. As a result, the permission cannot grant one report without the other.
        SesionUI.AbrirFormularioConPermiso("posRepPendientesVenta", New ReportePendientesVentaForm("SURTIR"), Me)
    End Sub
    Private Sub ReportePendientesVenta(sender As Object, e As EventArgs)
        ReportePendientesFacturar()
    End Sub
    Private Sub ReportePendientesFacturar()
        SesionUI.AbrirFormularioConPermiso("posRepPendientesVenta", New ReportePendientesVentaForm("FACTURAR"), Me)
    End Sub
    Private Sub CatalogoProveedores(sender As Object, e As EventArgs)
        CatalogoProveedores()
    End Sub
    Private Sub CatalogoProveedores()
        SesionUI.AbrirFormularioConPermiso("posProveedores", New ProveedoresForm(Nothing, Nothing), Me)
    End Sub
    Private Sub CatalogoGruposProveedores(sender As Object, e As EventArgs)
        CatalogoGruposProveedores()
    End Sub
    Private Sub CatalogoGruposProveedores()
        SesionUI.AbrirFormularioConPermiso("posGruposProveedores", NuevoCatalogoGruposProveedores(), Me)
    End Sub
    Private Sub CatalogoDatosFiscalesProveedores(sender As Object, e As EventArgs)
        CatalogoDatosFiscalesProveedores()
    End Sub
    Private Sub CatalogoDatosFiscalesProveedores()
        SesionUI.AbrirFormularioConPermiso("posCatalogoProveedores", New CatalogoProveedoresForm, Me)
    End Sub
    Private Sub CompraCE0104(sender As Object, e As EventArgs)
        CompraNormal()
    End Sub
    Private Sub CompraNormal()
        ' The fourth constructor argument is a second permission lookup,
        ' Sesion.TienePermiso("posArticulos"), made while the window is being opened. The form
        ' receives that Boolean as it stood at that moment. It is computed even when the helper
        ' then refuses cxpCompra, because arguments are evaluated first.
        SesionUI.AbrirFormularioConPermiso("cxpCompra", New CompraTactilForm(Nothing, "CE0104", Nothing, Sesion.TienePermiso("posArticulos")), Me)
    End Sub
    Private Sub PedidoHermanaCE0105(sender As Object, e As EventArgs)
        PedidoHermanaNormal()
    End Sub
    Private Sub PedidoHermanaNormal()
        ' Both "hermana" entries use the key cxpPedidoHermana but open different classes. This one
        ' opens PedidoHermanaNormalForm; CompraPedidoHermana below opens PedidoHermanaForm with
        ' Nothing.
        SesionUI.AbrirFormularioConPermiso("cxpPedidoHermana", New PedidoHermanaNormalForm, Me)
    End Sub
    Private Sub PedidoHermanaCompra(sender As Object, e As EventArgs)
        CompraPedidoHermana()
    End Sub
    Private Sub CompraPedidoHermana()
        SesionUI.AbrirFormularioConPermiso("cxpPedidoHermana", New PedidoHermanaForm(Nothing), Me)
    End Sub
    Private Sub CompraAlmacen(sender As Object, e As EventArgs)
        CompraAlmacen()
    End Sub
    Private Sub CompraAlmacen()
        ' CompraAlmacen shares the key cxpCompra with CompraNormal but opens CompraForm with no
        ' arguments. It does not pass the extra posArticulos flag.
        SesionUI.AbrirFormularioConPermiso("cxpCompra", New CompraForm, Me)
    End Sub
    Private Sub CotizacionCN0101(sender As Object, e As EventArgs)
        DocumentoCompraCotizacion()
    End Sub
    Private Sub DocumentoCompraCotizacion()
        ' The purchase documents follow the sales pattern. The code string selects the document
        ' type inside DocumentoCompraForm, and ConsultaComprasForm receives the same strings
        ' further down. This entry is gated by cxpDocPedido while passing "CN0101", the same code
        ' PedidosCxP hands to its query screen under cxpConsultaPedidos.
        SesionUI.AbrirFormularioConPermiso("cxpDocPedido", New DocumentoCompraForm("CN0101"), Me)
    End Sub
    Private Sub OrdenEntradaCE0102(sender As Object, e As EventArgs)
        DocumentoCompraOrdenEntrada()
    End Sub
    Private Sub DocumentoCompraOrdenEntrada()
        SesionUI.AbrirFormularioConPermiso("cxpDocOrdenEntrada", New DocumentoCompraForm("CE0102"), Me)
    End Sub
    Private Sub AplicacionOrdenCS0103(sender As Object, e As EventArgs)
        DocumentoCompraAplicacionOrden()
    End Sub
    Private Sub DocumentoCompraAplicacionOrden()
        SesionUI.AbrirFormularioConPermiso("cxpDocAplicacionOrden", New DocumentoCompraForm("CS0103"), Me)
    End Sub
    Private Sub ConsultaComprasCE0104(sender As Object, e As EventArgs)
        ConsultaComprasCompra()
    End Sub
    Private Sub ConsultaComprasCompra()
        ' "CE0104" here matches the code CompraNormal passes to CompraTactilForm. Keep the two in
        ' step if that code changes.
        SesionUI.AbrirFormularioConPermiso("cxpConsultaCompras", New ConsultaComprasForm("CE0104"), Me)
    End Sub
    Private Sub PedidosCxP(sender As Object, e As EventArgs)
        PedidosCxP()
    End Sub
    Private Sub PedidosCxP()
        SesionUI.AbrirFormularioConPermiso("cxpConsultaPedidos", New ConsultaComprasForm("CN0101"), Me)
    End Sub
    Private Sub PedidosBajoStock(sender As Object, e As EventArgs)
        PedidosBajoStock()
    End Sub

    Private Sub PedidosBajoStock()
        SesionUI.AbrirFormularioConPermiso("cxpPedidosBajoStock", New PedidosBajoStockForm, Me)
    End Sub
    Private Sub OrdenesEntradaCxP(sender As Object, e As EventArgs)
        OrdenesEntradaCxP()
    End Sub
    Private Sub OrdenesEntradaCxP()
        SesionUI.AbrirFormularioConPermiso("cxpConsultaOrdenesEntrada", New ConsultaComprasForm("CE0102"), Me)
    End Sub
    Private Sub AplicacionesOrdenCxP(sender As Object, e As EventArgs)
        AplicacionesCxP()
    End Sub
    Private Sub AplicacionesCxP()
        SesionUI.AbrirFormularioConPermiso("cxpConsultaAplicaciones", New ConsultaComprasForm("CS0103"), Me)
    End Sub
    Private Sub TodosLosMovimientosCompras(sender As Object, e As EventArgs)
        ConsultaCompras()
    End Sub
    Private Sub ConsultaCompras()
        ' The parameterless ConsultaComprasForm is the all-movements view, matching
        ' ConsultaTodosMovimientosVenta on the sales side.
        SesionUI.AbrirFormularioConPermiso("cxpConsultaTodosMovimientos", New ConsultaComprasForm, Me)
    End Sub
    Private Sub SeguimientoCompra(sender As Object, e As EventArgs)
        SeguimientoCompra()
    End Sub
    Private Sub SeguimientoCompra()
        SesionUI.AbrirFormularioConPermiso("cxpSeguimiento", New SeguimientoCompraForm, Me)
    End Sub
    Private Sub RegenerarProveedores(sender As Object, e As EventArgs)
        RegenerarProveedores()
    End Sub
    Private Sub RegenerarProveedores()
        SesionUI.AbrirFormularioConPermiso("cxpRegenerarProveedores", New ProveedoresPorCompraForm, Me)
    End Sub
    Private Sub CorregirUnidadesCompras(sender As Object, e As EventArgs)
        CorregirUnidadesCompras()
    End Sub
    Private Sub CorregirUnidadesCompras()
        ' The key's inv prefix places this entry under inventory permissions, although it sits
        ' among the purchasing entries.
        SesionUI.AbrirFormularioConPermiso("invCorregirUnidadCompra", New ComprasUnidadEquivocadaForm, Me)
    End Sub
    Private Sub CorregirCostosCompra(sender As Object, e As EventArgs)
        AjustarCostosEntrada()
    End Sub
    Private Sub AjustarCostosEntrada()
        ' CorregirCostosCompraForm is given 0L, while the touch variant below takes no argument.
        ' Both entries open under invAjusteCosto, so one permission covers both.
        SesionUI.AbrirFormularioConPermiso("invAjusteCosto", New CorregirCostosCompraForm(0L), Me)
    End Sub
    Private Sub CorregirCostosCompraTactil(sender As Object, e As EventArgs)
        AjustarCostosEntradaTactil()
    End Sub
    Private Sub AjustarCostosEntradaTactil()
        SesionUI.AbrirFormularioConPermiso("invAjusteCosto", New CorregirCostosCompraTactilForm, Me)
    End Sub
    Private Sub ComprasPorProveedor(sender As Object, e As EventArgs)
        ReporteComprasProveedor()
    End Sub
    Private Sub ReporteComprasProveedor()
        SesionUI.AbrirFormularioConPermiso("cxpRepPorProveedor", New ReporteComprasProveedorForm, Me)
    End Sub
    Private Sub ComprasPorArticulo(sender As Object, e As EventArgs)
        ReporteComprasArticulo()
    End Sub
    Private Sub ReporteComprasArticulo()
        SesionUI.AbrirFormularioConPermiso("cxpRepPorArticulo", New ReporteComprasArticuloForm, Me)
    End Sub
    Private Sub VerJuntaProveedores(sender As Object, e As EventArgs)
        VerJuntaProveedores()
    End Sub
    Private Sub VerJuntaProveedores()
        ' Every other entry in this file goes through SesionUI.AbrirFormularioConPermiso. This one
        ' instead calls AbrirPaginaDelServidor with a server-relative path and passes no
        ' permission key. Any access rule for this page therefore has to live in that method or on
        ' the server.
        AbrirPaginaDelServidor("/compras/junta-proveedor.html")
    End Sub
    Private Sub AntiguedadSaldosProveedor(sender As Object, e As EventArgs)
        ReporteAntiguedadSaldosProveedor()
    End Sub
    Private Sub ReporteAntiguedadSaldosProveedor()
        SesionUI.AbrirFormularioConPermiso("cxpRepAntiguedadSaldos", New ReporteAntiguedadSaldosProveedorForm, Me)
    End Sub
    Private Sub PendientesSurtir(sender As Object, e As EventArgs)
        PendientesSurtir()
    End Sub
    Private Sub PendientesSurtir()
        ' The purchase pending reports mirror the sales pair. They share the key cxpRepPendientes
        ' and the class ReportePendientesCompraForm, and differ only in the "SURTIR" or "FACTURAR"
        ' mode string.
        SesionUI.AbrirFormularioConPermiso("cxpRepPendientes", New ReportePendientesCompraForm("SURTIR"), Me)
    End Sub
    Private Sub PendientesFacturar(sender As Object, e As EventArgs)
        PendientesFacturar()
    End Sub
    Private Sub PendientesFacturar()
        SesionUI.AbrirFormularioConPermiso("cxpRepPendientes", New ReportePendientesCompraForm("FACTURAR"), Me)
    End Sub
    Private Sub Devoluciones(sender As Object, e As EventArgs)
        Devoluciones()
    End Sub
    Private Sub Devoluciones()
        ' The handler and the target method share the name Devoluciones. As elsewhere, the
        ' argument-less call selects the parameterless overload.
        SesionUI.AbrirFormularioConPermiso("cxpDevoluciones", New GestorDevolucionesCompraForm, Me)
    End Sub
    Private Sub CatalogoCuentasContables(sender As Object, e As EventArgs)
        CatalogoCuentasContables()
    End Sub
    Private Sub CatalogoCuentasContables()
        ' The accounts catalogue uses a pos-prefixed key. The bank and repository entries below
        ' use tes keys.
        SesionUI.AbrirFormularioConPermiso("posCuentasContables", New CuentasContablesForm, Me)
    End Sub
    Private Sub CatalogoBancos(sender As Object, e As EventArgs)
        CatalogoBancos()
    End Sub
    Private Sub CatalogoBancos()
        SesionUI.AbrirFormularioConPermiso("tesBancos", New BancosForm, Me)
    End Sub
    Private Sub CatalogoRepositoriosFinancieros(sender As Object, e As EventArgs)
        CatalogoRepositoriosFinancieros()
    End Sub
    Private Sub CatalogoRepositoriosFinancieros()
        SesionUI.AbrirFormularioConPermiso("tesRepositorios", New RepositoriosFinancierosForm, Me)
    End Sub
    Private Sub MovimientosTesoreria(sender As Object, e As EventArgs)
        MovimientosTesoreria()
    End Sub
    Private Sub MovimientosTesoreria()
        ' New TesoreriaMovimientosForm() with empty parentheses calls the same parameterless
        ' constructor as New without them. It differs from the other entries only in spelling.
        SesionUI.AbrirFormularioConPermiso("tesMovimientos", New TesoreriaMovimientosForm(), Me)
    End Sub
End Class
