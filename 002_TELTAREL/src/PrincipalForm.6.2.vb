' Connects the main window's toolbar buttons for expenses, treasury, point of sale, warehouse,
' production, maquila, logistics and payroll to the screens they open. Most handlers build the
' target form inline and pass it, with a permission key string and Me, to
' SesionUI.AbrirFormularioConPermiso. Two expense buttons send a report code to
' AbrirReportePorCodigo instead. The payroll catalogue buttons use AbrirFormularioEnPestana, which
' also takes a tab name. The warehouse box button reads three permissions from Sesion itself and
' calls InventariosCajaForm.Abrir. The Logistica, Nomina and Produccion import aliases all resolve
' to TELTAREL, and no handler keeps state between clicks.
Imports Logistica = TELTAREL
Imports Nomina = TELTAREL
Imports Produccion = TELTAREL
Partial Public Class PrincipalForm

#Region "Gastos"

    ''' <summary>
    ''' VB evaluates arguments before the call, so the New GastoForm() constructor has already run
    ''' when AbrirFormularioConPermiso is entered, whatever that method then decides. Any costly or
    ''' side-effecting work in a form's constructor therefore happens on every click, including
    ''' clicks that end up refused.
    ''' </summary>
    Private Sub NuevoGastoToolStripButton_Click(sender As Object, e As EventArgs) Handles NuevoGastoToolStripButton.Click
        ' The key "gtoAlta" is a plain string literal, so the compiler does not check it. It has
        ' to match the key the session layer knows, or the entry will not open as intended.
        SesionUI.AbrirFormularioConPermiso("gtoAlta", New GastoForm(), Me)
    End Sub

    Private Sub ConsultaGastosToolStripButton_Click(sender As Object, e As EventArgs) Handles ConsultaGastosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("gtoConsulta", New ConsultaGastosForm(), Me)
    End Sub

    Private Sub GastosPorFamiliaToolStripButton_Click(sender As Object, e As EventArgs) Handles GastosPorFamiliaToolStripButton.Click
        ' Report buttons pass a report code rather than a permission key and a form instance, so
        ' no form object is created in this handler. Any access rule for the report lies with
        ' AbrirReportePorCodigo.
        AbrirReportePorCodigo("GASTOS_FAMILIA_PERIODO")
    End Sub

    Private Sub DetalladoToolStripButton_Click(sender As Object, e As EventArgs) Handles DetalladoToolStripButton.Click
        ' This uses the same report path as the family report above; only the code string differs.
        AbrirReportePorCodigo("GASTOS_DETALLE_OBSERVACIONES")
    End Sub

#End Region

#Region "Tesorería"

    Private Sub ArqueoToolStripButton_Click(sender As Object, e As EventArgs) Handles ArqueoToolStripButton.Click
        ' Each click constructs a new ArqueoTesoreriaForm, and no field holds the instance. Two
        ' clicks therefore produce two independent form objects from this handler.
        SesionUI.AbrirFormularioConPermiso("tesArqueo", New ArqueoTesoreriaForm(), Me)
    End Sub

    Private Sub AuditoriaDineroToolStripButton_Click(sender As Object, e As EventArgs) Handles AuditoriaDineroToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("tesAuditoriaDinero", New AuditoriaDineroForm(), Me)
    End Sub

#End Region

