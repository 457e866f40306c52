Partial Class PrincipalForm
    Inherits System.Windows.Forms.Form

    Private Sub mnuAusenciaTodos_Click()
        SesionUI.AbrirFormularioEnPestana("nomVacacionesPermisos", New VacacionesPermisosForm, Me, "Permisos")
    End Sub

    Private Sub mnuPrenominas_Click()
        SesionUI.AbrirFormularioConPermiso("nomPrenomina", New PrenominaForm, Me)
    End Sub

    Private Sub mnuRecibosPagar_Click()
        SesionUI.AbrirFormularioConPermiso("nomRecibos", New RecibosNominaForm(0), Me)
    End Sub

    Private Sub mnuFaltantesCaja_Click()
        SesionUI.AbrirFormularioConPermiso("nomFaltantesCaja", New FaltantesCajaForm, Me)
    End Sub

    Private Sub mnuReinoRepEmpleados_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Empleados general")
    End Sub

    Private Sub mnuReinoPrestamosEmpleado_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Prestamos por empleado")
    End Sub

    Private Sub mnuReinoAdelantos_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Adelantos")
    End Sub

    Private Sub mnuReinoBonosDeducciones_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Bonos y deducciones")
    End Sub

    Private Sub mnuRegistrosPagados_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Nomina pagada")
    End Sub

    Private Sub mnuReportesNomina_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Lo que deben")
    End Sub

    Private Sub mnuReinoReportePlantillaNomina_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Plantilla")
    End Sub

    Private Sub mnuFiscalEmisor_Click()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "1. Emisor")
    End Sub

    Private Sub mnuFiscalEmpleado_Click()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "2. Empleados")
    End Sub

    Private Sub mnuFiscalEmpleadoDatos_Click()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "2. Empleados")
    End Sub

    Private Sub mnuReinoCatalogosMapeo_Click()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "3. Mapeo")
    End Sub

    Private Sub mnuFiscalComprobantes_Click()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "4. Timbrar")
    End Sub

    Private Sub mnuFiscalGestion_Click()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "4. Timbrar")
    End Sub

    Private Sub mnuReinoCatalogosPeriodos_Click()
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm, Me, "Periodos")
    End Sub

    Private Sub mnuReinoCatalogosTiposContrato_Click()
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm, Me, "Tipos de contrato")
    End Sub

    Private Sub mnuReinoCatalogosDiasFestivos_Click()
        SesionUI.AbrirFormularioEnPestana("nomCatalogos", New CatalogosNominaForm, Me, "Dias festivos")
    End Sub

    Private Sub mnuReinoConfigPrenominaSucursal_Click()
        SesionUI.AbrirFormularioConPermiso("nomConfigSucursal", New ConfigNominaSucursalForm(), Me)
    End Sub

    Private Sub mnuRhExpedientes_Click()
        SesionUI.AbrirFormularioConPermiso("rhExpediente", New RhExpedienteForm, Me)
    End Sub

    Private Sub mnuRhMinutas_Click()
        SesionUI.AbrirFormularioConPermiso("rhMinutas", New RhMinutasForm, Me)
    End Sub

    Private Sub mnuRhVacantes_Click()
        SesionUI.AbrirFormularioConPermiso("rhVacantes", New RhVacantesForm, Me)
    End Sub

    Private Sub mnuRhEntrevistas_Click()
        SesionUI.AbrirFormularioConPermiso("rhEntrevista", New RhEntrevistaForm, Me)
    End Sub

    Private Sub mnuReinoEntrevistadores_Click()
        SesionUI.AbrirFormularioConPermiso("rhEntrevistadores", New RhEntrevistadoresForm, Me)
    End Sub

    Private Sub mnuReinoDocumentosPorVencer_Click()
        SesionUI.AbrirFormularioConPermiso("rhDocumentosPorVencer", New RhDocumentosPorVencerForm, Me)
    End Sub

    Private Sub mnuRhAsistencia_Click()
        SesionUI.AbrirFormularioConPermiso("rhJornadas", New RhJornadasForm, Me)
    End Sub

    Private Sub mnuRhPermisos_Click()
        SesionUI.AbrirFormularioConPermiso("rhAutorizaciones", New RhAutorizacionesForm, Me)
    End Sub

    Private Sub mnuRhVacacionesPorLey_Click()
        SesionUI.AbrirFormularioConPermiso("rhVacacionesLey", New RhVacacionesLeyForm, Me)
    End Sub

    Private Sub mnuRhHistorialLaboral_Click()
        SesionUI.AbrirFormularioConPermiso("rhHistorialLaboral", New RhHistorialLaboralForm, Me)
    End Sub

    Private Sub mnuRhCreditos_Click()
        SesionUI.AbrirFormularioConPermiso("rhCreditos", New RhCreditosForm, Me)
    End Sub

    Private Sub mnuRhTiposIncidencia_Click()
        SesionUI.AbrirFormularioConPermiso("rhTiposIncidencia", New RhTiposIncidenciaForm, Me)
    End Sub

    Private Sub mnuReinoDocumentoTipos_Click()
        SesionUI.AbrirFormularioConPermiso("rhDocumentoTipos", New RhDocumentoTiposForm, Me)
    End Sub

    Private Sub mnuReinoRequisitosPuesto_Click()
        SesionUI.AbrirFormularioConPermiso("rhRequisitosPuesto", New RhRequisitosPuestoForm, Me)
    End Sub

    Private Sub mnuReinoBancoPreguntas_Click()
        SesionUI.AbrirFormularioConPermiso("rhBancoPreguntas", New RhBancoPreguntasForm(), Me)
    End Sub

    Private Sub mnuRhTurnos_Click()
        SesionUI.AbrirFormularioConPermiso("rhTurnos", New RhTurnosForm, Me)
    End Sub

    Private Sub mnuRelojes_Click()
        SesionUI.AbrirFormularioConPermiso("chkRelojes", New RelojesForm, Me)
    End Sub

    Private Sub mnuDescargarChecadas_Click()
        SesionUI.AbrirFormularioConPermiso("chkDescargar", New DescargarChecadasForm, Me)
    End Sub

    Private Sub mnuReinoAsistenciaEmpleado_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Asistencia por empleado")

    End Sub

    Private Sub mnuReinoAsistenciaSucursal_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Asistencia por sucursal")
    End Sub

    Private Sub mnuChkConsulta_Click()
        SesionUI.AbrirFormularioConPermiso("chkConsulta", New ChecadasEmpleadoForm, Me)
    End Sub

    Private Sub mnuReinoChecadas_Click()
        SesionUI.AbrirFormularioEnPestana("chkReportes", New ReportesChecadoresForm(), Me, "Por checador")
    End Sub

    Private Sub mnuReinoEntradas_Click()
        SesionUI.AbrirFormularioEnPestana("chkConsulta", New ConsultaChecadasForm(), Me, "Apertura de sucursal")
    End Sub

    Private Sub mnuReinoAperturas_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Aperturas")
    End Sub

    Private Sub mnuReinoChecadasPorChecador_Click()
        SesionUI.AbrirFormularioEnPestana("nomReportes", New ReportesNominaForm(), Me, "Checadas por checador")
    End Sub

    Private Sub mnuReinoChecaronOtraSucursal_Click()
        SesionUI.AbrirFormularioEnPestana("chkReportes", New ReportesChecadoresForm(), Me, "Checaron en otra sucursal")
    End Sub

    Private Sub mnuReinoChecadasSinHomologar_Click()
        SesionUI.AbrirFormularioEnPestana("chkReportes", New ReportesChecadoresForm(), Me, "Falta por homologar")
    End Sub

    Private Sub mnuChkHomologar_Click()
        SesionUI.AbrirFormularioConPermiso("chkHomologar", New HomologarEmpleadosForm(), Me)
    End Sub

    Private Sub mnuChkEntradas_Click()
        SesionUI.AbrirFormularioConPermiso("chkConsulta", New ConsultaChecadasForm(), Me)
    End Sub

    Private Sub mnuCxCCatConceptos_Click()
        SesionUI.AbrirFormularioConPermiso("cxcConceptos", NuevoCatalogoConceptosCobranza(), Me)
    End Sub

    Private Sub mnuCxCCobranza_Click()
        SesionUI.AbrirFormularioConPermiso("cxcCobranza", New CobranzaForm, Me)
    End Sub

    Private Sub mnuCxCCargos_Click()
        SesionUI.AbrirFormularioConPermiso("cxcCargo", New CargoForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCAnticipos_Click()
        SesionUI.AbrirFormularioConPermiso("cxcAnticipo", New AnticipoForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCBonificaciones_Click()
        SesionUI.AbrirFormularioConPermiso("cxcBonificacion", New BonificacionForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCChequesDev_Click()
        SesionUI.AbrirFormularioConPermiso("cxcChequeDevuelto", New ChequeDevueltoForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCEstadoCuenta_Click()
        SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta", New EstadoCuentaClienteForm, Me)
    End Sub

    Private Sub mnuCxCCronograma_Click()
        SesionUI.AbrirFormularioConPermiso("cxcCobranza", New CronogramaForm("cxc"), Me)
    End Sub

    Private Sub mnuCxPPago_Click()
        SesionUI.AbrirFormularioConPermiso("cxpPago", New PagoProveedorForm, Me)
    End Sub

    Private Sub mnuCxPCargos_Click()
        SesionUI.AbrirFormularioConPermiso("cxpCargo", New CargoForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub mnuCxPAnticipos_Click()
        SesionUI.AbrirFormularioConPermiso("cxpAnticipo", New AnticipoForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub mnuCxPBonificaciones_Click()
        SesionUI.AbrirFormularioConPermiso("cxpBonificacion", New BonificacionForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub mnuCxPChequesDev_Click()
        SesionUI.AbrirFormularioConPermiso("cxpChequeDevuelto", New ChequeDevueltoForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub mnuCxPEstadoCuenta_Click()
        SesionUI.AbrirFormularioConPermiso("cxpEstadoCuenta", New EstadoCuentaProveedorForm, Me)
    End Sub

    Private Sub mnuCxPCronograma_Click()
        SesionUI.AbrirFormularioConPermiso("cxpPago", New CronogramaForm("cxp"), Me)
    End Sub

    Private Sub mnuCxCRepPorCliente_Click()
        SesionUI.AbrirFormularioConPermiso("cxcRepPorCliente", New ReporteCobranzaForm("por-entidad", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCRepConsecutivo_Click()
        SesionUI.AbrirFormularioConPermiso("cxcRepConsecutivo", New ReporteCobranzaForm("consecutivo", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCRepMovimientos_Click()
        SesionUI.AbrirFormularioConPermiso("cxcRepMovimientos", New ReporteCobranzaForm("movimientos", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub mnuCxCRepAnticipos_Click()
        SesionUI.AbrirFormularioConPermiso("cxcRepAnticipos", New ReporteCobranzaForm("anticipos", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

End Class
