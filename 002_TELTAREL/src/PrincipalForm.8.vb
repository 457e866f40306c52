' Opens the application's windows from the main MDI form's menu commands, and runs the form's
' background notices and timers. Each Click handler calls a matching Abrir method. That method
' builds a new form and passes it, with a key string and Me as owner, to
' SesionUI.AbrirFormularioConPermiso. Receivables and payables share the same form classes and
' differ only in the FamiliaCobranza argument. Transfer forms differ by a Boolean, and invoice
' forms by a document code. The notice handlers use BeginInvoke to defer work, and share the
' relojDineroPorRecibir timer and the enviosAvisados set of already-notified Ids.
Imports TELTAREL.Core

Partial Public Class PrincipalForm
    Inherits Form

    ''' <summary>
    ''' None of these handlers has a Handles clause, so each runs only if it is attached with
    ''' AddHandler; the handler does nothing but forward to its Abrir method, which a keyboard or
    ''' toolbar path can also call.
    ''' </summary>
    Private Sub CargoCxc_Click(sender As Object, e As EventArgs)
        AbrirCargoCxc()
    End Sub
    Private Sub AbrirCargoCxc()
        ' The New expression is evaluated before AbrirFormularioConPermiso runs, so the form
        ' object is always constructed, even when that call ends up not showing it; the key string
        ' is the only thing distinguishing this entry to SesionUI.
        SesionUI.AbrirFormularioConPermiso("cxcCargo", New CargoForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub AnticipoCxc_Click(sender As Object, e As EventArgs)
        AbrirAnticipoCxc()
    End Sub
    Private Sub AbrirAnticipoCxc()
        ' The receivables and payables versions of each form are the same class; only the
        ' FamiliaCobranza value passed here selects which side the form works on.
        SesionUI.AbrirFormularioConPermiso("cxcAnticipo", New AnticipoForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub BonificacionCxc_Click(sender As Object, e As EventArgs)
        AbrirBonificacionCxc()
    End Sub
    Private Sub AbrirBonificacionCxc()
        SesionUI.AbrirFormularioConPermiso("cxcBonificacion", New BonificacionForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub ChequeDevueltoCxc_Click(sender As Object, e As EventArgs)
        AbrirChequeDevueltoCxc()
    End Sub
    Private Sub AbrirChequeDevueltoCxc()
        SesionUI.AbrirFormularioConPermiso("cxcChequeDevuelto", New ChequeDevueltoForm(FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub EstadoCuentaCliente_Click(sender As Object, e As EventArgs)
        AbrirEstadoCuentaCliente()
    End Sub
    Private Sub AbrirEstadoCuentaCliente()
        ' Passes Nothing as the constructor argument, so the statement form opens without any
        ' entity handed in from this menu path.
        SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta", New EstadoCuentaClienteForm(Nothing), Me)
    End Sub

    Private Sub CobranzaCxc_Click(sender As Object, e As EventArgs)
        AbrirCobranzaCxc()
    End Sub
    Private Sub AbrirCobranzaCxc()
        ' CronogramaForm takes a plain mode string; "cxc" here and "cxp" in AbrirCronogramaCxp are
        ' the only values this form passes.
        SesionUI.AbrirFormularioConPermiso("cxcCobranza", New CronogramaForm("cxc"), Me)
    End Sub

    Private Sub PagoProveedor_Click(sender As Object, e As EventArgs)
        AbrirPagoProveedor()
    End Sub
    Private Sub AbrirPagoProveedor()
        SesionUI.AbrirFormularioConPermiso("cxpPago", New PagoProveedorForm, Me)
    End Sub

    Private Sub CargoCxp_Click(sender As Object, e As EventArgs)
        AbrirCargoCxp()
    End Sub
    Private Sub AbrirCargoCxp()
        SesionUI.AbrirFormularioConPermiso("cxpCargo", New CargoForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub AnticipoCxp_Click(sender As Object, e As EventArgs)
        AbrirAnticipoCxp()
    End Sub
    Private Sub AbrirAnticipoCxp()
        SesionUI.AbrirFormularioConPermiso("cxpAnticipo", New AnticipoForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub BonificacionCxp_Click(sender As Object, e As EventArgs)
        AbrirBonificacionCxp()
    End Sub
    Private Sub AbrirBonificacionCxp()
        SesionUI.AbrirFormularioConPermiso("cxpBonificacion", New BonificacionForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub ChequeDevueltoCxp_Click(sender As Object, e As EventArgs)
        AbrirChequeDevueltoCxp()
    End Sub
    Private Sub AbrirChequeDevueltoCxp()
        SesionUI.AbrirFormularioConPermiso("cxpChequeDevuelto", New ChequeDevueltoForm(FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub EstadoCuentaProveedor_Click(sender As Object, e As EventArgs)
        AbrirEstadoCuentaProveedor()
    End Sub
    Private Sub AbrirEstadoCuentaProveedor()
        SesionUI.AbrirFormularioConPermiso("cxpEstadoCuenta", New EstadoCuentaProveedorForm(Nothing), Me)
    End Sub

    Private Sub CronogramaCxp_Click(sender As Object, e As EventArgs)
        AbrirCronogramaCxp()
    End Sub
    Private Sub AbrirCronogramaCxp()
        ' Uses the key "cxpPago", the same one as AbrirPagoProveedor, so anything SesionUI decides
        ' from that key applies to both entries alike.
        SesionUI.AbrirFormularioConPermiso("cxpPago", New CronogramaForm("cxp"), Me)
    End Sub

    Private Sub ReportePorClienteCxc_Click(sender As Object, e As EventArgs)
        AbrirReportePorClienteCxc()
    End Sub
    Private Sub AbrirReportePorClienteCxc()
        ' ReporteCobranzaForm is selected by a report-kind string plus the family. The four kinds
        ' ("por-entidad", "consecutivo", "movimientos", "anticipos") are each opened once for
        ' receivables and once for payables, each pair with its own key.
        SesionUI.AbrirFormularioConPermiso("cxcRepPorCliente", New ReporteCobranzaForm("por-entidad", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub ReporteConsecutivoCxc_Click(sender As Object, e As EventArgs)
        AbrirReporteConsecutivoCxc()
    End Sub
    Private Sub AbrirReporteConsecutivoCxc()
        SesionUI.AbrirFormularioConPermiso("cxcRepConsecutivo", New ReporteCobranzaForm("consecutivo", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub ReporteMovimientosCxc_Click(sender As Object, e As EventArgs)
        AbrirReporteMovimientosCxc()
    End Sub
    Private Sub AbrirReporteMovimientosCxc()
        SesionUI.AbrirFormularioConPermiso("cxcRepMovimientos", New ReporteCobranzaForm("movimientos", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub ReporteAnticiposCxc_Click(sender As Object, e As EventArgs)
        AbrirReporteAnticiposCxc()
    End Sub
    Private Sub AbrirReporteAnticiposCxc()
        SesionUI.AbrirFormularioConPermiso("cxcRepAnticipos", New ReporteCobranzaForm("anticipos", FamiliaCobranza.CuentasPorCobrar), Me)
    End Sub

    Private Sub ReportePagosPorProveedorCxp_Click(sender As Object, e As EventArgs)
        AbrirReportePagosPorProveedorCxp()
    End Sub
    Private Sub AbrirReportePagosPorProveedorCxp()
        SesionUI.AbrirFormularioConPermiso("cxpRepPagosPorProveedor", New ReporteCobranzaForm("por-entidad", FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub ReporteConsecutivoCxp_Click(sender As Object, e As EventArgs)
        AbrirReporteConsecutivoCxp()
    End Sub
    Private Sub AbrirReporteConsecutivoCxp()
        SesionUI.AbrirFormularioConPermiso("cxpRepConsecutivo", New ReporteCobranzaForm("consecutivo", FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub ReporteMovimientosCxp_Click(sender As Object, e As EventArgs)
        AbrirReporteMovimientosCxp()
    End Sub
    Private Sub AbrirReporteMovimientosCxp()
        SesionUI.AbrirFormularioConPermiso("cxpRepMovimientos", New ReporteCobranzaForm("movimientos", FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub ReporteAnticiposCxp_Click(sender As Object, e As EventArgs)
        AbrirReporteAnticiposCxp()
    End Sub
    Private Sub AbrirReporteAnticiposCxp()
        SesionUI.AbrirFormularioConPermiso("cxpRepAnticipos", New ReporteCobranzaForm("anticipos", FamiliaCobranza.CuentasPorPagar), Me)
    End Sub

    Private Sub TransitoTraspasos_Click(sender As Object, e As EventArgs)
        AbrirTransitoTraspasos()
    End Sub
    Private Sub AbrirTransitoTraspasos()
        SesionUI.AbrirFormularioConPermiso("traTransito", New TransitoTraspasosForm(), Me)
    End Sub

    Private Sub SolicitudTraspasoEa_Click(sender As Object, e As EventArgs)
        AbrirSolicitudTraspasoEa()
    End Sub
    Private Sub AbrirSolicitudTraspasoEa()
        ' The Ea and Ms transfer entries build the same classes and differ only in this first
        ' Boolean: False for Ea, True for Ms; the remaining arguments are Nothing and empty
        ' strings in both cases.
        SesionUI.AbrirFormularioConPermiso("traEaSolicitud", New SolicitudTraspasoForm(False, Nothing, "", ""), Me)
    End Sub

    Private Sub SurtirTraspasoEa_Click(sender As Object, e As EventArgs)
        AbrirSurtirTraspasoEa()
    End Sub
    Private Sub AbrirSurtirTraspasoEa()
        SesionUI.AbrirFormularioConPermiso("traEaSurtir", New SurtirTraspasoForm(False, Nothing, ""), Me)
    End Sub

    Private Sub RecepcionTraspasoEa_Click(sender As Object, e As EventArgs)
        AbrirRecepcionTraspasoEa()
    End Sub
    Private Sub AbrirRecepcionTraspasoEa()
        SesionUI.AbrirFormularioConPermiso("traEaRecepcion", New RecepcionTraspasoForm(False, Nothing, ""), Me)
    End Sub

    Private Sub DevolucionTraspasoEa_Click(sender As Object, e As EventArgs)
        AbrirDevolucionTraspasoEa()
    End Sub
    Private Sub AbrirDevolucionTraspasoEa()
        SesionUI.AbrirFormularioConPermiso("traEaDevolucion", New DevolucionTraspasoForm(False), Me)
    End Sub

    Private Sub ConsultaTraspasosEa_Click(sender As Object, e As EventArgs)
        AbrirConsultaTraspasosEa()
    End Sub
    Private Sub AbrirConsultaTraspasosEa()
        SesionUI.AbrirFormularioConPermiso("traEaConsulta", New ConsultaTraspasosForm(False), Me)
    End Sub

    Private Sub PanelTraspasosMs_Click(sender As Object, e As EventArgs)
        AbrirPanelTraspasosMs()
    End Sub
    Private Sub AbrirPanelTraspasosMs()
        ' The panel opens with the string "PEDIDO" and reuses the "traMsConsulta" key that
        ' AbrirConsultaTraspasosMs also passes.
        SesionUI.AbrirFormularioConPermiso("traMsConsulta", New TraspasosPanelForm("PEDIDO"), Me)
    End Sub

    Private Sub SolicitudTraspasoMs_Click(sender As Object, e As EventArgs)
        AbrirSolicitudTraspasoMs()
    End Sub
    Private Sub AbrirSolicitudTraspasoMs()
        SesionUI.AbrirFormularioConPermiso("traMsSolicitud", New SolicitudTraspasoForm(True, Nothing, "", ""), Me)
    End Sub

    Private Sub SurtirTraspasoMs_Click(sender As Object, e As EventArgs)
        AbrirSurtirTraspasoMs()
    End Sub
    Private Sub AbrirSurtirTraspasoMs()
        SesionUI.AbrirFormularioConPermiso("traMsSurtir", New SurtirTraspasoForm(True, Nothing, ""), Me)
    End Sub

    Private Sub RecepcionTraspasoMs_Click(sender As Object, e As EventArgs)
        AbrirRecepcionTraspasoMs()
    End Sub
    Private Sub AbrirRecepcionTraspasoMs()
        SesionUI.AbrirFormularioConPermiso("traMsRecepcion", New RecepcionTraspasoForm(True, Nothing, ""), Me)
    End Sub

    Private Sub DevolucionTraspasoMs_Click(sender As Object, e As EventArgs)
        AbrirDevolucionTraspasoMs()
    End Sub
    Private Sub AbrirDevolucionTraspasoMs()
        SesionUI.AbrirFormularioConPermiso("traMsDevolucion", New DevolucionTraspasoForm(True), Me)
    End Sub

    Private Sub ConsultaTraspasosMs_Click(sender As Object, e As EventArgs)
        AbrirConsultaTraspasosMs()
    End Sub
    Private Sub AbrirConsultaTraspasosMs()
        SesionUI.AbrirFormularioConPermiso("traMsConsulta", New ConsultaTraspasosForm(True), Me)
    End Sub

    Private Sub ReporteTrazabilidad_Click(sender As Object, e As EventArgs)
        AbrirReporteTrazabilidad()
    End Sub
    Private Sub AbrirReporteTrazabilidad()
        SesionUI.AbrirFormularioConPermiso("traRepTrazabilidad", New ReporteTrazabilidadTraspasosForm(), Me)
    End Sub

    Private Sub ReporteIncidencias_Click(sender As Object, e As EventArgs)
        AbrirReporteIncidencias()
    End Sub
    Private Sub AbrirReporteIncidencias()
        SesionUI.AbrirFormularioConPermiso("traRepIncidencias", New ReporteIncidenciasTraspasoForm(), Me)
    End Sub

    Private Sub FacturaDirectaVs0104_Click(sender As Object, e As EventArgs)
        AbrirFacturaDirectaVs0104()
    End Sub
    Private Sub AbrirFacturaDirectaVs0104()
        ' Both direct-invoice entries pass the key "fisFacturaDirecta"; only the document code
        ' given to DocumentoVentaForm ("VS0104" here, "VS0106" below) tells them apart.
        SesionUI.AbrirFormularioConPermiso("fisFacturaDirecta", New DocumentoVentaForm("VS0104"), Me)
    End Sub

    Private Sub FacturaDirectaVs0106_Click(sender As Object, e As EventArgs)
        AbrirFacturaDirectaVs0106()
    End Sub
    Private Sub AbrirFacturaDirectaVs0106()
        SesionUI.AbrirFormularioConPermiso("fisFacturaDirecta", New DocumentoVentaForm("VS0106"), Me)
    End Sub

    Private Sub FacturaReferenciada_Click(sender As Object, e As EventArgs)
        AbrirFacturaReferenciada()
    End Sub
    Private Sub AbrirFacturaReferenciada()
        SesionUI.AbrirFormularioConPermiso("fisFacturaReferenciada", New DocumentoVentaForm("VN0105"), Me)
    End Sub

    Private Sub FacturarTicket_Click(sender As Object, e As EventArgs)
        AbrirFacturarTicket()
    End Sub
    Private Sub AbrirFacturarTicket()
        ' Shares the "fisFacturarCapturados" key with AbrirFacturarCapturados even though it
        ' builds a different form class.
        SesionUI.AbrirFormularioConPermiso("fisFacturarCapturados", New FacturarTicketForm(True), Me)
    End Sub

    Private Sub FacturarCapturados_Click(sender As Object, e As EventArgs)
        AbrirFacturarCapturados()
    End Sub
    Private Sub AbrirFacturarCapturados()
        SesionUI.AbrirFormularioConPermiso("fisFacturarCapturados", New FacturarDocumentosCapturadosForm(), Me)
    End Sub

    Private Sub ComplementosPago_Click(sender As Object, e As EventArgs)
        AbrirComplementosPago()
    End Sub
    Private Sub AbrirComplementosPago()
        SesionUI.AbrirFormularioConPermiso("fisComplementosPago", New ComplementosPagoPendientesForm, Me)
    End Sub

    Private Sub ConsultaCfdi_Click(sender As Object, e As EventArgs)
        AbrirConsultaCfdi()
    End Sub
    Private Sub AbrirConsultaCfdi()
        SesionUI.AbrirFormularioConPermiso("fisConsultaCfdi", New ConsultaCfdiForm(Nothing), Me)
    End Sub

    Private Sub Timbres_Click(sender As Object, e As EventArgs)
        AbrirTimbres()
    End Sub
    Private Sub AbrirTimbres()
        SesionUI.AbrirFormularioConPermiso("fisTimbres", New TimbresForm, Me)
    End Sub

    Private Sub DescargaSat_Click(sender As Object, e As EventArgs)
        AbrirDescargaSat()
    End Sub
    Private Sub AbrirDescargaSat()
        SesionUI.AbrirFormularioConPermiso("fisDescargaSat", New DescargaSatForm, Me)
    End Sub

    Private Sub AnexoFiscal_Click(sender As Object, e As EventArgs)
        AbrirAnexoFiscal()
    End Sub
    Private Sub AbrirAnexoFiscal()
        SesionUI.AbrirFormularioConPermiso("fisAnexoFiscal", New AnexoFiscalForm(), Me)
    End Sub

    Private Sub ImpuestosPorLinea_Click(sender As Object, e As EventArgs)
        AbrirImpuestosPorLinea()
    End Sub
    Private Sub AbrirImpuestosPorLinea()
        SesionUI.AbrirFormularioConPermiso("fisImpuestosPorLinea", New ImpuestosPorLineaForm(), Me)
    End Sub

    Private Sub DiagnosticoImpuestos_Click(sender As Object, e As EventArgs)
        AbrirDiagnosticoImpuestos()
    End Sub
    Private Sub AbrirDiagnosticoImpuestos()
        SesionUI.AbrirFormularioConPermiso("fisDiagnosticoImpuestos", New DiagnosticoImpuestosForm, Me)
    End Sub

    Private Sub ReglasRetencion_Click(sender As Object, e As EventArgs)
        AbrirReglasRetencion()
    End Sub
    Private Sub AbrirReglasRetencion()
        SesionUI.AbrirFormularioConPermiso("fisReglasRetencion", New ReglasRetencionForm(), Me)
    End Sub

    Private Sub CatalogoSat_Click(sender As Object, e As EventArgs)
        AbrirCatalogoSat()
    End Sub
    Private Sub AbrirCatalogoSat()
        SesionUI.AbrirFormularioConPermiso("sisCatalogoSat", New ActualizarCatalogoSatForm, Me)
    End Sub

    Private Sub RevisarActualizacion_Click(sender As Object, e As EventArgs)
        RevisarActualizacion()
    End Sub
    Private Sub RevisarActualizacion()
        ' Goes straight to ActualizacionDisponibleForm with no key, so this check does not pass
        ' through SesionUI.
        ActualizacionDisponibleForm.RevisarAPeticion(Me)
    End Sub

    Private Sub VideosAyuda_Click(sender As Object, e As EventArgs)
        AbrirVideosAyuda()
    End Sub
    Private Sub AbrirVideosAyuda()
        ' Shown modally with no key; the Using block disposes the dialog once ShowDialog returns,
        ' so the form object cannot be reused after it closes.
        Using f As New VideosAyudaForm
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AcomodoBarra_Click(sender As Object, e As EventArgs)
        AcomodarBarra()
    End Sub
    Private Sub AcomodarBarra()
        AbrirAcomodoBarra()
    End Sub

    Private Sub CambiarPassword_Click(sender As Object, e As EventArgs)
        AbrirCambiarPassword()
    End Sub
    Private Sub AbrirCambiarPassword()
        ' Same modal pattern as the help videos: no key is passed, and the form is disposed as
        ' soon as the dialog closes.
        Using f As New CambiarPasswordForm()
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AcercaDe_Click(sender As Object, e As EventArgs)
        AbrirAcercaDe()
    End Sub
    Private Sub AbrirAcercaDe()
        ' Even the about box goes through the keyed path, under the key "AboutBox1".
        SesionUI.AbrirFormularioConPermiso("AboutBox1", New AboutForm, Me)
    End Sub

    Private Sub Salir_Click(sender As Object, e As EventArgs)
        Salir()
    End Sub
    Private Sub Salir()
        ' Close raises the form's closing events; LiberarRelojDineroHandler has the FormClosed
        ' signature, so if it is attached there, the money timer is disposed on this path.
        Me.Close()
    End Sub

    Private Function EsItemConContenido(i As ToolStripItem) As Boolean
        ' OrElse short-circuits, so the cast only runs for a ToolStripMenuItem. Any other item,
        ' such as a separator, counts as having content and returns True. A menu item returns
        ' whatever TieneItemsReales reports for it.
        Return Not TypeOf i Is ToolStripMenuItem OrElse TieneItemsReales(CType(i, ToolStripMenuItem))
    End Function

    Private Sub AplicarTemaMenuHandler(sender As Object, e As EventArgs)
        AplicarTemaMenu()
    End Sub
    Private Sub AplicarTemaMenu()
        ' The menu strip is styled first, then the MDI client background; the two calls touch
        ' separate parts of the form.
        TemaVisual.AplicarMenuStrip(menu)
        TemaVisual.AplicarFondoMdi(Me)
    End Sub

    Private Sub AvisarVersionServidorHandler(sender As Object, e As EventArgs)
        AvisarVersionServidor()
    End Sub
    Private Sub AvisarVersionServidor()
        ' BeginInvoke posts the check to the form's message queue, so it runs after the current
        ' event has finished. BeginInvoke needs the window handle to exist, so this handler must
        ' not run before the form's handle is created.
        BeginInvoke(Sub() ActualizacionDisponibleForm.AvisarSiElServidorEsMasNuevo(Me))
    End Sub

    Private Sub IniciarVigilanciaVersionHandler(sender As Object, e As EventArgs)
        IniciarVigilanciaVersion()
    End Sub
    Private Sub IniciarVigilanciaVersion()
        ' Passes 1000 * 60 = 60000, the same value used below as the money timer's interval.
        ActualizacionDisponibleForm.VigilarVersion(Me, 1000 * 60)
    End Sub

    Private Sub RevisarPrestamosHandler(sender As Object, e As EventArgs)
        RevisarPrestamos()
    End Sub
    Private Sub RevisarPrestamos()
        ' Deferred with BeginInvoke for the same reason as the version notice: the loan check runs
        ' after the triggering event completes, on the UI thread.
        BeginInvoke(Sub() AvisoPrestamosPorAjustar.Revisar(Me))
    End Sub

    Private Sub ProgramarAvisoDineroHandler(sender As Object, e As EventArgs)
        ProgramarAvisoDinero()
    End Sub
    Private Sub ProgramarAvisoDinero()
        ' Runs one money check right away, queued after the current event; the timer started in
        ' IniciarRelojDinero covers the later checks.
        BeginInvoke(Sub() AvisarDineroPorRecibir())
    End Sub

    Private Sub IniciarRelojDineroHandler(sender As Object, e As EventArgs)
        IniciarRelojDinero()
    End Sub
    Private Sub IniciarRelojDinero()
        ' Interval is in milliseconds, so 1000 * 60 = 60000 means one tick per minute.
        relojDineroPorRecibir.Interval = 1000 * 60
        ' Each call adds another lambda to Tick. If IniciarRelojDinero ran twice,
        ' RevisarDineroPorRecibir would run twice per tick. The handler is never removed here,
        ' only dropped when the timer is disposed.
        AddHandler relojDineroPorRecibir.Tick, Sub(a, e) RevisarDineroPorRecibir()
        relojDineroPorRecibir.Start()
    End Sub
    Private Sub RevisarDineroPorRecibir()
        ' Runs the same AvisarDineroPorRecibir as the deferred first check, so the timed and the
        ' first checks share one path.
        AvisarDineroPorRecibir()
    End Sub

    Private Sub LiberarRelojDineroHandler(sender As Object, e As FormClosedEventArgs)
        LiberarRelojDinero()
    End Sub
    Private Sub LiberarRelojDinero()
        ' Disposing the timer stops further ticks; the timer is not restarted afterwards, so
        ' IniciarRelojDinero is not meant to run after this point.
        relojDineroPorRecibir.Dispose()
    End Sub

    Private Function EnvioYaAvisado(x As EnvioDineroDTO) As Boolean
        ' Matches only on Id, so a transfer already in enviosAvisados counts as notified even if
        ' its other fields have changed since.
        Return enviosAvisados.Contains(x.Id)
    End Function

    Private Sub RefrescarAvisosHandler(sender As Object, e As EventArgs)
        RefrescarAvisos()
    End Sub
    Private Sub RefrescarAvisos()
        ' Refreshes the license notice first, then the backup notice; each is a separate call.
        RefrescarLicencia()
        RefrescarAvisoRespaldo()
    End Sub

    Private Sub RestaurarEscritorio()
        ' Calls AplicarEscritorio with an empty first argument and True; whatever that pair
        ' selects is defined inside AplicarEscritorio.
        AplicarEscritorio("", True)
    End Sub

    Private Sub AbrirConversacionesWhatsApp()
        ' The three WhatsApp methods are identical: each builds a new WhatsAppConversacionesForm
        ' and passes the key "whaConversaciones", so any of them can be attached to any entry
        ' point.
        SesionUI.AbrirFormularioConPermiso("whaConversaciones", New WhatsAppConversacionesForm, Me)
    End Sub

    Private Sub AbrirConversacionesWhatsApp2()
        SesionUI.AbrirFormularioConPermiso("whaConversaciones", New WhatsAppConversacionesForm, Me)
    End Sub

    Private Sub AbrirConversacionesWhatsApp3()
        SesionUI.AbrirFormularioConPermiso("whaConversaciones", New WhatsAppConversacionesForm, Me)
    End Sub
End Class
