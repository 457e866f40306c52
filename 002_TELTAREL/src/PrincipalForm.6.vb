' Routes main-menu clicks for treasury, receivables, payables, expenses, catalogs, inventory,
' production, maquila and service screens to the forms behind them. Every click handler here calls
' exactly one parameterless helper. Most helpers build a form and pass it to
' SesionUI.AbrirFormularioConPermiso together with a permission key string and this form as owner,
' so that key is the only thing in these lines that access rests on. Two expense reports go
' through AbrirReportePorCodigo with a report code instead, and MermasYTraspasos computes several
' permissions itself and hands the results to InventariosCajaForm.Abrir. No state is kept in this
' part of the class, and each helper that uses AbrirFormularioConPermiso constructs a fresh form
' on every call.
Imports TELTAREL.Core.Data
Imports System.Windows.Forms
Imports System.Text.Json

Partial Public Class PrincipalForm
    Inherits Form

    ' Tesoreria
    Private Sub Rutas()
        ' Visual Basic evaluates arguments before the call, so the form's constructor runs before
        ' AbrirFormularioConPermiso is entered, whatever that method then decides about the key;
        ' the same holds for every helper in this class that builds a form inline.
        SesionUI.AbrirFormularioConPermiso("tesRepositorios", New RutaDineroForm(), Me)
    End Sub

    ''' <summary>
    ''' None of these handlers has a Handles clause, so each responds only where a menu item's Click
    ''' event has been attached to it. Keeping the body in a parameterless helper lets other code
    ''' open the same screen without supplying sender or EventArgs.
    ''' </summary>
    Private Sub MovimientosCajaRepositoriosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MovimientosCajaRepositorios()
    End Sub

    Private Sub MovimientosCajaRepositorios()
        ' The key tesMovimientos also gates Movimientos, which opens TesoreriaMovimientosForm, so
        ' granting or removing that one key changes access to both forms together.
        SesionUI.AbrirFormularioConPermiso("tesMovimientos", New LibroRepositorioForm(), Me)
    End Sub

    ' CxC
    Private Sub DepositosCobranzaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Cobranza()
    End Sub

    Private Sub Cobranza()
        ' This screen is gated by a cxc-prefixed key, while the treasury helpers around it use tes
        ' keys, so treasury permissions alone do not open it.
        SesionUI.AbrirFormularioConPermiso("cxcCobranza", New DepositosPorRecibirForm(), Me)
    End Sub

    ' CxP
    Private Sub PagosDelDíaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        PagosDelDía()
    End Sub

    Private Sub PagosDelDía()
        ' The key drops the accent used in the method name. Access depends only on this literal,
        ' so it must match the string the permission check compares against character for
        ' character.
        SesionUI.AbrirFormularioConPermiso("tesPagosDelDia", New PagosDelDiaForm(), Me)
    End Sub

    ' Tesoreria
    Private Sub ProgramaciónDePagosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ProgramaciónDePagos()
    End Sub

    Private Sub ProgramaciónDePagos()
        ' Payment scheduling is gated by tesProyectos and opens ProyectosForm. Renaming this
        ' helper or its menu item would not change who may open the screen; only the key string
        ' does.
        SesionUI.AbrirFormularioConPermiso("tesProyectos", New ProyectosForm(), Me)
    End Sub

    Private Sub PagosProgramadosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        PagosProgramados()
    End Sub

    Private Sub PagosProgramados()
        SesionUI.AbrirFormularioConPermiso("tesPagosProgramados", New PagosProgramadosForm(), Me)
    End Sub

    Private Sub MetasDePagoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MetasDePago()
    End Sub

    Private Sub MetasDePago()
        SesionUI.AbrirFormularioConPermiso("tesMetasPago", New MetasPagoForm(), Me)
    End Sub

    ' Tesorería
    Private Sub ComisionesYCobrosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ReporteComisiones()
    End Sub

    Private Sub ReporteComisiones()
        ' The commission report and the terminal deposits screen below use separate keys,
        ' tesComisionesTerminal and tesCobrosTerminal, so a user can be given one without the
        ' other.
        SesionUI.AbrirFormularioConPermiso("tesComisionesTerminal", New ReporteComisionesTerminalForm(), Me)
    End Sub

    Private Sub DepósitosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        DepositosTerminal()
    End Sub

    Private Sub DepositosTerminal()
        SesionUI.AbrirFormularioConPermiso("tesCobrosTerminal", New CobrosTerminalForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemTes12_Click(sender As Object, e As EventArgs)
        ReasignarCuentaPago()
    End Sub

    Private Sub ReasignarCuentaPago()
        ' Reached only through ToolStripMenuItemTes12_Click. The numbered handler name gives no
        ' hint of the screen, so this key and this form are where its meaning is fixed.
        SesionUI.AbrirFormularioConPermiso("tesReasignarCuentaPago", New ReasignarCuentaPagoForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemTes13_Click(sender As Object, e As EventArgs)
        ConciliacionBancaria()
    End Sub

    Private Sub ConciliacionBancaria()
        SesionUI.AbrirFormularioConPermiso("tesConciliacion", New ConciliacionBancariaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemTes14_Click(sender As Object, e As EventArgs)
        Movimientos()
    End Sub

    Private Sub Movimientos()
        ' This is the second use of tesMovimientos; see MovimientosCajaRepositorios.
        SesionUI.AbrirFormularioConPermiso("tesMovimientos", New TesoreriaMovimientosForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemTes15_Click(sender As Object, e As EventArgs)
        Polizas()
    End Sub

    Private Sub Polizas()
        SesionUI.AbrirFormularioConPermiso("tesPolizas", New PolizasForm(), Me)
    End Sub

    ' Gastos
    Private Sub ToolStripMenuItemGto1_Click(sender As Object, e As EventArgs)
        Alta()
    End Sub

    Private Sub Alta()
        ' GastoForm is constructed with the fixed argument 0 on every call from this menu, so each
        ' open starts from the same constructor input.
        SesionUI.AbrirFormularioConPermiso("gtoAlta", New GastoForm(0), Me)
    End Sub

    Private Sub ToolStripMenuItemGto2_Click(sender As Object, e As EventArgs)
        Consulta()
    End Sub

    Private Sub Consulta()
        SesionUI.AbrirFormularioConPermiso("gtoConsulta", New ConsultaGastosForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemGto3_Click(sender As Object, e As EventArgs)
        ReporteGastosPorFamiliaVsPeriodo()
    End Sub

    Private Sub ReporteGastosPorFamiliaVsPeriodo()
        ' No permission key is passed for the expense reports. AbrirReportePorCodigo receives only
        ' the code string, so any access rule applied to them comes from that call, and the code
        ' must match exactly what it looks up.
        AbrirReportePorCodigo("GASTOS_FAMILIA_PERIODO")
    End Sub

    Private Sub ToolStripMenuItemGto4_Click(sender As Object, e As EventArgs)
        ReporteDetalladoGastosPeriodo()
    End Sub

    Private Sub ReporteDetalladoGastosPeriodo()
        ' This code selects a different report through the same AbrirReportePorCodigo route as the
        ' family-versus-period report above.
        AbrirReportePorCodigo("GASTOS_DETALLE_OBSERVACIONES")
    End Sub

    ' Tesoreria
    Private Sub ToolStripMenuItemTes5_Click(sender As Object, e As EventArgs)
        Arqueo()
    End Sub

    Private Sub Arqueo()
        SesionUI.AbrirFormularioConPermiso("tesArqueo", New ArqueoTesoreriaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemTes16_Click(sender As Object, e As EventArgs)
        AuditoriaDinero()
    End Sub

    Private Sub AuditoriaDinero()
        SesionUI.AbrirFormularioConPermiso("tesAuditoriaDinero", New AuditoriaDineroForm(), Me)
    End Sub

    ' POS
    Private Sub ToolStripMenuItem21_Click(sender As Object, e As EventArgs)
        CatalogoArticulos()
    End Sub

    Private Sub CatalogoArticulos()
        ' ArticulosForm receives Nothing on every call from this menu.
        SesionUI.AbrirFormularioConPermiso("posArticulos", New ArticulosForm(Nothing), Me)
    End Sub

    Private Sub ToolStripMenuItem47_Click(sender As Object, e As EventArgs)
        CatalogoUnidades()
    End Sub

    Private Sub CatalogoUnidades()
        ' The form comes from the factory method NuevoCatalogoUnidades rather than New. Like the
        ' inline constructors, it is called before the permission helper runs, so whatever it
        ' builds is created on each click.
        SesionUI.AbrirFormularioConPermiso("posUnidades", NuevoCatalogoUnidades(), Me)
    End Sub

    ' Inventarios
    Private Sub ToolStripMenuItemInv13_Click(sender As Object, e As EventArgs)
        AuditoriaHermanas()
    End Sub

    Private Sub AuditoriaHermanas()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaHermanas", New AuditoriaArticulosHermanasForm(), Me)
    End Sub

    Private Sub ToolStripMenuItem49_Click(sender As Object, e As EventArgs)
        CatalogoFamilias()
    End Sub

    Private Sub CatalogoFamilias()
        ' Families are gated by posLineas and open LineasArticuloForm with 0, so the helper name,
        ' the key and the form class each use a different word for this screen.
        SesionUI.AbrirFormularioConPermiso("posLineas", New LineasArticuloForm(0), Me)
    End Sub

    Private Sub ToolStripMenuItem64_Click(sender As Object, e As EventArgs)
        ImportarFotos()
    End Sub

    Private Sub ImportarFotos()
        SesionUI.AbrirFormularioConPermiso("posImportarImagenes", New ImportarImagenesForm(), Me)
    End Sub

    Private Sub ToolStripMenuItem88_Click(sender As Object, e As EventArgs)
        GruposArticulos()
    End Sub

    Private Sub GruposArticulos()
        ' This is another factory-built catalog form; as with units, it is created before the key
        ' is evaluated.
        SesionUI.AbrirFormularioConPermiso("posGruposArticulos", NuevoCatalogoGruposArticulos(), Me)
    End Sub

    Private Sub MarcaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        CatalogoMarcas()
    End Sub

    Private Sub CatalogoMarcas()
        SesionUI.AbrirFormularioConPermiso("posMarcas", NuevoCatalogoMarcas(), Me)
    End Sub

    Private Sub TiposProductoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        CatalogoTiposProducto()
    End Sub

    Private Sub CatalogoTiposProducto()
        SesionUI.AbrirFormularioConPermiso("posTiposProducto", NuevoCatalogoTiposProducto(), Me)
    End Sub

    Private Sub CatalogoGeneralToolStripMenuItem_Click(sender As Object, e As EventArgs)
        CatálogoGeneral()
    End Sub

    Private Sub CatálogoGeneral()
        SesionUI.AbrirFormularioConPermiso("posCatalogoGeneral", New CatalogoGeneralForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInv14_Click(sender As Object, e As EventArgs)
        ExistenciasClases()
    End Sub

    Private Sub ExistenciasClases()
        ' The key invExistenciasGrupo, not the helper name ExistenciasClases, governs access. The
        ' form is always constructed with 0 and an empty string from here.
        SesionUI.AbrirFormularioConPermiso("invExistenciasGrupo", New ExistenciasGrupoForm(0, ""), Me)
    End Sub

    Private Sub ToolStripMenuItemProExis15_Click(sender As Object, e As EventArgs)
        RecalcularCosto()
    End Sub

    Private Sub RecalcularCosto()
        ' RecalcularCostoForm receives Nothing on every call from this menu.
        SesionUI.AbrirFormularioConPermiso("invRecalcularCosto", New RecalcularCostoForm(Nothing), Me)
    End Sub

    Private Sub ToolStripMenuItemInv7_Click(sender As Object, e As EventArgs)
        Movimiento()
    End Sub

    Private Sub Movimiento()
        ' One form class serves three menu entries, told apart by its flags and by separate keys.
        ' Movimiento passes (False, False, False), NuevaMerma sets only the first flag and
        ' NuevaMermaInversa only the third, and none of these helpers sets the second.
        SesionUI.AbrirFormularioConPermiso("invMovimiento", New MovimientoInventarioForm(False, False, False), Me)
    End Sub

    Private Sub ToolStripMenuItemInv8_Click(sender As Object, e As EventArgs)
        NuevaMerma()
    End Sub

    Private Sub NuevaMerma()
        ' The first flag is True, as traced at Movimiento, and the key is invMerma, which
        ' MermasYTraspasos also reads.
        SesionUI.AbrirFormularioConPermiso("invMerma", New MovimientoInventarioForm(True, False, False), Me)
    End Sub

    Private Sub MermaInversaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        NuevaMermaInversa()
    End Sub

    Private Sub NuevaMermaInversa()
        ' The third flag is True, and the key is invMermaInversa, which MermasYTraspasos also
        ' reads.
        SesionUI.AbrirFormularioConPermiso("invMermaInversa", New MovimientoInventarioForm(False, False, True), Me)
    End Sub

    Private Sub ToolStripMenuItemInv9_Click(sender As Object, e As EventArgs)
        MermasYTraspasos()
    End Sub

    Private Sub MermasYTraspasos()
        ' There is no single gate key here. Four booleans are evaluated at click time: three from
        ' Sesion.TienePermiso with the keys that gate NuevaMerma, NuevaMermaInversa and
        ' TraspasoAlmacen, and a fourth from InventariosCajaForm.PuedeFisico(). A user holding
        ' only invMerma produces (True, False, False, PuedeFisico()). Nothing in this method stops
        ' the call when all four are False; Abrir decides what follows.
        InventariosCajaForm.Abrir(Me, Sesion.TienePermiso("invMerma"), Sesion.TienePermiso("invMermaInversa"), Sesion.TienePermiso("invTraspasoAlmacen"), InventariosCajaForm.PuedeFisico())
    End Sub

    Private Sub ConsultaMovimientosPorTipoMovimientoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ConsultaMovimientosPorTipoMovimiento()
    End Sub

    Private Sub ConsultaMovimientosPorTipoMovimiento()
        SesionUI.AbrirFormularioConPermiso("invConsultaMovimientos", New ConsultaMovimientosInventarioForm(), Me)
    End Sub

    Private Sub MisMovimientosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MisMovimientos()
    End Sub

    Private Sub MisMovimientos()
        SesionUI.AbrirFormularioConPermiso("invMisMovimientos", New MisMovimientosForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInv11_Click(sender As Object, e As EventArgs)
        AjusteExistencia()
    End Sub

    Private Sub AjusteExistencia()
        SesionUI.AbrirFormularioConPermiso("invAjusteExistencia", New AjusteExistenciaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemProExis1_Click(sender As Object, e As EventArgs)
        InventarioFisico()
    End Sub

    Private Sub InventarioFisico()
        SesionUI.AbrirFormularioConPermiso("invInventarioFisico", New InventarioFisicoForm(), Me)
    End Sub

    Private Sub PreinventarioToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Preinventario()
    End Sub

    Private Sub Preinventario()
        SesionUI.AbrirFormularioConPermiso("invPreinventario", New PreinventarioForm(), Me)
    End Sub

    Private Sub ContadoresInventarioToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ContadoresInventario()
    End Sub

    Private Sub ContadoresInventario()
        SesionUI.AbrirFormularioConPermiso("invContadores", New ContadoresInventarioForm(), Me)
    End Sub

    Private Sub CiclosConteo_Click(sender As Object, e As EventArgs)
        CiclosConteo()
    End Sub

    Private Sub CiclosConteo()
        SesionUI.AbrirFormularioConPermiso("invCiclosConteo", New CiclosConteoForm(), Me)
    End Sub

    Private Sub ReportesInventarioFisico_Click(sender As Object, e As EventArgs)
        ReportesInventarioFisico()
    End Sub

    Private Sub ReportesInventarioFisico()
        SesionUI.AbrirFormularioConPermiso("invRepFisico", New ReportesInventarioFisicoForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInv15_Click(sender As Object, e As EventArgs)
        TraspasoAlmacen()
    End Sub

    Private Sub TraspasoAlmacen()
        ' The key invTraspasoAlmacen is also read by MermasYTraspasos, so changing it affects both
        ' entry points. TraspasoAlmacenForm is always given False from here.
        SesionUI.AbrirFormularioConPermiso("invTraspasoAlmacen", New TraspasoAlmacenForm(False), Me)
    End Sub

    Private Sub ConvertirPresentación_Click(sender As Object, e As EventArgs)
        ConvertirPresentacion()
    End Sub

    Private Sub ConvertirPresentacion()
        SesionUI.AbrirFormularioConPermiso("invConvertir", New ConvertirPresentacionForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInvRep6_Click(sender As Object, e As EventArgs)
        ReporteExistenciaCostoSucursal()
    End Sub

    Private Sub ReporteExistenciaCostoSucursal()
        SesionUI.AbrirFormularioConPermiso("invRepExistenciaCostoSucursal", New ReporteExistenciaCostoSucursalForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInvRep1_Click(sender As Object, e As EventArgs)
        ReporteExistenciaCostoAlmacen()
    End Sub

    Private Sub ReporteExistenciaCostoAlmacen()
        SesionUI.AbrirFormularioConPermiso("invRepExistenciaCostoAlmacen", New ReporteExistenciaCostoAlmacenForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInvRep2_Click(sender As Object, e As EventArgs)
        ReporteMultiUnidad()
    End Sub

    Private Sub ReporteMultiUnidad()
        SesionUI.AbrirFormularioConPermiso("invRepMultiUnidad", New ReporteArticulosMultiUnidadForm(), Me)
    End Sub

    Private Sub KardexToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Kardex()
    End Sub

    Private Sub Kardex()
        ' KardexForm is constructed with all three arguments Nothing on every call from this menu.
        SesionUI.AbrirFormularioConPermiso("invKardex", New KardexForm(Nothing, Nothing, Nothing), Me)
    End Sub

    Private Sub ToolStripMenuItemCxp50_Click(sender As Object, e As EventArgs)
        UltimasComprasPorArticulo()
    End Sub

    Private Sub UltimasComprasPorArticulo()
        ' Although it sits among the inventory reports, this screen is gated by cxpRepPorArticulo,
        ' a payables key, so inventory permissions alone do not open it.
        SesionUI.AbrirFormularioConPermiso("cxpRepPorArticulo", New UltimasComprasArticuloForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemInvRep3_Click(sender As Object, e As EventArgs)
        ReporteFaltantesSucursal()
    End Sub

    Private Sub ReporteFaltantesSucursal()
        SesionUI.AbrirFormularioConPermiso("invRepFaltantes", New ReporteFaltantesSucursalForm(), Me)
    End Sub

    ' Producción
    Private Sub ToolStripMenuItemPro1_Click(sender As Object, e As EventArgs)
        CatalogoCentrosTrabajo()
    End Sub

    Private Sub CatalogoCentrosTrabajo()
        SesionUI.AbrirFormularioConPermiso("proCentrosTrabajo", New CentrosTrabajoForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemPro2_Click(sender As Object, e As EventArgs)
        CatalogoRecetas()
    End Sub

    Private Sub CatalogoRecetas()
        SesionUI.AbrirFormularioConPermiso("proRecetas", New RecetaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemPro3_Click(sender As Object, e As EventArgs)
        OrdenProduccion_Alta()
    End Sub

    Private Sub OrdenProduccion_Alta()
        SesionUI.AbrirFormularioConPermiso("proOrdenAlta", New OrdenProduccionForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemPro6_Click(sender As Object, e As EventArgs)
        OrdenProduccion_Consulta()
    End Sub

    Private Sub OrdenProduccion_Consulta()
        SesionUI.AbrirFormularioConPermiso("proOrdenConsulta", New ConsultaOrdenesProduccionForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemPro4_Click(sender As Object, e As EventArgs)
        ' Despite its name, ProducirTactil_Click takes no sender or EventArgs. It is an ordinary
        ' helper called directly here, not an event handler.
        ProducirTactil_Click()
    End Sub

    Private Sub ProducirTactil_Click()
        ' ProduccionTactilForm is always constructed with False from this menu.
        SesionUI.AbrirFormularioConPermiso("proProducirTactil", New ProduccionTactilForm(False), Me)
    End Sub

    ' Maquila
    Private Sub ToolStripMenuItemMaq1_Click(sender As Object, e As EventArgs)
        CatálogoDeMaquiladores()
    End Sub

    Private Sub CatálogoDeMaquiladores()
        SesionUI.AbrirFormularioConPermiso("maqMaquiladores", New MaquiladoresForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemMaq2_Click(sender As Object, e As EventArgs)
        CatálogoDePrecios()
    End Sub

    Private Sub CatálogoDePrecios()
        SesionUI.AbrirFormularioConPermiso("maqPrecios", New PreciosMaquilaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemMaq4_Click(sender As Object, e As EventArgs)
        Envío()
    End Sub

    Private Sub Envío()
        ' Shipment and return share MovimientoMaterialMaquilaForm. Envío passes False and
        ' Devolución passes True, and each is gated by its own key, maqEnvio or maqDevolucion.
        SesionUI.AbrirFormularioConPermiso("maqEnvio", New MovimientoMaterialMaquilaForm(False), Me)
    End Sub

    Private Sub ToolStripMenuItemMaq5_Click(sender As Object, e As EventArgs)
        Recepción()
    End Sub

    Private Sub Recepción()
        ' Reception opens a separate form class, RecepcionMaquilaForm, rather than a flag value of
        ' MovimientoMaterialMaquilaForm.
        SesionUI.AbrirFormularioConPermiso("maqRecepcion", New RecepcionMaquilaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemMaq6_Click(sender As Object, e As EventArgs)
        Devolución()
    End Sub

    Private Sub Devolución()
        ' The True flag is the only difference from Envío besides the key maqDevolucion.
        SesionUI.AbrirFormularioConPermiso("maqDevolucion", New MovimientoMaterialMaquilaForm(True), Me)
    End Sub

    Private Sub ToolStripMenuItemMaq7_Click(sender As Object, e As EventArgs)
        Consultas()
    End Sub

    Private Sub Consultas()
        SesionUI.AbrirFormularioConPermiso("maqConsulta", New ConsultaMaquilaForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemMaqRep1_Click(sender As Object, e As EventArgs)
        ReporteSaldosMaquilador()
    End Sub

    Private Sub ReporteSaldosMaquilador()
        SesionUI.AbrirFormularioConPermiso("maqRepSaldos", New ReporteSaldosMaquiladorForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemMaqRep2_Click(sender As Object, e As EventArgs)
        ReporteMaquila()
    End Sub

    Private Sub ReporteMaquila()
        ' This report is gated by maqRepRendimiento and opens ReporteRendimientoMaquilaForm, while
        ' the helper is named ReporteMaquila, so the key is what ties access to the screen.
        SesionUI.AbrirFormularioConPermiso("maqRepRendimiento", New ReporteRendimientoMaquilaForm(), Me)
    End Sub

    ' Servicios
    Private Sub ToolStripMenuItemLogCat1_Click(sender As Object, e As EventArgs)
        Vehiculos()
    End Sub

    Private Sub Vehiculos()
        SesionUI.AbrirFormularioConPermiso("logVehiculos", New VehiculosForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemLogCat2_Click(sender As Object, e As EventArgs)
        Choferes()
    End Sub

    Private Sub Choferes()
        SesionUI.AbrirFormularioConPermiso("logChoferes", New ChoferesForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemLogCat3_Click(sender As Object, e As EventArgs)
        PuntosDeRevision()
    End Sub

    Private Sub PuntosDeRevision()
        ' There is no dedicated form class here. CatalogoSimpleForm.Para builds a generic catalog
        ' from an identifier string and a flag, and the result goes to the same permission call as
        ' the other forms.
        SesionUI.AbrirFormularioConPermiso("logPuntosRevision", CatalogoSimpleForm.Para("log_puntos_revision", False), Me)
    End Sub

    Private Sub ToolStripMenuItemLogOT1_Click(sender As Object, e As EventArgs)
        CheckInDeVehiculo()
    End Sub

    Private Sub CheckInDeVehiculo()
        ' Vehicle check-in has its own key, logCheckIn, separate from the logOrdenTaller key
        ' shared by the two work-order screens.
        SesionUI.AbrirFormularioConPermiso("logCheckIn", New CheckInVehiculoForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemLogOT2_Click(sender As Object, e As EventArgs)
        OrdenTallerAlta()
    End Sub

    Private Sub OrdenTallerAlta()
        ' logOrdenTaller gates both creating work orders here and consulting them in
        ' ConsultaOrdenesTaller, so one key controls both screens.
        SesionUI.AbrirFormularioConPermiso("logOrdenTaller", New OrdenTallerForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemLogOT3_Click(sender As Object, e As EventArgs)
        ConsultaOrdenesTaller()
    End Sub

    Private Sub ConsultaOrdenesTaller()
        ' The form differs from OrdenTallerAlta, but the key is the same logOrdenTaller.
        SesionUI.AbrirFormularioConPermiso("logOrdenTaller", New ConsultaOrdenesTallerForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemLogOT7_Click(sender As Object, e As EventArgs)
        PedidoRefacciones()
    End Sub

    Private Sub PedidoRefacciones()
        ' Parts orders use logTallerPedido, so access to them is independent of the work-order
        ' key.
        SesionUI.AbrirFormularioConPermiso("logTallerPedido", New PedidoRefaccionesForm(), Me)
    End Sub

    Private Sub ToolStripMenuItemLogOT8_Click(sender As Object, e As EventArgs)
        ' Unlike the other handlers, this one does not lead to a helper that pairs a key with a
        ' form in a single line. OpcionLogOT8 alone decides what opens and how access is checked.
        OpcionLogOT8()
    End Sub

End Class