#Region "Punto de venta"

    Private Sub NuevoArticuloToolStripButton_Click(sender As Object, e As EventArgs) Handles NuevoArticuloToolStripButton.Click
        ' The toolbar supplies Nothing as the constructor argument, so ArticulosForm must accept a
        ' null argument on this path.
        SesionUI.AbrirFormularioConPermiso("posArticulos", New ArticulosForm(Nothing), Me)
    End Sub

    Private Sub NuevaUnidadToolStripButton_Click(sender As Object, e As EventArgs) Handles NuevaUnidadToolStripButton.Click
        ' No New expression is used here. The form object is whatever the member
        ' NuevoCatalogoUnidades yields, and that expression is evaluated afresh on each click
        ' before the permission call.
        SesionUI.AbrirFormularioConPermiso("posUnidades", NuevoCatalogoUnidades, Me)
    End Sub

    Private Sub AuditoriaToolStripButton_Click(sender As Object, e As EventArgs) Handles AuditoriaToolStripButton.Click
        ' The permission key carries the "inv" prefix even though the button sits among the
        ' point-of-sale handlers. Permissions are matched by the string, not by the region.
        SesionUI.AbrirFormularioConPermiso("invAuditoriaHermanas", New AuditoriaArticulosHermanasForm, Me)
    End Sub

    Private Sub LineasArticuloToolStripButton_Click(sender As Object, e As EventArgs) Handles LineasArticuloToolStripButton.Click
        ' A literal 0 is passed to LineasArticuloForm; the toolbar entry never supplies any other
        ' value.
        SesionUI.AbrirFormularioConPermiso("posLineas", New LineasArticuloForm(0), Me)
    End Sub

    Private Sub ImportarImagenesToolStripButton_Click(sender As Object, e As EventArgs) Handles ImportarImagenesToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("posImportarImagenes", New ImportarImagenesForm(), Me)
    End Sub


    Private Sub GruposArticulosToolStripButton_Click(sender As Object, e As EventArgs) Handles GruposArticulosToolStripButton.Click
        ' This follows the same pattern as the units catalogue: the form comes from a
        ' NuevoCatalogo member, not a New expression. The brands and product types handlers below
        ' work the same way.
        SesionUI.AbrirFormularioConPermiso("posGruposArticulos", NuevoCatalogoGruposArticulos, Me)
    End Sub

    Private Sub MarcasToolStripButton_Click(sender As Object, e As EventArgs) Handles MarcasToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("posMarcas", NuevoCatalogoMarcas, Me)
    End Sub

    Private Sub TiposProductoToolStripButton_Click(sender As Object, e As EventArgs) Handles TiposProductoToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("posTiposProducto", NuevoCatalogoTiposProducto, Me)
    End Sub

    Private Sub CatalogoGeneralToolStripButton_Click(sender As Object, e As EventArgs) Handles CatalogoGeneralToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("posCatalogoGeneral", New CatalogoGeneralForm(), Me)
    End Sub

#End Region

