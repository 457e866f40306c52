' Wires the main window's click events to the screens and database actions they start. Each
' Capturar...Click handler ignores its sender and arguments and forwards to a parameterless
' method. That method either hands a string key, a newly built form and Me to
' SesionUI.AbrirFormularioConPermiso, or passes a delegate to EjecutarAccionBD. The migrations
' screen is the one path here that shows its form directly as a modal dialog. Several keys are
' shared by more than one screen, so editing a key string changes the behavior of every method
' that passes it.
Partial Public Class PrincipalForm
    Inherits Form

    ''' <summary>
    ''' VB evaluates arguments before the call, so the form is constructed before
    ''' SesionUI.AbrirFormularioConPermiso runs. Its constructor therefore executes on every call,
    ''' whatever that method then does with the instance.
    ''' </summary>
    Private Sub AbrirFormatosImpresosRapido()
        SesionUI.AbrirFormularioConPermiso("sisFormatosImpresos", New FormatosImpresosForm(), Me)
    End Sub
    ''' <summary>
    ''' These handlers have no Handles clause, so they fire only once attached to an event with
    ''' AddHandler. Keeping the opening logic in a separate parameterless method lets other code
    ''' trigger it without a sender or EventArgs.
    ''' </summary>
    Private Sub CapturarAccesoSoporteRemotoClick(sender As Object, e As EventArgs)
        AbrirSoporteRemotoRapido()
    End Sub
    Private Sub AbrirSoporteRemotoRapido()
        SesionUI.AbrirFormularioConPermiso("sisSoporteRemoto", New SoporteRemotoForm(), Me)
    End Sub
    Private Sub CapturarAccesoEmpresasClick(sender As Object, e As EventArgs)
        AbrirEmpresasRapido()
    End Sub
    Private Sub AbrirEmpresasRapido()
        ' This key uses the pos prefix while its neighbours use sis. Each key is a literal that
        ' must match exactly, character for character, whatever SesionUI compares it against.
        SesionUI.AbrirFormularioConPermiso("posEmpresas", New EmpresasForm(), Me)
    End Sub
    Private Sub CapturarAccesoEnlacesEmpresaClick(sender As Object, e As EventArgs)
        AbrirEnlacesEmpresaRapido()
    End Sub
    Private Sub AbrirEnlacesEmpresaRapido()
        SesionUI.AbrirFormularioConPermiso("sisEnlacesEmpresa", New EnlacesEmpresaForm(), Me)
    End Sub
    Private Sub CapturarAccesoEnlacesPendientesClick(sender As Object, e As EventArgs)
        AbrirEnlacesPendientesRapido()
    End Sub
    Private Sub AbrirEnlacesPendientesRapido()
        SesionUI.AbrirFormularioConPermiso("sisEnlacesPendientes", New EnlacesPendientesForm(), Me)
    End Sub
    Private Sub CapturarAccesoHermanasMovimientosClick(sender As Object, e As EventArgs)
        AbrirHermanasMovimientosRapido()
    End Sub
    Private Sub AbrirHermanasMovimientosRapido()
        ' hermanasMovimientos has no prefix, unlike most keys in this file. Copy keys literally
        ' rather than rebuilding them from the method names.
        SesionUI.AbrirFormularioConPermiso("hermanasMovimientos", New HermanasMovimientosForm(), Me)
    End Sub
    Private Sub CapturarAccesoGrabadoresVideoClick(sender As Object, e As EventArgs)
        AbrirGrabadoresVideoRapido()
    End Sub
    Private Sub AbrirGrabadoresVideoRapido()
        SesionUI.AbrirFormularioConPermiso("sisVideoGrabadores", New GrabadoresVideoForm(), Me)
    End Sub
    Private Sub CapturarAccesoEmpresasHermanasClick(sender As Object, e As EventArgs)
        AbrirEmpresasHermanasRapido()
    End Sub
    Private Sub AbrirEmpresasHermanasRapido()
        ' EmpresasHermanasForm opens under sisHermanas, and HermanasMovimientosForm opens under
        ' hermanasMovimientos. The two related screens use distinct keys, so each can be changed
        ' independently.
        SesionUI.AbrirFormularioConPermiso("sisHermanas", New EmpresasHermanasForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlSucursalesClick(sender As Object, e As EventArgs)
        AbrirControlSucursalesRapido()
    End Sub
    Private Sub AbrirControlSucursalesRapido()
        ' The key crudSucursales and the form SucursalesForm are worded differently from the
        ' ControlSucursales method name. When tracing which screen a key opens, search by the key
        ' string rather than the method name.
        SesionUI.AbrirFormularioConPermiso("crudSucursales", New SucursalesForm(), Me)
    End Sub
    Private Sub CapturarAccesoAlmacenesClick(sender As Object, e As EventArgs)
        AbrirAlmacenesRapido()
    End Sub
    Private Sub AbrirAlmacenesRapido()
        SesionUI.AbrirFormularioConPermiso("posAlmacenes", New AlmacenesForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlUsuariosClick(sender As Object, e As EventArgs)
        AbrirControlUsuariosRapido()
    End Sub
    Private Sub AbrirControlUsuariosRapido()
        ' frmUsuarios breaks the prefix pattern of the surrounding keys. Renaming it changes only
        ' this call, because no other method here passes the same string.
        SesionUI.AbrirFormularioConPermiso("frmUsuarios", New UsuariosForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlPerfilesClick(sender As Object, e As EventArgs)
        AbrirControlPerfilesRapido()
    End Sub
    Private Sub AbrirControlPerfilesRapido()
        SesionUI.AbrirFormularioConPermiso("sisPerfiles", New PerfilesForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlPermisosClick(sender As Object, e As EventArgs)
        AbrirControlPermisosRapido()
    End Sub
    Private Sub AbrirControlPermisosRapido()
        ' The plain key permisos opens PermisosForm. This is the only use of that string in this
        ' file.
        SesionUI.AbrirFormularioConPermiso("permisos", New PermisosForm(), Me)
    End Sub
    Private Sub CapturarAccesoConfigPoliticaCajaClick(sender As Object, e As EventArgs)
        AbrirConfigPoliticaCajaRapido()
    End Sub
    Private Sub AbrirConfigPoliticaCajaRapido()
        SesionUI.AbrirFormularioConPermiso("sisPoliticaCaja", New PoliticaCajaForm(), Me)
    End Sub
    Private Sub CapturarAccesoBitacoraGeneralClick(sender As Object, e As EventArgs)
        AbrirBitacoraGeneralRapido()
    End Sub
    Private Sub AbrirBitacoraGeneralRapido()
        SesionUI.AbrirFormularioConPermiso("sisBitacoraGeneral", New BitacoraGeneralForm(), Me)
    End Sub
    Private Sub CapturarAccesoBitacoraSeguridadClick(sender As Object, e As EventArgs)
        AbrirBitacoraSeguridadRapido()
    End Sub
    Private Sub AbrirBitacoraSeguridadRapido()
        ' The security log entry opens AuditoriaCatalogosForm under sisAuditoriaCatalogos. The
        ' menu wording, the key and the form name do not share a common term.
        SesionUI.AbrirFormularioConPermiso("sisAuditoriaCatalogos", New AuditoriaCatalogosForm(), Me)
    End Sub
    Private Sub CapturarAccesoTerminalesClick(sender As Object, e As EventArgs)
        AbrirTerminalesRapido()
    End Sub
    Private Sub AbrirTerminalesRapido()
        ' TerminalesForm opens under sisModulos here and again in AbrirTerminalesOperacion.
        ' AbrirModulosSistemaLocal passes the same key for the modules catalog, so three methods
        ' depend on one string.
        SesionUI.AbrirFormularioConPermiso("sisModulos", New TerminalesForm(), Me)
    End Sub
    Private Sub CapturarAccesoAuditoriaHermanasClick(sender As Object, e As EventArgs)
        AbrirAuditoriaHermanasRapido()
    End Sub
    Private Sub AbrirAuditoriaHermanasRapido()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaHermanas", New AuditoriaArticulosHermanasForm(), Me)
    End Sub
    Private Sub CapturarAccesoAuditoriaExistenciasClick(sender As Object, e As EventArgs)
        AbrirAuditoriaExistenciasRapido()
    End Sub
    Private Sub AbrirAuditoriaExistenciasRapido()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaExistencias", New AuditoriaExistenciasForm(), Me)
    End Sub
    Private Sub CapturarAccesoAuditoriaEfectivoClick(sender As Object, e As EventArgs)
        AbrirAuditoriaEfectivoRapido()
    End Sub
    Private Sub AbrirAuditoriaEfectivoRapido()
        ' tesAuditoriaDinero is also passed by AbrirAuditoriaCarteraRapido for
        ' AuditoriaCarteraForm. Changing it here alone would make the cash audit and the portfolio
        ' audit use different keys.
        SesionUI.AbrirFormularioConPermiso("tesAuditoriaDinero", New AuditoriaDineroForm(), Me)
    End Sub
    Private Sub CapturarAccesoAuditoriaCarteraClick(sender As Object, e As EventArgs)
        AbrirAuditoriaCarteraRapido()
    End Sub
    Private Sub AbrirAuditoriaCarteraRapido()
        ' This call reuses the cash audit's key with a different form, so both audit screens go
        ' through SesionUI under tesAuditoriaDinero.
        SesionUI.AbrirFormularioConPermiso("tesAuditoriaDinero", New AuditoriaCarteraForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlCancelacionesClick(sender As Object, e As EventArgs)
        AbrirControlCancelacionesRapido()
    End Sub
    Private Sub AbrirControlCancelacionesRapido()
        ' The key and form here are identical to those in AbrirControlCancelacionesPOS further
        ' down. Both entry points produce the same screen, and any change must be made in both
        ' places to keep them aligned.
        SesionUI.AbrirFormularioConPermiso("posHistorialCancelaciones", New HistorialCancelacionesForm(), Me)
    End Sub
    Private Sub CapturarAccesoCancelacionCfdiClick(sender As Object, e As EventArgs)
        AbrirCancelacionCfdiRapido()
    End Sub
    Private Sub AbrirCancelacionCfdiRapido()
        ' The CFDI cancellation form opens under a fis-prefixed key. The POS cancellation history
        ' above uses posHistorialCancelaciones instead, so the two cancellation screens are keyed
        ' separately.
        SesionUI.AbrirFormularioConPermiso("fisConsultaCfdi", New CancelacionesCfdiForm(), Me)
    End Sub
    Private Sub CapturarAccesoProcesosEjecutadosClick(sender As Object, e As EventArgs)
        AbrirProcesosEjecutadosRapido()
    End Sub
    Private Sub AbrirProcesosEjecutadosRapido()
        SesionUI.AbrirFormularioConPermiso("sisProcesosEjecutados", New ProcesosEjecutadosForm(), Me)
    End Sub
    Private Sub CapturarAccesoAutorizacionesClick(sender As Object, e As EventArgs)
        AbrirAutorizacionesRapido()
    End Sub
    Private Sub AbrirAutorizacionesRapido()
        SesionUI.AbrirFormularioConPermiso("sisAutorizaciones", New AutorizacionesForm(), Me)
    End Sub
    Private Sub CapturarAccesoSolicitudesAutorizacionClick(sender As Object, e As EventArgs)
        AbrirSolicitudesAutorizacionRapido()
    End Sub
    Private Sub AbrirSolicitudesAutorizacionRapido()
        ' autorizaSupervisor is shared with AbrirGenerarClaveAutorizacionRapido. The request list
        ' and the key generator both open under this one string.
        SesionUI.AbrirFormularioConPermiso("autorizaSupervisor", New SolicitudesAutorizacionForm(), Me)
    End Sub
    Private Sub CapturarAccesoGenerarClaveAutorizacionClick(sender As Object, e As EventArgs)
        AbrirGenerarClaveAutorizacionRapido()
    End Sub
    Private Sub AbrirGenerarClaveAutorizacionRapido()
        ' This is the same key as the authorization requests screen, with a different form
        ' instance.
        SesionUI.AbrirFormularioConPermiso("autorizaSupervisor", New GenerarClaveAutorizacionForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlFoliosClick(sender As Object, e As EventArgs)
        AbrirControlFoliosRapido()
    End Sub
    Private Sub AbrirControlFoliosRapido()
        ' The folio catalog and the folio report below use separate keys, posFolios and
        ' posReporteFolios.
        SesionUI.AbrirFormularioConPermiso("posFolios", New CatalogoFoliosForm(), Me)
    End Sub
    Private Sub CapturarAccesoReporteFoliosClick(sender As Object, e As EventArgs)
        AbrirReporteFoliosRapido()
    End Sub
    Private Sub AbrirReporteFoliosRapido()
        SesionUI.AbrirFormularioConPermiso("posReporteFolios", New ReporteFoliosForm(), Me)
    End Sub
    Private Sub CapturarAccesoTiposDocumentoClick(sender As Object, e As EventArgs)
        AbrirTiposDocumentoRapido()
    End Sub
    Private Sub AbrirTiposDocumentoRapido()
        SesionUI.AbrirFormularioConPermiso("posTiposDocumento", New CatalogoTiposDocumentoForm(), Me)
    End Sub
    Private Sub CapturarAccesoMonedasClick(sender As Object, e As EventArgs)
        AbrirMonedasRapido()
    End Sub
    Private Sub AbrirMonedasRapido()
        ' The form comes from NuevoCatalogoMonedas rather than New. Whatever setup that method
        ' performs is finished before the instance reaches SesionUI. The tax and module catalogs
        ' follow the same pattern.
        SesionUI.AbrirFormularioConPermiso("posMonedas", NuevoCatalogoMonedas(), Me)
    End Sub
    Private Sub CapturarAccesoImpuestosClick(sender As Object, e As EventArgs)
        AbrirImpuestosRapido()
    End Sub
    Private Sub AbrirImpuestosRapido()
        ' NuevoCatalogoImpuestos is called before the SesionUI call begins, like the other
        ' factory-built catalogs.
        SesionUI.AbrirFormularioConPermiso("posImpuestos", NuevoCatalogoImpuestos(), Me)
    End Sub
    Private Sub CapturarAccesoVentasFacturarImpCondicionClick(sender As Object, e As EventArgs)
        ' This handler leads to the local scale configuration screen and does nothing else.
        AbrirConfiguracionBasculaLocal()
    End Sub
    Private Sub AbrirConfiguracionBasculaLocal()
        ' basculaConfig is shared by the local and the server scale forms.
        ' AbrirConfiguracionBasculaServidor passes the same key with BasculaServidorForm.
        SesionUI.AbrirFormularioConPermiso("basculaConfig", New BasculaConfigForm(), Me)
    End Sub
    Private Sub CapturarAccesoConfiguracionBasculaServidorClick(sender As Object, e As EventArgs)
        AbrirConfiguracionBasculaServidor()
    End Sub
    Private Sub AbrirConfiguracionBasculaServidor()
        ' This uses the same key as the local scale form, so both scale setups go through SesionUI
        ' under one string.
        SesionUI.AbrirFormularioConPermiso("basculaConfig", New BasculaServidorForm(), Me)
    End Sub
    Private Sub CapturarAccesoConfiguracionImpresoraClick(sender As Object, e As EventArgs)
        AbrirConfiguracionImpresora()
    End Sub
    Private Sub AbrirConfiguracionImpresora()
        SesionUI.AbrirFormularioConPermiso("impresoraConfig", New ImpresoraConfigForm(), Me)
    End Sub
    Private Sub CapturarAccesoConfigurarServidorClick(sender As Object, e As EventArgs)
        AbrirConfiguracionServidorRapida()
    End Sub
    Private Sub AbrirConfiguracionServidorRapida()
        ' The server connection screen uses its own key, conexionServidor, which no other call in
        ' this file passes.
        SesionUI.AbrirFormularioConPermiso("conexionServidor", New ConfiguracionServidorForm(), Me)
    End Sub
    Private Sub CapturarAccesoConfigurarTemaVisualClick(sender As Object, e As EventArgs)
        AbrirConfiguracionTemaVisual()
    End Sub
    Private Sub AbrirConfiguracionTemaVisual()
        SesionUI.AbrirFormularioConPermiso("temaVisualConfig", New AparienciaForm(), Me)
    End Sub
    Private Sub CapturarAccesoModulosDelSistemaClick(sender As Object, e As EventArgs)
        AbrirModulosSistemaLocal()
    End Sub
    Private Sub AbrirModulosSistemaLocal()
        ' The modules catalog is built by NuevoCatalogoModulos and shares sisModulos with both
        ' terminal entries above and below.
        SesionUI.AbrirFormularioConPermiso("sisModulos", NuevoCatalogoModulos(), Me)
    End Sub
    Private Sub CapturarAccesoTerminalesDeOperacionClick(sender As Object, e As EventArgs)
        AbrirTerminalesOperacion()
    End Sub
    Private Sub AbrirTerminalesOperacion()
        ' This duplicates AbrirTerminalesRapido: the key and form type are the same, so either
        ' method produces an equivalent screen.
        SesionUI.AbrirFormularioConPermiso("sisModulos", New TerminalesForm(), Me)
    End Sub
    Private Sub CapturarAccesoWhaEventosClick(sender As Object, e As EventArgs)
        AbrirWhaEventos()
    End Sub
    Private Sub AbrirWhaEventos()
        ' Each of the six WhatsApp screens passes its own wha-prefixed key. Unlike several groups
        ' above, none of them share a string.
        SesionUI.AbrirFormularioConPermiso("whaEventos", New WhatsAppEventosForm(), Me)
    End Sub
    Private Sub CapturarAccesoWhaConversacionesClick(sender As Object, e As EventArgs)
        AbrirWhaConversaciones()
    End Sub
    Private Sub AbrirWhaConversaciones()
        SesionUI.AbrirFormularioConPermiso("whaConversaciones", New WhatsAppConversacionesForm(), Me)
    End Sub
    Private Sub CapturarAccesoWhaBandejaClick(sender As Object, e As EventArgs)
        AbrirWhaBandeja()
    End Sub
    Private Sub AbrirWhaBandeja()
        SesionUI.AbrirFormularioConPermiso("whaBandeja", New WhatsAppBandejaForm(), Me)
    End Sub
    Private Sub CapturarAccesoWhaConsentimientoClick(sender As Object, e As EventArgs)
        AbrirWhaConsentimiento()
    End Sub
    Private Sub AbrirWhaConsentimiento()
        SesionUI.AbrirFormularioConPermiso("whaConsentimiento", New WhatsAppConsentimientoForm(), Me)
    End Sub
    Private Sub CapturarAccesoWhaPlantillasClick(sender As Object, e As EventArgs)
        AbrirWhaPlantillas()
    End Sub
    Private Sub AbrirWhaPlantillas()
        SesionUI.AbrirFormularioConPermiso("whaPlantillas", New WhatsAppPlantillasForm(), Me)
    End Sub
    Private Sub CapturarAccesoWhaConfigWhatsAppClick(sender As Object, e As EventArgs)
        AbrirWhaConfig()
    End Sub
    Private Sub AbrirWhaConfig()
        SesionUI.AbrirFormularioConPermiso("whaConfig", New WhatsAppConfigForm(), Me)
    End Sub
    Private Sub CapturarAccesoEjecutarVerificarEstadoBDClick(sender As Object, e As EventArgs)
        EjecutarVerificarEstadoBDRapido()
    End Sub
    Private Sub EjecutarVerificarEstadoBDRapido()
        ' EjecutarAccionBD receives the target as an AddressOf delegate. The database work runs
        ' only if and when EjecutarAccionBD invokes it, not at this line.
        EjecutarAccionBD(AddressOf EjecutarVerificarEstadoBD)
    End Sub
    Private Sub CapturarAccesoEjecutarActualizarEstructuraClick(sender As Object, e As EventArgs)
        EjecutarActualizarEstructuraRapido()
    End Sub
    Private Sub EjecutarActualizarEstructuraRapido()
        ' This is the same pattern as the state check: only the delegate differs, and
        ' EjecutarAccionBD supplies whatever happens around the call.
        EjecutarAccionBD(AddressOf EjecutarActualizarEstructura)
    End Sub
    Private Sub CapturarAccesoEjecutarAplicarMigracionesClick(sender As Object, e As EventArgs)
        AplicarMigracionesUI()
    End Sub
    Private Sub AplicarMigracionesUI()
        ' Migrations bypass both SesionUI and EjecutarAccionBD and show a modal dialog owned by
        ' this form. Using disposes the form once ShowDialog returns, because a form closed from
        ' ShowDialog is hidden, not disposed.
        Using frm As New MigracionesForm()
            frm.ShowDialog(Me)
        End Using
    End Sub
    Private Sub CapturarAccesoEjecutarCargarCatalogoBasicoContableClick(sender As Object, e As EventArgs)
        EjecutarCargarCatalogoContableBasicoRapido()
    End Sub
    Private Sub EjecutarCargarCatalogoContableBasicoRapido()
        EjecutarAccionBD(AddressOf EjecutarCargarCatalogoContableBasico)
    End Sub
    Private Sub CapturarAccesoEjecutarRespaldarBaseDatosClick(sender As Object, e As EventArgs)
        EjecutarRespaldarBaseDatosRapido()
    End Sub
    Private Sub EjecutarRespaldarBaseDatosRapido()
        ' A lambda is required because AddressOf cannot bind an argument. The False here and the
        ' True in the advanced variant below are the only difference between the two backup
        ' entries.
        EjecutarAccionBD(Sub() AdminSistemaUI.EjecutarRespaldoBD(False))
    End Sub
    Private Sub CapturarAccesoEjecutarRespaldarBDAvanzadoClick(sender As Object, e As EventArgs)
        EjecutarRespaldarBDAvanzadoRapido()
    End Sub
    Private Sub EjecutarRespaldarBDAvanzadoRapido()
        ' The advanced backup passes True to the same AdminSistemaUI.EjecutarRespaldoBD, wrapped
        ' so that EjecutarAccionBD still receives a parameterless delegate.
        EjecutarAccionBD(Sub() AdminSistemaUI.EjecutarRespaldoBD(True))
    End Sub
    Private Sub CapturarAccesoEjecutarRestaurarBaseDatosClick(sender As Object, e As EventArgs)
        EjecutarRestaurarBDRapido()
    End Sub
    Private Sub EjecutarRestaurarBDRapido()
        ' Restore, create and initialize all go through EjecutarAccionBD like the backups, so they
        ' share whatever handling it applies around the delegate.
        EjecutarAccionBD(AddressOf EjecutarRestaurarBD)
    End Sub
    Private Sub CapturarAccesoEjecutarCrearBaseDatosClick(sender As Object, e As EventArgs)
        EjecutarCrearBaseDatosRapido()
    End Sub
    Private Sub EjecutarCrearBaseDatosRapido()
        EjecutarAccionBD(AddressOf EjecutarCrearBaseDatos)
    End Sub
    Private Sub CapturarAccesoEjecutarInicializarSistemaClick(sender As Object, e As EventArgs)
        EjecutarInicializarSistemaRapido()
    End Sub
    Private Sub EjecutarInicializarSistemaRapido()
        ' Initialization is passed as a delegate like creation above. The order in which the two
        ' are run is decided by the user's clicks, not enforced here.
        EjecutarAccionBD(AddressOf EjecutarInicializarSistema)
    End Sub
    Private Sub CapturarAccesoPlantillasTicketClick(sender As Object, e As EventArgs)
        ' This handler only forwards, with no form construction or key in this method, so the key
        ' used for the ticket templates is set inside AbrirPlantillasTicket.
        AbrirPlantillasTicket()
    End Sub
    Private Sub CapturarAccesoDisenadorReportesClick(sender As Object, e As EventArgs)
        AbrirDisenadorReportes()
    End Sub
    Private Sub CapturarAccesoConsultaMovimientosCajaClick(sender As Object, e As EventArgs)
        AbrirConsultaMovimientosCaja()
    End Sub
    Private Sub CapturarAccesoListadoCortesCajaClick(sender As Object, e As EventArgs)
        AbrirListadoCortesCaja()
    End Sub
    Private Sub AbrirListadoCortesCaja()
        ' The cash cut listing opens under posCortesCaja, a key used only here.
        SesionUI.AbrirFormularioConPermiso("posCortesCaja", New CortesCajaForm(), Me)
    End Sub
    Private Sub CapturarAccesoTurnosAbiertosClick(sender As Object, e As EventArgs)
        AbrirTurnosAbiertos()
    End Sub
    Private Sub CapturarAccesoRevisionVentasContingenciaClick(sender As Object, e As EventArgs)
        AbrirRevisionVentasContingencia()
    End Sub
    Private Sub AbrirRevisionVentasContingencia()
        ' The contingency sales review has its own key, posRevisionContingencia, separate from the
        ' cancellation and returns screens.
        SesionUI.AbrirFormularioConPermiso("posRevisionContingencia", New RevisionContingenciaForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlSurtidoresClick(sender As Object, e As EventArgs)
        AbrirControlSurtidores()
    End Sub
    Private Sub AbrirControlSurtidores()
        SesionUI.AbrirFormularioConPermiso("posSurtidores", New SurtidoresForm(), Me)
    End Sub
    Private Sub CapturarAccesoConfigurarTurnosClick(sender As Object, e As EventArgs)
        AbrirConfigurarTurnos()
    End Sub
    Private Sub AbrirConfigurarTurnos()
        ' Shift configuration uses a tur prefix. The open shifts handler just above forwards to
        ' AbrirTurnosAbiertos instead of building a form itself.
        SesionUI.AbrirFormularioConPermiso("turConfigurar", New TurnosConfigForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlCandadosClick(sender As Object, e As EventArgs)
        AbrirControlCandados()
    End Sub
    Private Sub AbrirControlCandados()
        SesionUI.AbrirFormularioConPermiso("posCandados", New CandadosForm(), Me)
    End Sub
    Private Sub CapturarAccesoArqueosConsultaClick(sender As Object, e As EventArgs)
        AbrirArqueosConsulta()
    End Sub
    Private Sub CapturarAccesoCajaGeneralClick(sender As Object, e As EventArgs)
        AbrirCajaGeneral()
    End Sub
    Private Sub CapturarAccesoVentaCancelarClick(sender As Object, e As EventArgs)
        AbrirVentaCancelacion()
    End Sub
    Private Sub CapturarAccesoControlDevolucionesVentaClick(sender As Object, e As EventArgs)
        AbrirControlDevolucionesVenta()
    End Sub
    Private Sub AbrirControlDevolucionesVenta()
        ' GestorDevolucionesForm is the one form here built with a constructor argument, False.
        ' posDevoluciones is also passed by AbrirConsultaDevolucionesVenta, so returns management
        ' and returns lookup share one key.
        SesionUI.AbrirFormularioConPermiso("posDevoluciones", New GestorDevolucionesForm(False), Me)
    End Sub
    Private Sub CapturarAccesoConsultaDevolucionesVentaClick(sender As Object, e As EventArgs)
        AbrirConsultaDevolucionesVenta()
    End Sub
    Private Sub AbrirConsultaDevolucionesVenta()
        ' This uses the same key as the returns manager but a read-oriented form, so both returns
        ' screens go through SesionUI under posDevoluciones.
        SesionUI.AbrirFormularioConPermiso("posDevoluciones", New ConsultaDevolucionesVentaForm(), Me)
    End Sub
    Private Sub CapturarAccesoOrdenServicioPendientesClick(sender As Object, e As EventArgs)
        AbrirOrdenServicioPendientes()
    End Sub
    Private Sub AbrirOrdenServicioPendientes()
        ' The pending service orders screen maps to OrdenesSitioForm under posOrdenesSitio. The
        ' method name and the key do not share wording.
        SesionUI.AbrirFormularioConPermiso("posOrdenesSitio", New OrdenesSitioForm(), Me)
    End Sub
    Private Sub CapturarAccesoControlCancelacionesPOSClick(sender As Object, e As EventArgs)
        AbrirControlCancelacionesPOS()
    End Sub
    Private Sub AbrirControlCancelacionesPOS()
        ' This is identical to AbrirControlCancelacionesRapido in key and form type. Keep the two
        ' in step when changing either one.
        SesionUI.AbrirFormularioConPermiso("posHistorialCancelaciones", New HistorialCancelacionesForm(), Me)
    End Sub
    Private Sub CapturarAccesoPreciosSugeridosClick(sender As Object, e As EventArgs)
        ' Like the cash, ticket and sale cancellation handlers above, this last handler forwards
        ' to an Abrir method and builds nothing itself.
        AbrirPreciosSugeridos()
    End Sub
    End Class
