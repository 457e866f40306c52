' Routes the main window's menu clicks to the program's screens for inventory, customers, sales
' documents and queries, purchases, suppliers, accounting and treasury. Every handler follows one
' pattern: it builds a new form instance, then passes a permission key string, that instance and
' Me to SesionUI.AbrirFormularioConPermiso. Nothing is stored between clicks, so each click
' creates a separate form object. The Handles clauses, not the method names, tie each method to
' its menu item, so every item named there must be a WithEvents field of PrincipalForm. Several
' handlers share one key, and document-code strings given to constructors keep matching capture
' and query screens paired.
Imports TELTAREL.Core

Partial Public Class PrincipalForm
    Inherits Form

    ''' <summary>
    ''' The form is created with New before AbrirFormularioConPermiso runs, so its constructor
    ''' executes on every click, whatever that call then does with the instance; heavy work in a
    ''' form constructor is paid even when the screen is not shown.
    ''' </summary>
    Private Sub MenuItemInventarioPuntosReorden_Click(sender As Object, e As EventArgs) Handles MenuItemInventarioPuntosReorden.Click
        SesionUI.AbrirFormularioConPermiso("invProcPuntosReorden", New PuntosReordenForm(), Me)
    End Sub

    Private Sub MenuItemArticulosSinVenta_Click(sender As Object, e As EventArgs) Handles MenuItemArticulosSinVenta.Click
        SesionUI.AbrirFormularioConPermiso("invProcSinVenta", New ArticulosSinVentaForm(), Me)
    End Sub

    Private Sub MenuItemInventarioRevisarUnidades_Click(sender As Object, e As EventArgs) Handles MenuItemInventarioRevisarUnidades.Click
        SesionUI.AbrirFormularioConPermiso("invRevisarUnidades", New RevisarUnidadesForm(), Me)
    End Sub

    Private Sub MenuItemCatalogoClientes_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoClientes.Click
        ' Passes Nothing as ClientesForm's only argument. The key "posClientes" is also used by
        ' the SAT validation handler, so changing it here alone would separate the two screens.
        SesionUI.AbrirFormularioConPermiso("posClientes", New ClientesForm(Nothing), Me)
    End Sub

    Private Sub MenuItemCatalogoGruposClientes_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoGruposClientes.Click
        ' Gets the form from NuevoCatalogoGruposClientes() instead of New; whatever that method
        ' returns is what gets handed over. The zones, sellers, price lists and supplier groups
        ' handlers follow the same pattern.
        SesionUI.AbrirFormularioConPermiso("posGruposClientes", NuevoCatalogoGruposClientes(), Me)
    End Sub

    Private Sub MenuItemCatalogoZonas_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoZonas.Click
        SesionUI.AbrirFormularioConPermiso("posZonas", NuevoCatalogoZonas(), Me)
    End Sub

    Private Sub MenuItemCatalogoVendedores_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoVendedores.Click
        SesionUI.AbrirFormularioConPermiso("posVendedores", NuevoCatalogoVendedores(), Me)
    End Sub

    Private Sub MenuItemCatalogoListasPrecios_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoListasPrecios.Click
        SesionUI.AbrirFormularioConPermiso("posListasPrecios", NuevoCatalogoListasPrecios(), Me)
    End Sub

    Private Sub MenuItemCatalogoClientesEspeciales_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoClientesEspeciales.Click
        ' Uses "posCatalogoClientes", a key distinct from the "posClientes" used for ClientesForm.
        SesionUI.AbrirFormularioConPermiso("posCatalogoClientes", New CatalogoClientesForm(), Me)
    End Sub

    Private Sub MenuItemValidarClientes_Click(sender As Object, e As EventArgs) Handles MenuItemValidarClientes.Click
        ' Shares "posClientes" with the customer catalog handler, so any rule tied to that key
        ' covers both ClientesForm and ValidarClientesSatForm.
        SesionUI.AbrirFormularioConPermiso("posClientes", New ValidarClientesSatForm(), Me)
    End Sub

    Private Sub MenuItemDocCotizacion_Click(sender As Object, e As EventArgs) Handles MenuItemDocCotizacion.Click
        ' The document code "VN0101" is also passed to ConsultaVentasForm by the quotation query
        ' handler. The capture screen and its query screen are paired only by this string, so
        ' change both together.
        SesionUI.AbrirFormularioConPermiso("posDocCotizacion", New DocumentoVentaForm("VN0101"), Me)
    End Sub

    Private Sub MenuItemDocPedido_Click(sender As Object, e As EventArgs) Handles MenuItemDocPedido.Click
        ' "VN0102" pairs this order capture screen with the order query handler in the same way.
        SesionUI.AbrirFormularioConPermiso("posDocPedido", New DocumentoVentaForm("VN0102"), Me)
    End Sub

    Private Sub MenuItemDocRemision_Click(sender As Object, e As EventArgs) Handles MenuItemDocRemision.Click
        ' "VS0103" has a different prefix from the two codes above but follows the same pairing,
        ' with the remisiones query handler.
        SesionUI.AbrirFormularioConPermiso("posDocRemision", New DocumentoVentaForm("VS0103"), Me)
    End Sub

    Private Sub MenuItemConsultaCotizaciones_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaCotizaciones.Click
        SesionUI.AbrirFormularioConPermiso("posConsultaCotizaciones", New ConsultaVentasForm("VN0101"), Me)
    End Sub

    Private Sub MenuItemConsultaPedidosVenta_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaPedidosVenta.Click
        SesionUI.AbrirFormularioConPermiso("posConsultaPedidosVenta", New ConsultaVentasForm("VN0102"), Me)
    End Sub

    Private Sub MenuItemConsultaRemisiones_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaRemisiones.Click
        SesionUI.AbrirFormularioConPermiso("posConsultaRemisiones", New ConsultaVentasForm("VS0103"), Me)
    End Sub

    Private Sub MenuItemConsultaFacturas_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaFacturas.Click
        ' "VS0104" appears only in this query handler; no capture handler in this class passes it.
        SesionUI.AbrirFormularioConPermiso("posConsultaFacturas", New ConsultaVentasForm("VS0104"), Me)
    End Sub

    Private Sub MenuItemConsultaVentas_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaVentas.Click
        ' CStr(Nothing) gives the first argument the type String, so overload resolution picks a
        ' constructor with a String first parameter; an untyped Nothing could match other
        ' overloads. The second argument carries "VENTA_MOSTRADOR" where the other query handlers
        ' pass a document code.
        SesionUI.AbrirFormularioConPermiso("posConsultaVentas", New ConsultaVentasForm(CStr(Nothing), "VENTA_MOSTRADOR"), Me)
    End Sub

    Private Sub MenuItemConsultaMovimientosVenta_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaMovimientosVenta.Click
        ' The parameterless constructor, unlike the coded queries above, under its own key
        ' "posConsultaTodosMovimientoVenta".
        SesionUI.AbrirFormularioConPermiso("posConsultaTodosMovimientosVenta", New ConsultaVentasForm(), Me)
    End Sub
    Private Sub MenuItemCfdis_Click(sender As Object, e As EventArgs) Handles MenuItemCfdis.Click
        SesionUI.AbrirFormularioConPermiso("fisConsultaCfdi", New ConsultaCfdiForm(), Me)
    End Sub

    Private Sub MenuItemAdminVentasSeguimiento_Click(sender As Object, e As EventArgs) Handles MenuItemAdminVentasSeguimiento.Click
        ' Sales tracking reuses SeguimientoCompraForm, the class behind purchase tracking, with 0L
        ' as a Long literal and "VENTA" as a second argument. It also shares the key
        ' "cxpSeguimiento" with the purchase tracking handler.
        SesionUI.AbrirFormularioConPermiso("cxpSeguimiento", New SeguimientoCompraForm(0L, "VENTA"), Me)
    End Sub
    Private Sub MenuItemRepCliente_Click(sender As Object, e As EventArgs) Handles MenuItemRepCliente.Click
        SesionUI.AbrirFormularioConPermiso("posRepPorCliente", New ReporteVentasClienteForm(), Me)
    End Sub

    Private Sub MenuItemHistorialVentasCliente_Click(sender As Object, e As EventArgs) Handles MenuItemHistorialVentasCliente.Click
        SesionUI.AbrirFormularioConPermiso("venHistorialCliente", New HistorialVentasClienteForm(), Me)
    End Sub

    Private Sub MenuItemUltimosPreciosArticulo_Click(sender As Object, e As EventArgs) Handles MenuItemUltimosPreciosArticulo.Click
        SesionUI.AbrirFormularioConPermiso("venUltimosPreciosArticulo", New UltimosPreciosArticuloForm(), Me)
    End Sub
    Private Sub MenuItemVentasPorArticulo_Click(sender As Object, e As EventArgs) Handles MenuItemVentasPorArticulo.Click
        SesionUI.AbrirFormularioConPermiso("posRepVentasPorArticulo", New ReporteVentasArticuloForm(), Me)
    End Sub

    Private Sub MenuItemAntiguedadSaldosClientes_Click(sender As Object, e As EventArgs) Handles MenuItemAntiguedadSaldosClientes.Click
        SesionUI.AbrirFormularioConPermiso("posRepAntiguedadSaldosCliente", New ReporteAntiguedadSaldosClienteForm(), Me)
    End Sub
    Private Sub MenuItemPorSurtir_Click(sender As Object, e As EventArgs) Handles MenuItemPorSurtir.Click
        ' This handler and the next pass the same key and form class; only the constructor string,
        ' "SURTIR" or "FACTURAR", differs between the two menu items.
        SesionUI.AbrirFormularioConPermiso("posRepPendientesVenta", New ReportePendientesVentaForm("SURTIR"), Me)
    End Sub

    Private Sub MenuItemPorFacturar_Click(sender As Object, e As EventArgs) Handles MenuItemPorFacturar.Click
        SesionUI.AbrirFormularioConPermiso("posRepPendientesVenta", New ReportePendientesVentaForm("FACTURAR"), Me)
    End Sub

    Private Sub MenuItemCatalogoProveedores_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoProveedores.Click
        ' The two Nothing arguments select ProveedoresForm's two-parameter constructor.
        SesionUI.AbrirFormularioConPermiso("posProveedores", New ProveedoresForm(Nothing, Nothing), Me)
    End Sub

    Private Sub MenuGruposProveedores_Click(sender As Object, e As EventArgs) Handles MenuGruposProveedores.Click
        SesionUI.AbrirFormularioConPermiso("posGruposProveedores", NuevoCatalogoGruposProveedores(), Me)
    End Sub

    Private Sub MenuItemCatalogoProveedoresEspeciales_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoProveedoresEspeciales.Click
        SesionUI.AbrirFormularioConPermiso("posCatalogoProveedores", New CatalogoProveedoresForm(), Me)
    End Sub

    Private Sub MenuItemADminComprasNotaDeCompra_Click(sender As Object, e As EventArgs) Handles MenuItemADminComprasNotaDeCompra.Click
        ' Sesion.TienePermiso("posArticulos") is evaluated at click time, before
        ' AbrirFormularioConPermiso is called, and its Boolean result is fixed into the form as
        ' the fourth constructor argument. "CE0104" matches the code used by the purchase note
        ' query handler.
        SesionUI.AbrirFormularioConPermiso("cxpCompra", New CompraTactilForm(Nothing, "CE0104", Nothing, Sesion.TienePermiso("posArticulos")), Me)
    End Sub

    ''' <summary>
    ''' Although the method name reads PedidoHermana, the Handles clause binds it to
    ''' MenuItemExcelPedidoHermana. It shares "cxpPedidoHermana" with the XML variant below, which
    ''' opens a different form class.
    ''' </summary>
    Private Sub MenuItemPedidoHermana_Click(sender As Object, e As EventArgs) Handles MenuItemExcelPedidoHermana.Click
        SesionUI.AbrirFormularioConPermiso("cxpPedidoHermana", New PedidoHermanaNormalForm(), Me)
    End Sub

    ''' <summary>
    ''' Bound to MenuItemXmlPedidoHermana despite its name. PedidoHermanaForm receives Nothing as
    ''' its only argument.
    ''' </summary>
    Private Sub MenuItemPedidoHermanaPorRecepcion_Click(sender As Object, e As EventArgs) Handles MenuItemXmlPedidoHermana.Click
        SesionUI.AbrirFormularioConPermiso("cxpPedidoHermana", New PedidoHermanaForm(Nothing), Me)
    End Sub

    Private Sub MenuItemAdminComprasNotaDirecta_Click(sender As Object, e As EventArgs) Handles MenuItemAdminComprasNotaDirecta.Click
        ' Shares the key "cxpCompra" with the touch purchase handler, but builds CompraForm with
        ' no document code.
        SesionUI.AbrirFormularioConPermiso("cxpCompra", New CompraForm(), Me)
    End Sub

    Private Sub MenuItemDocPedidoCompra_Click(sender As Object, e As EventArgs) Handles MenuItemDocPedidoCompra.Click
        ' The purchase capture codes "CN0101", "CE0102" and "CS0103" each reappear in a
        ' ConsultaComprasForm handler below, pairing capture and query as the sales codes do.
        SesionUI.AbrirFormularioConPermiso("cxpDocPedido", New DocumentoCompraForm("CN0101"), Me)
    End Sub

    Private Sub MenuItemOrdenEntrada_Click(sender As Object, e As EventArgs) Handles MenuItemOrdenEntrada.Click
        SesionUI.AbrirFormularioConPermiso("cxpDocOrdenEntrada", New DocumentoCompraForm("CE0102"), Me)
    End Sub

    Private Sub MenuItemAplicacionOrden_Click(sender As Object, e As EventArgs) Handles MenuItemAplicacionOrden.Click
        SesionUI.AbrirFormularioConPermiso("cxpDocAplicacionOrden", New DocumentoCompraForm("CS0103"), Me)
    End Sub

    Private Sub MenuItemConsultaNotaDeCompra_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaNotaDeCompra.Click
        ' "CE0104" is the same code the touch purchase note handler passes to CompraTactilForm.
        SesionUI.AbrirFormularioConPermiso("cxpConsultaCompras", New ConsultaComprasForm("CE0104"), Me)
    End Sub

    Private Sub MenuItemConsultaPedidosCompra_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaPedidosCompra.Click
        SesionUI.AbrirFormularioConPermiso("cxpConsultaPedidos", New ConsultaComprasForm("CN0101"), Me)
    End Sub

    Private Sub MenuItemConsultaOrdenesEntrada_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaOrdenesEntrada.Click
        SesionUI.AbrirFormularioConPermiso("cxpConsultaOrdenesEntrada", New ConsultaComprasForm("CE0102"), Me)
    End Sub

    Private Sub MenuItemConsultaAplicaciones_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaAplicaciones.Click
        SesionUI.AbrirFormularioConPermiso("cxpConsultaAplicaciones", New ConsultaComprasForm("CS0103"), Me)
    End Sub

    Private Sub MenuItemConsultaTodosMovimientos_Click(sender As Object, e As EventArgs) Handles MenuItemConsultaTodosMovimientos.Click
        ' The parameterless ConsultaComprasForm mirrors the all-movements sales query.
        SesionUI.AbrirFormularioConPermiso("cxpConsultaTodosMovimientos", New ConsultaComprasForm(), Me)
    End Sub

    Private Sub MenuItemSeguimientoCompras_Click(sender As Object, e As EventArgs) Handles MenuItemSeguimientoCompras.Click
        ' The parameterless SeguimientoCompraForm, while the sales tracking handler passes 0L and
        ' "VENTA" to the same class under the same key.
        SesionUI.AbrirFormularioConPermiso("cxpSeguimiento", New SeguimientoCompraForm(), Me)
    End Sub

    Private Sub MenuItemCorregirUnidadCompras_Click(sender As Object, e As EventArgs) Handles MenuItemCorregirUnidadCompras.Click
        SesionUI.AbrirFormularioConPermiso("invCorregirUnidadCompra", New ComprasUnidadEquivocadaForm(), Me)
    End Sub

    Private Sub MenuItemAjusteCostoCompras_Click(sender As Object, e As EventArgs) Handles MenuItemAjusteCostoCompras.Click
        ' CorregirCostosCompraForm takes the Long 0L. The touch variant below is parameterless but
        ' shares the key "invAjusteCosto".
        SesionUI.AbrirFormularioConPermiso("invAjusteCosto", New CorregirCostosCompraForm(0L), Me)
    End Sub
    Private Sub MenuItemAjusteCostoComprasTactil_Click(sender As Object, e As EventArgs) Handles MenuItemAjusteCostoComprasTactil.Click
        SesionUI.AbrirFormularioConPermiso("invAjusteCosto", New CorregirCostosCompraTactilForm(), Me)
    End Sub
    Private Sub MenuItemRepCompraPorProveedor_Click(sender As Object, e As EventArgs) Handles MenuItemRepCompraPorProveedor.Click
        SesionUI.AbrirFormularioConPermiso("cxpRepPorProveedor", New ReporteComprasProveedorForm(), Me)
    End Sub

    Private Sub MenuItemRepComprasPorArticulo_Click(sender As Object, e As EventArgs) Handles MenuItemRepComprasPorArticulo.Click
        SesionUI.AbrirFormularioConPermiso("cxpRepPorArticulo", New ReporteComprasArticuloForm(), Me)
    End Sub


    Private Sub MenuItemAntiguedadSaldosProveedores_Click(sender As Object, e As EventArgs) Handles MenuItemAntiguedadSaldosProveedores.Click
        ' In VB, New without parentheses calls the parameterless constructor, the same as writing
        ' ReporteAntiguedadSaldosProveedorForm().
        SesionUI.AbrirFormularioConPermiso("cxpRepAntiguedadSaldos", New ReporteAntiguedadSaldosProveedorForm, Me)
    End Sub

    Private Sub MenuItemRepComprasPorSurtir_Click(sender As Object, e As EventArgs) Handles MenuItemRepComprasPorSurtir.Click
        ' Same pattern as the sales pending reports: one key, "cxpRepPendientes", and one form
        ' class, with only "SURTIR" or "FACTURAR" differing.
        SesionUI.AbrirFormularioConPermiso("cxpRepPendientes", New ReportePendientesCompraForm("SURTIR"), Me)
    End Sub

    Private Sub MenuItemRepComprasPorFacturar_Click(sender As Object, e As EventArgs) Handles MenuItemRepComprasPorFacturar.Click
        SesionUI.AbrirFormularioConPermiso("cxpRepPendientes", New ReportePendientesCompraForm("FACTURAR"), Me)
    End Sub

    Private Sub MenuItemDevolucionesCompra_Click(sender As Object, e As EventArgs) Handles MenuItemDevolucionesCompra.Click
        SesionUI.AbrirFormularioConPermiso("cxpDevoluciones", New GestorDevolucionesCompraForm(), Me)
    End Sub
    Private Sub MenuCuentasContables_Click(sender As Object, e As EventArgs) Handles MenuCuentasContables.Click
        ' CuentasContablesForm is also created without parentheses, which is equivalent to calling
        ' its parameterless constructor.
        SesionUI.AbrirFormularioConPermiso("posCuentasContables", New CuentasContablesForm, Me)
    End Sub

    Private Sub MenuItemCatalogoBancos_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoBancos.Click
        SesionUI.AbrirFormularioConPermiso("tesBancos", New BancosForm(), Me)
    End Sub

    Private Sub MenuItemCatalogoRepositorios_Click(sender As Object, e As EventArgs) Handles MenuItemCatalogoRepositorios.Click
        SesionUI.AbrirFormularioConPermiso("tesRepositorios", New RepositoriosFinancierosForm(), Me)
    End Sub
    Private Sub MenuItemRutaDinero_Click(sender As Object, e As EventArgs) Handles MenuItemRutaDinero.Click
        ' RutaDineroForm reuses "tesRepositorios", the key of the repositories catalog, so both
        ' screens fall under one key.
        SesionUI.AbrirFormularioConPermiso("tesRepositorios", New RutaDineroForm(), Me)
    End Sub

    Private Sub MenuItemLibroRepositorio_Click(sender As Object, e As EventArgs) Handles MenuItemLibroRepositorio.Click
        ' Shares "tesMovimientos" with the TesoreriaMovimientosForm handler.
        SesionUI.AbrirFormularioConPermiso("tesMovimientos", New LibroRepositorioForm(), Me)
    End Sub

    Private Sub MenuItemDepositosPorRecibir_Click(sender As Object, e As EventArgs) Handles MenuItemDepositosPorRecibir.Click
        ' Uses "cxcCobranza", the only key with the "cxc" prefix in this class, although the
        ' neighboring handlers use "tes" keys.
        SesionUI.AbrirFormularioConPermiso("cxcCobranza", New DepositosPorRecibirForm(), Me)
    End Sub

    Private Sub MenuItemDepositoSaldosDelDia_Click(sender As Object, e As EventArgs) Handles MenuItemDepositoSaldosDelDia.Click
        SesionUI.AbrirFormularioConPermiso("tesPagosDelDia", New PagosDelDiaForm(), Me)
    End Sub

    Private Sub MenuItemProyectos_Click(sender As Object, e As EventArgs) Handles MenuItemProyectos.Click
        SesionUI.AbrirFormularioConPermiso("tesProyectos", New ProyectosForm(), Me)
    End Sub

    Private Sub MenuItemPagosProgramados_Click(sender As Object, e As EventArgs) Handles MenuItemPagosProgramados.Click
        SesionUI.AbrirFormularioConPermiso("tesPagosProgramados", New PagosProgramadosForm(), Me)
    End Sub

    Private Sub MenuItemMetas_Click(sender As Object, e As EventArgs) Handles MenuItemMetas.Click
        SesionUI.AbrirFormularioConPermiso("tesMetasPago", New MetasPagoForm(), Me)
    End Sub

    Private Sub MenuItemRepComisionesTerminales_Click(sender As Object, e As EventArgs) Handles MenuItemRepComisionesTerminales.Click
        SesionUI.AbrirFormularioConPermiso("tesComisionesTerminal", New ReporteComisionesTerminalForm(), Me)
    End Sub

    Private Sub MenuItemRepCobrosTerminales_Click(sender As Object, e As EventArgs) Handles MenuItemRepCobrosTerminales.Click
        SesionUI.AbrirFormularioConPermiso("tesCobrosTerminal", New CobrosTerminalForm(), Me)
    End Sub

    Private Sub MenutItemReasignarCuentaPagos_Click(sender As Object, e As EventArgs) Handles MenutItemReasignarCuentaPagos.Click
        ' The handler and its menu item are spelled "MenutItem"; Handles must name the WithEvents
        ' field exactly as declared, so a rename has to change both.
        SesionUI.AbrirFormularioConPermiso("tesReasignarCuentaPago", New ReasignarCuentaPagoForm(), Me)
    End Sub
    Private Sub MenuItemConciliacionBancaria_Click(sender As Object, e As EventArgs) Handles MenuItemConciliacionBancaria.Click
        SesionUI.AbrirFormularioConPermiso("tesConciliacion", New ConciliacionBancariaForm(), Me)
    End Sub

    Private Sub MenuItemTesMovimientos_Click(sender As Object, e As EventArgs) Handles MenuItemTesMovimientos.Click
        ' Same key as the repository ledger handler, so the two screens are controlled together.
        SesionUI.AbrirFormularioConPermiso("tesMovimientos", New TesoreriaMovimientosForm(), Me)
    End Sub

    Private Sub MenuItemTesPolizasEnviar_Click(sender As Object, e As EventArgs) Handles MenuItemTesPolizasEnviar.Click
        ' "tesPolizas" is used only here.
        SesionUI.AbrirFormularioConPermiso("tesPolizas", New PolizasForm(), Me)
    End Sub
End Class