#Region "Almacén"

    Private Sub ExistenciasGrupoToolStripButton_Click(sender As Object, e As EventArgs) Handles ExistenciasGrupoToolStripButton.Click
        ' The toolbar opens ExistenciasGrupoForm with 0 and an empty string as its two arguments,
        ' so the form must handle both on this path.
        SesionUI.AbrirFormularioConPermiso("invExistenciasGrupo", New ExistenciasGrupoForm(0, ""), Me)
    End Sub

    Private Sub RecalcularCostoToolStripButton_Click(sender As Object, e As EventArgs) Handles RecalcularCostoToolStripButton.Click
        ' Nothing is passed as the constructor argument here, as in the article screen handler.
        SesionUI.AbrirFormularioConPermiso("invRecalcularCosto", New RecalcularCostoForm(Nothing), Me)
    End Sub

    Private Sub MovimientoToolStripButton_Click(sender As Object, e As EventArgs) Handles MovimientoToolStripButton.Click
        ' MovimientoInventarioForm is created with all three Boolean flags False. The shrinkage
        ' and inverse handlers below reuse the same form type, each with one flag set to True.
        SesionUI.AbrirFormularioConPermiso("invMovimiento", New MovimientoInventarioForm(False, False, False), Me)
    End Sub

    Private Sub MermaToolStripButton_Click(sender As Object, e As EventArgs) Handles MermaToolStripButton.Click
        ' Only the first flag is True here. The key "invMerma" is also read directly by the box
        ' inventory handler below, so renaming it affects both entries.
        SesionUI.AbrirFormularioConPermiso("invMerma", New MovimientoInventarioForm(True, False, False), Me)
    End Sub

    Private Sub InversasToolStripButton_Click(sender As Object, e As EventArgs) Handles InversasToolStripButton.Click
        ' Only the third flag is True here. The second flag is never set True by any handler in
        ' this class.
        SesionUI.AbrirFormularioConPermiso("invMermaInversa", New MovimientoInventarioForm(False, False, True), Me)

    End Sub

    ''' <summary>
    ''' The Handles clause decides which control raises this, not the method name. Here it is bound
    ''' to InventariosCajaToolStripButton_, with a trailing underscore.
    ''' </summary>
    Private Sub CajaToolStripButton__Click(sender As Object, e As EventArgs) Handles InventariosCajaToolStripButton_.Click
        ' This handler does not go through AbrirFormularioConPermiso. Sesion.TienePermiso is
        ' called three times at click time, left to right, and the results go to
        ' InventariosCajaForm.Abrir as Booleans. The keys are the same strings the shrinkage,
        ' inverse and transfer handlers use, so changing one of those keys means changing it here
        ' too.
        InventariosCajaForm.Abrir(Me, Sesion.TienePermiso("invMerma"), Sesion.TienePermiso("invMermaInversa"), Sesion.TienePermiso("invTraspasoAlmacen"))
    End Sub

    Private Sub ConsultaMovimientosToolStripButton_Click(sender As Object, e As EventArgs) Handles ConsultaMovimientosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invConsultaMovimientos", New ConsultaMovimientosInventarioForm(), Me)
    End Sub

    Private Sub MisMovimientosToolStripButton_Click(sender As Object, e As EventArgs) Handles MisMovimientosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invMisMovimientos", New MisMovimientosForm, Me)
    End Sub

    Private Sub AjusteExistenciaToolStripButton_Click(sender As Object, e As EventArgs) Handles AjusteExistenciaToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invAjusteExistencia", New AjusteExistenciaForm, Me)
    End Sub

    Private Sub InventarioFisicoToolStripButton_Click(sender As Object, e As EventArgs) Handles InventarioFisicoToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invInventarioFisico", New InventarioFisicoForm, Me)
    End Sub

    ''' <summary>
    ''' The Handles clause binds this to PreinventarioToolStripButton. It opens the pre-count screen
    ''' under invPreinventario.
    ''' </summary>
    Private Sub PreinventarioToolStripButton_Click(sender As Object, e As EventArgs) Handles PreinventarioToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invPreinventario", New PreinventarioForm, Me)
    End Sub

    ''' <summary>
    ''' The method name says Contador, but the Handles clause binds it to
    ''' ContadoresInventarioToolStripButton.
    ''' </summary>
    Private Sub ContadorToolStripButton_Click(sender As Object, e As EventArgs) Handles ContadoresInventarioToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invContadores", New ContadoresInventarioForm, Me)
    End Sub

    ''' <summary>
    ''' The method name is singular while the bound control is CiclosConteoToolStripButton. Only the
    ''' Handles clause matters.
    ''' </summary>
    Private Sub CicloConteoToolStripButton_Click(sender As Object, e As EventArgs) Handles CiclosConteoToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invCiclosConteo", New CiclosConteoForm(), Me)
    End Sub

    Private Sub RepInvFisicoToolStripButton_Click(sender As Object, e As EventArgs) Handles RepInvFisicoToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invRepFisico", New ReportesInventarioFisicoForm(), Me)
    End Sub

    Private Sub TraspasoAlmacenToolStripButton_Click(sender As Object, e As EventArgs) Handles TraspasoAlmacenToolStripButton.Click
        ' TraspasoAlmacenForm receives False. The key "invTraspasoAlmacen" is also checked by the
        ' box inventory handler above.
        SesionUI.AbrirFormularioConPermiso("invTraspasoAlmacen", New TraspasoAlmacenForm(False), Me)
    End Sub

    Private Sub ConvertirPresentacionToolStripButton_Click(sender As Object, e As EventArgs) Handles ConvertirPresentacionToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invConvertir", New ConvertirPresentacionForm, Me)
    End Sub


    Private Sub ReporteExistenciaCostoSucursalToolStripButton_Click(sender As Object, e As EventArgs) Handles ReporteExistenciaCostoSucursalToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invRepExistenciaCostoSucursal", New ReporteExistenciaCostoSucursalForm(), Me)
    End Sub

    Private Sub ReporteExistenciaCostoAlmacenToolStripButton_Click(sender As Object, e As EventArgs) Handles ReporteExistenciaCostoAlmacenToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invRepExistenciaCostoAlmacen", New ReporteExistenciaCostoAlmacenForm(), Me)
    End Sub

    Private Sub ReporteArticulosMultiUnidadToolStripButton_Click(sender As Object, e As EventArgs) Handles ReporteArticulosMultiUnidadToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invRepMultiUnidad", New ReporteArticulosMultiUnidadForm(), Me)
    End Sub

    Private Sub KardexToolStripButton_Click(sender As Object, e As EventArgs) Handles KardexToolStripButton.Click
        ' All three KardexForm arguments are Nothing, so the form opens with no values supplied by
        ' this entry.
        SesionUI.AbrirFormularioConPermiso("invKardex", New KardexForm(Nothing, Nothing, Nothing), Me)
    End Sub

    Private Sub RepFaltantesToolStripButton_Click(sender As Object, e As EventArgs) Handles RepFaltantesToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("invRepFaltantes", New ReporteFaltantesSucursalForm(), Me)
    End Sub

