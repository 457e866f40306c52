' Turns main-window menu clicks into opened screens or database tasks. Each click handler does
' nothing but call a matching Abrir* or Iniciar* method, which can also be called directly. Most
' Abrir* methods build a new form and pass it to SesionUI.AbrirFormularioConPermiso, together with
' a permission key string and this form as owner; that call decides whether and how the form
' opens. Iniciar* methods instead hand a delegate to EjecutarAccionBD, which decides when the work
' runs. The migrations screen and the report designer are opened here directly, without any
' permission key.
Imports System.Text.Json
Imports Microsoft.Win32
Imports TELTAREL.Componentes.Onboarding

Partial Public Class PrincipalForm

    ''' <summary>
    ''' Opens the video recorders screen under key sisVideoGrabadores. A fresh GrabadoresVideoForm
    ''' is built on every call. VB evaluates arguments before the call, so the form's constructor
    ''' runs before SesionUI.AbrirFormularioConPermiso makes any permission decision. The same holds
    ''' for every Abrir* method below that passes a New form.
    ''' </summary>
    Private Sub AbrirGrabadoresVideo()
        SesionUI.AbrirFormularioConPermiso("sisVideoGrabadores", New GrabadoresVideoForm, Me)
    End Sub

    Private Sub SeguridadEmpresasHermanasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirEmpresasHermanas()
    End Sub

    ''' <summary>
    ''' The key string sisHermanas is the only link between this screen and its permission. Renaming
    ''' it here alone changes which permission is checked.
    ''' </summary>
    Private Sub AbrirEmpresasHermanas()
        SesionUI.AbrirFormularioConPermiso("sisHermanas", New EmpresasHermanasForm, Me)
    End Sub

    Private Sub SeguridadSucursalesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirSucursales()
    End Sub

    Private Sub AbrirSucursales()
        SesionUI.AbrirFormularioConPermiso("crudSucursales", New SucursalesForm, Me)
    End Sub

    Private Sub PosAlmacenesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAlmacenes()
    End Sub

    Private Sub AbrirAlmacenes()
        SesionUI.AbrirFormularioConPermiso("posAlmacenes", New AlmacenesForm, Me)
    End Sub

    Private Sub SeguridadUsuariosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirUsuarios()
    End Sub

    ''' <summary>
    ''' Uses the key frmUsuarios for the users screen, while most neighbouring screens use sis or
    ''' pos prefixes. Keys must be kept exactly as written.
    ''' </summary>
    Private Sub AbrirUsuarios()
        SesionUI.AbrirFormularioConPermiso("frmUsuarios", New UsuariosForm, Me)
    End Sub

    Private Sub SeguridadPerfilesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirPerfiles()
    End Sub

    Private Sub AbrirPerfiles()
        SesionUI.AbrirFormularioConPermiso("sisPerfiles", New PerfilesForm, Me)
    End Sub

    Private Sub SeguridadPermisosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirPermisos()
    End Sub

    Private Sub AbrirPermisos()
        SesionUI.AbrirFormularioConPermiso("permisos", New PermisosForm, Me)
    End Sub

    Private Sub ConfiguracionDeCajaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirPoliticaCaja()
    End Sub

    Private Sub AbrirPoliticaCaja()
        SesionUI.AbrirFormularioConPermiso("sisPoliticaCaja", New PoliticaCajaForm, Me)
    End Sub

    ''' <summary>
    ''' The Secuencias menu item opens the general log screen, BitacoraGeneralForm, under key
    ''' sisBitacoraGeneral.
    ''' </summary>
    Private Sub SecuenciasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirBitacoraGeneral()
    End Sub

    Private Sub AbrirBitacoraGeneral()
        SesionUI.AbrirFormularioConPermiso("sisBitacoraGeneral", New BitacoraGeneralForm(), Me)
    End Sub

    Private Sub AuditoriasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAuditoriaCatalogos()
    End Sub

    Private Sub AbrirAuditoriaCatalogos()
        SesionUI.AbrirFormularioConPermiso("sisAuditoriaCatalogos", New AuditoriaCatalogosForm, Me)
    End Sub

    Private Sub SeguridadTerminalesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirTerminales()
    End Sub

    ''' <summary>
    ''' Guarded by the sisModulos key, which also guards AbrirCatalogoModulos and
    ''' AbrirTerminalesSeguridad. One permission therefore controls all three screens.
    ''' </summary>
    Private Sub AbrirTerminales()
        SesionUI.AbrirFormularioConPermiso("sisModulos", New TerminalesForm, Me)
    End Sub

    Private Sub AuditoriaDeArticulosAHermanasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAuditoriaArticulosHermanas()
    End Sub

    Private Sub AbrirAuditoriaArticulosHermanas()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaHermanas", New AuditoriaArticulosHermanasForm, Me)
    End Sub

    Private Sub AuditoriaDeExistenciasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAuditoriaExistencias()
    End Sub

    Private Sub AbrirAuditoriaExistencias()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaExistencias", New AuditoriaExistenciasForm, Me)
    End Sub

    Private Sub AuditoriaDeInventarioDeDineroToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAuditoriaDinero()
    End Sub

    Private Sub AbrirAuditoriaDinero()
        SesionUI.AbrirFormularioConPermiso("tesAuditoriaDinero", New AuditoriaDineroForm, Me)
    End Sub

    Private Sub AuditoriaDeCarteraToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAuditoriaCartera()
    End Sub

    ''' <summary>
    ''' Shares the tesAuditoriaDinero key with AbrirAuditoriaDinero. Whoever may open the
    ''' money-inventory audit may also open the portfolio audit; changing only one of the two keys
    ''' would separate them.
    ''' </summary>
    Private Sub AbrirAuditoriaCartera()
        SesionUI.AbrirFormularioConPermiso("tesAuditoriaDinero", New AuditoriaCarteraForm, Me)
    End Sub

    Private Sub HistorialDeCancelacionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirHistorialCancelaciones()
    End Sub

    Private Sub AbrirHistorialCancelaciones()
        SesionUI.AbrirFormularioConPermiso("posHistorialCancelaciones", New HistorialCancelacionesForm, Me)
    End Sub

    Private Sub ProcesosEjecutadosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirProcesosEjecutados()
    End Sub

    Private Sub AbrirProcesosEjecutados()
        SesionUI.AbrirFormularioConPermiso("sisProcesosEjecutados", New ProcesosEjecutadosForm, Me)
    End Sub

    Private Sub AutorizacionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAutorizaciones()
    End Sub

    Private Sub AbrirAutorizaciones()
        SesionUI.AbrirFormularioConPermiso("sisAutorizaciones", New AutorizacionesForm, Me)
    End Sub

    Private Sub SolicitudesDeAutorizacionSupervisorToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirSolicitudesAutorizacion()
    End Sub

    ''' <summary>
    ''' Uses the autorizaSupervisor key, which AbrirGenerarClaveAutorizacion also uses. Requesting
    ''' supervisor authorizations and generating supervisor keys are therefore granted together.
    ''' </summary>
    Private Sub AbrirSolicitudesAutorizacion()
        SesionUI.AbrirFormularioConPermiso("autorizaSupervisor", New SolicitudesAutorizacionForm, Me)
    End Sub

    Private Sub GeneracionDeClavesSupervisorToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirGenerarClaveAutorizacion()
    End Sub

    ''' <summary>
    ''' Same autorizaSupervisor key as AbrirSolicitudesAutorizacion. Only the form passed differs.
    ''' </summary>
    Private Sub AbrirGenerarClaveAutorizacion()
        SesionUI.AbrirFormularioConPermiso("autorizaSupervisor", New GenerarClaveAutorizacionForm, Me)
    End Sub

    Private Sub VentasFoliosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCatalogoFolios()
    End Sub

    Private Sub AbrirCatalogoFolios()
        SesionUI.AbrirFormularioConPermiso("posFolios", New CatalogoFoliosForm, Me)
    End Sub

    Private Sub VentasReporteFoliosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirReporteFolios()
    End Sub

    Private Sub AbrirReporteFolios()
        SesionUI.AbrirFormularioConPermiso("posReporteFolios", New ReporteFoliosForm, Me)
    End Sub

    Private Sub TiposDeDocumentosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCatalogoTiposDocumento()
    End Sub

    Private Sub AbrirCatalogoTiposDocumento()
        SesionUI.AbrirFormularioConPermiso("posTiposDocumento", New CatalogoTiposDocumentoForm, Me)
    End Sub

    Private Sub MonedasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCatalogoMonedas()
    End Sub

    ''' <summary>
    ''' The form comes from NuevoCatalogoMonedas rather than a New expression. Whatever setup that
    ''' factory applies happens before the permission call, just as with a constructor.
    ''' </summary>
    Private Sub AbrirCatalogoMonedas()
        SesionUI.AbrirFormularioConPermiso("posMonedas", NuevoCatalogoMonedas(), Me)
    End Sub

    Private Sub PosImpuestosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCatalogoImpuestos()
    End Sub

    ''' <summary>
    ''' Built by NuevoCatalogoImpuestos in the same way as the currencies catalog, under key
    ''' posImpuestos.
    ''' </summary>
    Private Sub AbrirCatalogoImpuestos()
        SesionUI.AbrirFormularioConPermiso("posImpuestos", NuevoCatalogoImpuestos(), Me)
    End Sub

    Private Sub ConfiguracionDeBFBascula2ToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirBasculaConfig()
    End Sub
    ''' <summary>
    ''' Shares the basculaConfig key with AbrirBasculaServidor. One permission covers both the scale
    ''' settings screen and the scale server screen.
    ''' </summary>
    Private Sub AbrirBasculaConfig()
        SesionUI.AbrirFormularioConPermiso("basculaConfig", New BasculaConfigForm, Me)
    End Sub

    Private Sub ConfiguracionDeBFBasculaServidorToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirBasculaServidor()
    End Sub
    ''' <summary>
    ''' Same basculaConfig key as AbrirBasculaConfig, but passes a BasculaServidorForm instead.
    ''' </summary>
    Private Sub AbrirBasculaServidor()
        SesionUI.AbrirFormularioConPermiso("basculaConfig", New BasculaServidorForm, Me)
    End Sub

    Private Sub ConfiguracionDeImpresoraToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirImpresoraConfig()
    End Sub

    Private Sub AbrirImpresoraConfig()
        SesionUI.AbrirFormularioConPermiso("impresoraConfig", New ImpresoraConfigForm, Me)
    End Sub

    Private Sub ConexionAServidorToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirConfiguracionServidor()
    End Sub

    Private Sub AbrirConfiguracionServidor()
        SesionUI.AbrirFormularioConPermiso("conexionServidor", New ConfiguracionServidorForm, Me)
    End Sub

    Private Sub AparienciaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirApariencia()
    End Sub

    Private Sub AbrirApariencia()
        SesionUI.AbrirFormularioConPermiso("temaVisualConfig", New AparienciaForm, Me)
    End Sub

    Private Sub DefinirCategoriasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCatalogoModulos()
    End Sub

    ''' <summary>
    ''' The modules catalog comes from NuevoCatalogoModulos and is guarded by sisModulos, the same
    ''' key used for the terminals screens.
    ''' </summary>
    Private Sub AbrirCatalogoModulos()
        SesionUI.AbrirFormularioConPermiso("sisModulos", NuevoCatalogoModulos(), Me)
    End Sub

    Private Sub SeguridadTerminales1ToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirTerminalesSeguridad()
    End Sub

    ''' <summary>
    ''' Identical to AbrirTerminales: same key, same form type. Two menu items therefore lead to the
    ''' same screen.
    ''' </summary>
    Private Sub AbrirTerminalesSeguridad()
        SesionUI.AbrirFormularioConPermiso("sisModulos", New TerminalesForm, Me)
    End Sub

    Private Sub WAEventosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirWhatsAppEventos()
    End Sub

    ''' <summary>
    ''' The WhatsApp screens below each use their own wha-prefixed key, so each can be granted
    ''' separately.
    ''' </summary>
    Private Sub AbrirWhatsAppEventos()
        SesionUI.AbrirFormularioConPermiso("whaEventos", New WhatsAppEventosForm, Me)
    End Sub

    Private Sub ConversacionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirWhatsAppConversaciones()
    End Sub

    Private Sub AbrirWhatsAppConversaciones()
        SesionUI.AbrirFormularioConPermiso("whaConversaciones", New WhatsAppConversacionesForm, Me)
    End Sub

    Private Sub BandejaDeMensajesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirWhatsAppBandeja()
    End Sub

    Private Sub AbrirWhatsAppBandeja()
        SesionUI.AbrirFormularioConPermiso("whaBandeja", New WhatsAppBandejaForm, Me)
    End Sub

    Private Sub WAConsentimientoDeCuentasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirWhatsAppConsentimiento()
    End Sub

    Private Sub AbrirWhatsAppConsentimiento()
        SesionUI.AbrirFormularioConPermiso("whaConsentimiento", New WhatsAppConsentimientoForm, Me)
    End Sub

    Private Sub WAPlantillasDeMensajesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirWhatsAppPlantillas()
    End Sub

    Private Sub AbrirWhatsAppPlantillas()
        SesionUI.AbrirFormularioConPermiso("whaPlantillas", New WhatsAppPlantillasForm, Me)
    End Sub

    Private Sub WAConfiguracionToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirWhatsAppConfig()
    End Sub

    Private Sub AbrirWhatsAppConfig()
        SesionUI.AbrirFormularioConPermiso("whaConfig", New WhatsAppConfigForm, Me)
    End Sub

    Private Sub VerificarEstadoBaseDeDatosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarVerificarEstadoBD()
    End Sub

    ''' <summary>
    ''' Passes EjecutarVerificarEstadoBD as a delegate without running it. EjecutarAccionBD receives
    ''' the method and controls when, and whether, it executes.
    ''' </summary>
    Private Sub IniciarVerificarEstadoBD()
        EjecutarAccionBD(AddressOf EjecutarVerificarEstadoBD)
    End Sub

    Private Sub ActualizarEstructuraToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarActualizarEstructura()
    End Sub

    ''' <summary>
    ''' Same pattern as the state check: the structure update runs only through EjecutarAccionBD.
    ''' </summary>
    Private Sub IniciarActualizarEstructura()
        EjecutarAccionBD(AddressOf EjecutarActualizarEstructura)
    End Sub

    Private Sub AdministrarMigracionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirMigraciones()
    End Sub

    ''' <summary>
    ''' Shown modally with this form as owner, so the main window is blocked until the dialog
    ''' closes. The Using block disposes the form once ShowDialog returns. No permission key is
    ''' checked here.
    ''' </summary>
    Private Sub AbrirMigraciones()
        Using formularioMigraciones = New MigracionesForm()
            formularioMigraciones.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CargarCOATERAToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarCargarCatalogoContableBasico()
    End Sub

    ''' <summary>
    ''' The CargarCOATERA menu item leads here. EjecutarCargarCatalogoContableBasico runs through
    ''' EjecutarAccionBD like the other database actions.
    ''' </summary>
    Private Sub IniciarCargarCatalogoContableBasico()
        EjecutarAccionBD(AddressOf EjecutarCargarCatalogoContableBasico)
    End Sub

    Private Sub HacerRespaldoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarHacerRespaldo()
    End Sub

    ''' <summary>
    ''' A lambda is needed because EjecutarRespaldoBD takes an argument and AddressOf cannot supply
    ''' one. Here False is passed, and IniciarRestaurarRespaldo passes True. The two menu items
    ''' differ only in that flag.
    ''' </summary>
    Private Sub IniciarHacerRespaldo()
        EjecutarAccionBD(Sub() AdminSistemaUI.EjecutarRespaldoBD(False))
    End Sub

    Private Sub RestaurarRespaldoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarRestaurarRespaldo()
    End Sub

    ''' <summary>
    ''' Same call as IniciarHacerRespaldo but with True. Swapping the two literals would swap what
    ''' the two menu items do.
    ''' </summary>
    Private Sub IniciarRestaurarRespaldo()
        EjecutarAccionBD(Sub() AdminSistemaUI.EjecutarRespaldoBD(True))
    End Sub

    Private Sub RestaurarBDToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarRestaurarBD()
    End Sub

    ''' <summary>
    ''' A separate path from IniciarRestaurarRespaldo. It delegates to EjecutarRestaurarBD instead
    ''' of AdminSistemaUI.EjecutarRespaldoBD.
    ''' </summary>
    Private Sub IniciarRestaurarBD()
        EjecutarAccionBD(AddressOf EjecutarRestaurarBD)
    End Sub

    Private Sub CrearBaseDeDatosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarCrearBaseDatos()
    End Sub

    Private Sub IniciarCrearBaseDatos()
        EjecutarAccionBD(AddressOf EjecutarCrearBaseDatos)
    End Sub

    ''' <summary>
    ''' The BorrarDatos menu item runs EjecutarInicializarSistema through EjecutarAccionBD.
    ''' </summary>
    Private Sub BorrarDatosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        IniciarInicializarSistema()
    End Sub

    Private Sub IniciarInicializarSistema()
        EjecutarAccionBD(AddressOf EjecutarInicializarSistema)
    End Sub

    Private Sub TicketsDePlantillasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirPlantillasTicket()
    End Sub

    Private Sub AbrirPlantillasTicket()
        SesionUI.AbrirFormularioConPermiso("sisPlantillasTicket", New PlantillaTicketForm, Me)
    End Sub

    Private Sub DisenadorDeReportesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirDisenadorReportes()
    End Sub

    ''' <summary>
    ''' Opened without SesionUI.AbrirFormularioConPermiso, so no permission key applies. Each call
    ''' creates another designer instance.
    ''' </summary>
    Private Sub AbrirDisenadorReportes()
        Dim formularioReportes = New DisenadorReportesForm()
        ' Makes the designer an MDI child of this window. Windows Forms raises an exception if the
        ' parent is not an MDI container. The form is shown non-modally and is not disposed here;
        ' closing it disposes it.
        formularioReportes.MdiParent = Me
        formularioReportes.Show()
    End Sub

    Private Sub MovimientosCajaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirConsultaMovimientosCaja()
    End Sub

    Private Sub AbrirConsultaMovimientosCaja()
        SesionUI.AbrirFormularioConPermiso("posCajaMovimientosConsulta", New ConsultaMovimientosCajaForm, Me)
    End Sub

    Private Sub CorteDeCajaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCortesCaja()
    End Sub

    Private Sub AbrirCortesCaja()
        SesionUI.AbrirFormularioConPermiso("posCortesCaja", New CortesCajaForm, Me)
    End Sub

    Private Sub VerTurnosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirTurnosAbiertos()
    End Sub

    Private Sub AbrirTurnosAbiertos()
        SesionUI.AbrirFormularioConPermiso("posTurnosAbiertos", New TurnosAbiertosForm, Me)
    End Sub

    Private Sub RevisionDeContingenciasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirRevisionContingencia()
    End Sub

    Private Sub AbrirRevisionContingencia()
        SesionUI.AbrirFormularioConPermiso("posRevisionContingencia", New RevisionContingenciaForm, Me)
    End Sub

    Private Sub SurtidoresToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirSurtidores()
    End Sub

    Private Sub AbrirSurtidores()
        SesionUI.AbrirFormularioConPermiso("posSurtidores", New SurtidoresForm, Me)
    End Sub

    Private Sub CandadosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCandados()
    End Sub

    Private Sub AbrirCandados()
        SesionUI.AbrirFormularioConPermiso("posCandados", New CandadosForm, Me)
    End Sub

    Private Sub ConsultasDeArqueosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirArqueosConsulta()
    End Sub

    Private Sub AbrirArqueosConsulta()
        SesionUI.AbrirFormularioConPermiso("posArqueosConsulta", New ArqueosConsultaForm, Me)
    End Sub

    ''' <summary>
    ''' The Ciudades menu item opens CajaGeneralForm under key posCajaGeneral.
    ''' </summary>
    Private Sub CiudadesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCajaGeneral()
    End Sub

    Private Sub AbrirCajaGeneral()
        SesionUI.AbrirFormularioConPermiso("posCajaGeneral", New CajaGeneralForm, Me)
    End Sub

    ''' <summary>
    ''' The VentaPOS menu item opens the sale cancellation screen under key posVentaCancelar.
    ''' </summary>
    Private Sub VentaPOSToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirVentaCancelacion()
    End Sub

    Private Sub AbrirVentaCancelacion()
        SesionUI.AbrirFormularioConPermiso("posVentaCancelar", New VentaCancelacionForm, Me)
    End Sub

    Private Sub ConfiguracionDeDevolucionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirGestorDevoluciones()
    End Sub

    ''' <summary>
    ''' GestorDevolucionesForm receives False in its constructor, and this menu path always passes
    ''' that value.
    ''' </summary>
    Private Sub AbrirGestorDevoluciones()
        SesionUI.AbrirFormularioConPermiso("posDevoluciones", New GestorDevolucionesForm(False), Me)
    End Sub

    Private Sub CatalogoDeCancelacionesToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        AbrirCatalogoCancelaciones()
    End Sub

    ''' <summary>
    ''' Same key and form type as AbrirHistorialCancelaciones. The cancellations catalog menu item
    ''' and the cancellation history item therefore open the same screen.
    ''' </summary>
    Private Sub AbrirCatalogoCancelaciones()
        SesionUI.AbrirFormularioConPermiso("posHistorialCancelaciones", New HistorialCancelacionesForm, Me)
    End Sub

    Private Sub VisualizadorDeVentasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirGestorDocumentos()
    End Sub

    Private Sub AbrirGestorDocumentos()
        SesionUI.AbrirFormularioConPermiso("posGestorDocumentos", New GestorDocumentosForm, Me)
    End Sub

    Private Sub DefinirCajasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCajas()
    End Sub

    Private Sub AbrirCajas()
        SesionUI.AbrirFormularioConPermiso("posCajas", New CajasForm, Me)
    End Sub

    Private Sub PosAcomodarMatrizToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirAcomodarMatriz()
    End Sub
    Private Sub AbrirAcomodarMatriz()
        SesionUI.AbrirFormularioConPermiso("posAcomodarMatriz", New AcomodarMatrizForm, Me)
    End Sub

    Private Sub FormasDePagoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirCatalogoFormasPago()
    End Sub

    Private Sub AbrirCatalogoFormasPago()
        SesionUI.AbrirFormularioConPermiso("posFormasPago", NuevoCatalogoFormasPago(), Me)
    End Sub

    Private Sub PromocionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirPromociones()
    End Sub

    Private Sub AbrirPromociones()
        SesionUI.AbrirFormularioConPermiso("posPromociones", New PromocionesForm, Me)
    End Sub

    Private Sub ConceptosDeGastoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirConceptosGasto()
    End Sub
    Private Sub AbrirConceptosGasto()
        SesionUI.AbrirFormularioConPermiso("gtoConceptos", New ConceptosGastoForm, Me)
    End Sub

    Private Sub FamiliasDeCompraToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirFamiliasGasto()
    End Sub

    Private Sub AbrirFamiliasGasto()
        SesionUI.AbrirFormularioConPermiso("gtoFamilias", New FamiliasGastoForm, Me)
    End Sub

    ''' <summary>
    ''' A second existences-audit menu item. Its target, AbrirAuditoriaExistenciasInventario, uses
    ''' the same key and form as AbrirAuditoriaExistencias.
    ''' </summary>
    Private Sub AuditoriaDeExistenciasToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        AbrirAuditoriaExistenciasInventario()
    End Sub

    ''' <summary>
    ''' Duplicates AbrirAuditoriaExistencias exactly: key invAuditoriaExistencias, a new
    ''' AuditoriaExistenciasForm, this form as owner.
    ''' </summary>
    Private Sub AbrirAuditoriaExistenciasInventario()
        SesionUI.AbrirFormularioConPermiso("invAuditoriaExistencias", New AuditoriaExistenciasForm, Me)
    End Sub

    ''' <summary>
    ''' The ActualizarFamiliasTelara menu item opens the family tax update screen under key
    ''' invProcImpuestosFamilia.
    ''' </summary>
    Private Sub ActualizarFamiliasTelaraToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirActualizarImpuestosFamilia()
    End Sub

    Private Sub AbrirActualizarImpuestosFamilia()
        SesionUI.AbrirFormularioConPermiso("invProcImpuestosFamilia", New ActualizarImpuestosFamiliaForm, Me)
    End Sub

    Private Sub GenerarNombresCortosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirGenerarNombresCortos()
    End Sub

    ''' <summary>
    ''' Opens the short-name generation process under key invProcNombresCortos, following the same
    ''' pattern as the other inventory processes.
    ''' </summary>
    Private Sub AbrirGenerarNombresCortos()
        SesionUI.AbrirFormularioConPermiso("invProcNombresCortos", New GenerarNombresCortosForm, Me)
    End Sub

    ''' <summary>
    ''' Calls AbrirTrasladoHistorialesFolios, following the same pattern as every other handler in
    ''' this class.
    ''' </summary>
    Private Sub TrasladoDeHistorialesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AbrirTrasladoHistorialesFolios()
    End Sub

End Class