#End Region

#Region "Producción"

    Private Sub CentrosTrabajoToolStripButton_Click(sender As Object, e As EventArgs) Handles CentrosTrabajoToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("proCentrosTrabajo", New CentrosTrabajoForm(), Me)
    End Sub

    Private Sub RecetaToolStripButton_Click(sender As Object, e As EventArgs) Handles RecetaToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("proRecetas", New RecetaForm(), Me)
    End Sub

    Private Sub OrdenAltaToolStripButton_Click(sender As Object, e As EventArgs) Handles OrdenAltaToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("proOrdenAlta", New OrdenProduccionForm(), Me)
    End Sub

    Private Sub OrdenConsultaToolStripButton_Click(sender As Object, e As EventArgs) Handles OrdenConsultaToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("proOrdenConsulta", New ConsultaOrdenesProduccionForm(), Me)
    End Sub

    Private Sub ProducirTactilToolStripButton_Click(sender As Object, e As EventArgs) Handles ProducirTactilToolStripButton.Click
        ' Produccion is an import alias for TELTAREL, so this resolves to
        ' TELTAREL.ProduccionTactilForm. The constructor receives False.
        SesionUI.AbrirFormularioConPermiso("proProducirTactil", New Produccion.ProduccionTactilForm(False), Me)
    End Sub


#End Region

#Region "Maquila"

    Private Sub MaquiladoresToolStripButton_Click(sender As Object, e As EventArgs) Handles MaquiladoresToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("maqMaquiladores", New MaquiladoresForm(), Me)
    End Sub

    Private Sub PreciosToolStripButton_Click(sender As Object, e As EventArgs) Handles PreciosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("maqPrecios", New PreciosMaquilaForm(), Me)
    End Sub

    Private Sub EnvioToolStripButton_Click(sender As Object, e As EventArgs) Handles EnvioToolStripButton.Click
        ' Shipping and return share MovimientoMaterialMaquilaForm. The Boolean argument (False
        ' here, True for returns) separates them, and each has its own permission key.
        SesionUI.AbrirFormularioConPermiso("maqEnvio", New MovimientoMaterialMaquilaForm(False), Me)
    End Sub

    Private Sub RecepcionToolStripButton_Click(sender As Object, e As EventArgs) Handles RecepcionToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("maqRecepcion", New RecepcionMaquilaForm(), Me)
    End Sub

    Private Sub DevolucionToolStripButton_Click(sender As Object, e As EventArgs) Handles DevolucionToolStripButton.Click
        ' This is the same form type as shipping, but with True and the key "maqDevolucion".
        SesionUI.AbrirFormularioConPermiso("maqDevolucion", New MovimientoMaterialMaquilaForm(True), Me)
    End Sub

    Private Sub ConsultaPartidasToolStripButton_Click(sender As Object, e As EventArgs) Handles ConsultaPartidasToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("maqConsulta", New ConsultaMaquilaForm(), Me)
    End Sub

    Private Sub ReporteSaldosMaquiladorToolStripButton_Click(sender As Object, e As EventArgs) Handles ReporteSaldosMaquiladorToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("maqRepSaldos", New ReporteSaldosMaquiladorForm(), Me)
    End Sub

    Private Sub ReporteRendimientoToolStripButton_Click(sender As Object, e As EventArgs) Handles ReporteRendimientoToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("maqRepRendimiento", New ReporteRendimientoMaquilaForm(), Me)
    End Sub


#End Region

#Region "Logística"

    Private Sub VehiculosToolStripButton_Click(sender As Object, e As EventArgs) Handles VehiculosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logVehiculos", New VehiculosForm(), Me)
    End Sub

    Private Sub ChoferesToolStripButton_Click(sender As Object, e As EventArgs) Handles ChoferesToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logChoferes", New ChoferesForm(), Me)
    End Sub

    Private Sub PuntosRevisionToolStripButton_Click(sender As Object, e As EventArgs) Handles PuntosRevisionToolStripButton.Click
        ' The form comes from the shared factory CatalogoSimpleForm.Para, which takes a string
        ' identifier and a Boolean rather than being built with New. It is still evaluated before
        ' the permission call.
        SesionUI.AbrirFormularioConPermiso("logPuntosRevision", CatalogoSimpleForm.Para("log_puntos_revision", False), Me)
    End Sub

    Private Sub CheckInToolStripButton_Click(sender As Object, e As EventArgs) Handles CheckInToolStripButton.Click
        ' Logistica is an alias for TELTAREL, so Logistica.CheckInVehiculoForm is
        ' TELTAREL.CheckInVehiculoForm.
        SesionUI.AbrirFormularioConPermiso("logCheckIn", New Logistica.CheckInVehiculoForm(), Me)
    End Sub

    Private Sub OrdenTallerToolStripButton_Click(sender As Object, e As EventArgs) Handles OrdenTallerToolStripButton.Click
        ' Creating a workshop order and browsing workshop orders both check the key
        ' "logOrdenTaller". Granting or revoking that key changes both buttons at once.
        SesionUI.AbrirFormularioConPermiso("logOrdenTaller", New Logistica.OrdenTallerForm(), Me)
    End Sub

    Private Sub OrdenesTallerToolStripButton_Click(sender As Object, e As EventArgs) Handles OrdenesTallerToolStripButton.Click
        ' This uses the same key as the workshop order entry above but opens the listing form.
        SesionUI.AbrirFormularioConPermiso("logOrdenTaller", New Logistica.ConsultaOrdenesTallerForm(), Me)
    End Sub

    Private Sub PedirRefaccionesToolStripButton_Click(sender As Object, e As EventArgs) Handles PedirRefaccionesToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logTallerPedido", New Logistica.PedidoRefaccionesForm(), Me)
    End Sub


    Private Sub TalleresExternosToolStripButton_Click(sender As Object, e As EventArgs) Handles TalleresExternosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logTalleresExternos", New Logistica.TalleresExternosForm(), Me)
    End Sub

    Private Sub EstatusOrdenesTallerToolStripButton_Click(sender As Object, e As EventArgs) Handles EstatusOrdenesTallerToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logEstatusOrdenTaller", New Logistica.EstatusOrdenTallerForm(), Me)
    End Sub

    Private Sub NuevoEmbarqueToolStripButton_Click(sender As Object, e As EventArgs) Handles NuevoEmbarqueToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logEmbarqueAlta", New Logistica.EmbarqueForm(), Me)
    End Sub

    Private Sub ConsultaEmbarquesToolStripButton_Click(sender As Object, e As EventArgs) Handles ConsultaEmbarquesToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logEmbarqueConsulta", New Logistica.ConsultaEmbarquesForm(), Me)
    End Sub

    Private Sub VencimientosLogisticaToolStripButton_Click(sender As Object, e As EventArgs) Handles VencimientosLogisticaToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("logVencimientos", New Logistica.VencimientosLogisticaForm(), Me)
    End Sub

#End Region

#Region "Nómina"

    Private Sub EmpleadosToolStripButton_Click(sender As Object, e As EventArgs) Handles EmpleadosToolStripButton_.Click
        ' The Handles clause targets EmpleadosToolStripButton_, with a trailing underscore. Nomina
        ' aliases TELTAREL, and the form receives False.
        SesionUI.AbrirFormularioConPermiso("nomEmpleados", New Nomina.EmpleadosNominaForm(False), Me)
    End Sub

    Private Sub JefesToolStripButton_Click(sender As Object, e As EventArgs) Handles JefesToolStripButton.Click
        ' AbrirFormularioEnPestana takes a fourth argument, a tab name. The Jefes, Puestos and
        ' Variables buttons all build a new CatalogosNominaForm under "nomCatalogos" and differ
        ' only in that tab string.
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New Nomina.CatalogosNominaForm(), Me, "Jefes")
    End Sub

    Private Sub PuestosToolStripButton_Click(sender As Object, e As EventArgs) Handles PuestosToolStripButton.Click
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New Nomina.CatalogosNominaForm(), Me, "Puestos")
    End Sub

    Private Sub ConceptosNominaToolStripButton_Click(sender As Object, e As EventArgs) Handles ConceptosNominaToolStripButton.Click
        ' The Conceptos and Reglas buttons share the key "nomConceptos" and the
        ' ConceptosNominaForm type, differing only in the tab name passed last.
        SesionUI.AbrirFormularioEnPestana("nomConceptos", New Nomina.ConceptosNominaForm(), Me, "Conceptos")
    End Sub

    Private Sub ReglasNominaToolStripButton_Click(sender As Object, e As EventArgs) Handles ReglasNominaToolStripButton.Click
        ' The tab name "Reglas" is a literal, so it has to match what ConceptosNominaForm and
        ' AbrirFormularioEnPestana accept; the compiler does not check it.
        SesionUI.AbrirFormularioEnPestana("nomConceptos", New Nomina.ConceptosNominaForm(), Me, "Reglas")
    End Sub

    Private Sub VariablesNominaToolStripButton_Click(sender As Object, e As EventArgs) Handles VariablesNominaToolStripButton.Click
        ' Variables go to the same form and key as Jefes and Puestos. A user with "nomCatalogos"
        ' reaches all three tabs.
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New Nomina.CatalogosNominaForm(), Me, "Variables")
    End Sub

    Private Sub PrestamosToolStripButton_Click(sender As Object, e As EventArgs) Handles PrestamosToolStripButton.Click
        ' Loans return to the plain AbrirFormularioConPermiso path, with no tab argument.
        SesionUI.AbrirFormularioConPermiso("nomPrestamos", New Nomina.PrestamosEmpleadosForm(), Me)

    End Sub

    Private Sub AdelantosToolStripButton_Click(sender As Object, e As EventArgs) Handles AdelantosToolStripButton.Click
        SesionUI.AbrirFormularioConPermiso("nomAdelantos", New Nomina.AdelantosEmpleadosForm(), Me)
    End Sub

    Private Sub VacacionesPermisosToolStripButton_Click(sender As Object, e As EventArgs) Handles VacacionesPermisosToolStripButton.Click
        ' This is the only vacation entry here, opened through the tab-aware call with the tab
        ' name "Vacaciones" under its own key.
        SesionUI.AbrirFormularioEnPestana("nomVacacionesPermisos", New Nomina.VacacionesPermisosForm(), Me, "Vacaciones")

    End Sub

#End Region

End Class
