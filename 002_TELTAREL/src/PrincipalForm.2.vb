' Builds the main MDI window of the application. The constructor runs in a fixed order. It resets
' MenuCatalogo, builds each top-level group with Item calls that pair a caption with a permission
' key and an action, and records licence requirements, submenus and aliases with MenuCatalogo. It
' then hangs the defined reports on their groups and keeps a group only if its category is
' available and it still has real items. The surviving groups go into the menu strip behind a
' navigation button, followed by the access bar, the status bar and the Load, Shown and FormClosed
' handlers. The fields hold the strips, status labels, timers and de-duplication sets the form
' keeps for its whole life.
Imports System.ComponentModel
Imports TELTAREL.Catalogos
Imports TELTAREL.Configuracion
Imports TELTAREL.Offline

Partial Public Class PrincipalForm
    Inherits Form

    ' Barra de menús y la tira de accesos directos (botones) bajo ella.
    Private ReadOnly menu As New MenuStrip()
    ''' <summary>
    ''' Separate from menu: menu holds the drop-down groups, and barraAccesos holds the shortcut
    ''' buttons filled by ConstruirBarraAccesos. It is added to Controls before menu, which places
    ''' it under the menu bar once both dock to the top.
    ''' </summary>
    Private ReadOnly barraAccesos As New ToolStrip()
    ' Selector de escritorios (sesiones de trabajo) en la barra de acceso rápido.
    Private ReadOnly selectorEscritorio As New ToolStripDropDownButton()
    Private escritorioActual As String = ""
    ' Botón WhatsApp de la barra de acceso rápido (conversaciones en vivo) y su aviso.
    Private ReadOnly botonWhatsApp As New ToolStripButton() With {
        .Text = "WhatsApp", .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
        .TextImageRelation = TextImageRelation.ImageAboveText, .ForeColor = Color.White,
        .AutoSize = True, .ToolTipText = "Conversaciones de WhatsApp"}
    ''' <summary>
    ''' Declared WithEvents so its events can be handled with Handles clauses on the form. It starts
    ''' with Visible set to False, so nothing shows in the notification area until some code turns
    ''' it on.
    ''' </summary>
    Private WithEvents avisoWhatsApp As New NotifyIcon() With {.Visible = False}
    ''' <summary>
    ''' The interval is in milliseconds, so 15000 gives one tick every 15 seconds. Like the notice
    ''' icon it is WithEvents, so its Tick can be bound with a Handles clause.
    ''' </summary>
    Private WithEvents relojWhatsApp As New Timer() With {.Interval = 15000}
    ''' <summary>
    ''' Starts at -1, below any possible count of waiting items. Because of this, the first count
    ''' read differs from the initial value, even when that count is zero.
    ''' </summary>
    Private pendientesWhatsApp As Integer = -1
    ' Barra de estado inferior: datos de la sesión (usuario, empresa, licencia, respaldo).
    Private ReadOnly barraEstado As New StatusStrip()
    Private ReadOnly lblVersion As New ToolStripStatusLabel()
    ''' <summary>
    ''' Spring makes this label take whatever width the StatusStrip has left after the other labels,
    ''' so it grows and shrinks with the window. MiddleLeft keeps its text at the left end of that
    ''' stretch.
    ''' </summary>
    Private ReadOnly lblUsuarioEstado As New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly lblLicencia As New ToolStripStatusLabel()
    Private ReadOnly lblRespaldo As New ToolStripStatusLabel()
    Private ReadOnly lblEmpresaEstado As New ToolStripStatusLabel()
    Private ReadOnly lblInstalacion As New ToolStripStatusLabel()
    ' Renglón de la barra de estado que avisa cuando no hay conexión con el servidor central.
    Private ReadOnly lblSinServidor As ToolStripStatusLabel = AvisoSinServidor.NuevoRenglon()
    ' Reloj de "Dinero por recibir": re-consulta los pendientes cada minuto.
    Private ReadOnly relojDineroPorRecibir As New Timer()
    ' Ids de los documentos por recibir de los que ya se avisó (para no repetir aviso).
    Private ReadOnly enviosAvisados As New HashSet(Of Long)()
    ' Claves de los reportes que ya se colgaron en algún menú (sin distinguir mayúsculas).
    Private ReadOnly _reportesYaEnMenu As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' Form principal del sistema. Crea la barra de menús, el acceso rápido y se
    ' encarga del respaldo automático al cerrar.
    '
    ' El contenido del menú se llena más abajo, comunicando a cada módulo.
    Public Sub New()

        ' The window title. The next two statements open the form maximized and turn it into an
        ' MDI container, so forms opened from the menu can live inside its client area.
        Text = "Sistema TELTAREL"
        WindowState = FormWindowState.Maximized
        ' As an MDI host, the client area is what remains once the menu, the access bar and the
        ' status bar have docked to the edges. MainMenuStrip is assigned further down once the
        ' menu strip is filled.
        IsMdiContainer = True

        ' Reconstruye el menú en cada apertura del form principal, para que un
        ' inicio de sesión nuevo no vea ítems prestados de la sesión anterior.
        MenuCatalogo.Reiniciar()
        ' No filtra por permiso (aun no se crean los perfiles) pero oculta
        ' Réplica de las BDs que no tienen MULTISITIO activado.
        ' — RÉPLICA (Avance 13b) —
        Dim menuReplica As New ToolStripMenuItem("Réplica")
        ' Both replication permission keys get the MULTISITIO requirement before any Réplica entry
        ' is built. Each of the eight entries below uses one of these two keys, so every entry in
        ' the group carries a key registered here.
        MenuCatalogo.RegistrarLicenciaPermiso("sisSitiosSincronizacion", {"MULTISITIO"})
        MenuCatalogo.RegistrarLicenciaPermiso("sisEstadoSincronizacion", {"MULTISITIO"})
        ' Item takes the parent group, the caption, the permission key, the action and a last text
        ' argument. Here the action is a lambda and the last argument is empty, as it is for most
        ' entries in this constructor.
        Item(menuReplica, "Tablero de réplica", "sisEstadoSincronizacion", Sub() MostrarTableroReplica(), "")
        Item(menuReplica, "Nuevo sitio", "sisSitiosSincronizacion", Sub() NuevoSitioReplica(), "")
        Item(menuReplica, "Conectar a un central", "sisSitiosSincronizacion", Sub() ConectarACentral(), "")
        Item(menuReplica, "Qué sube al momento", "sisSitiosSincronizacion", Sub() QueSubeAlMomento(), "")
        Item(menuReplica, "Existencias del grupo", "sisSitiosSincronizacion", Sub() MostrarExistenciasGrupo(), "")
        Item(menuReplica, "Órdenes a los sitios", "sisEstadoSincronizacion", Sub() AgendaComandosReplica(), "")
        Item(menuReplica, "Cuarentena", "sisEstadoSincronizacion", Sub() VerCuarentenaReplica(), "")
        Item(menuReplica, "Bitácora de réplica", "sisEstadoSincronizacion", Sub() VerLogReplica(), "")

        ' — GRUPO: SISTEMA (Avance 5) —
        Dim menuSistema As New ToolStripMenuItem("Sistema")
        ' Sistema mixes panels, security, document catalogs, devices and appearance. Separators
        ' split these blocks, and the group is cleaned once after the optional WhatsApp and
        ' database parts are attached.
        Item(menuSistema, "Panel", "sisTablero", Sub() AbrirTableroSistema(), "")
        Item(menuSistema, "Llaves de automatización (API)", "sisApiTokens", Sub() AbrirTokensApi(), "")
        Item(menuSistema, "Datos de la empresa", "configuracionEmpresa", Sub() ConfiguracionEmpresa(), "")
        Item(menuSistema, "Correo de salida", "sisCorreoSalida", Sub() AbrirCorreoSalida(), "")
        Item(menuSistema, "Casillas iniciales", "sisCasillasIniciales", Sub() CasillasIniciales(), "")
        Item(menuSistema, "Formatos impresos", "sisFormatosImpresos", Sub() AbrirFormatosImpresosRapido(), "")
        Item(menuSistema, "Soporte remoto", "sisSoporteRemoto", Sub() AbrirSoporteRemotoRapido(), "")
        Item(menuSistema, "Empresas", "posEmpresas", Sub() AbrirEmpresasRapido(), "")
        Item(menuSistema, "Enlaces entre empresas", "sisEnlacesEmpresa", Sub() AbrirEnlacesEmpresaRapido(), "")
        Item(menuSistema, "Pendientes de enlace", "sisEnlacesPendientes", Sub() AbrirEnlacesPendientesRapido(), "")
        Item(menuSistema, "Movimientos con empresas del grupo", "hermanasMovimientos", Sub() AbrirHermanasMovimientosRapido(), "")
        ' The video recorder entry is only built when VideoPos reports the module available.
        ' Otherwise no item with the sisVideoGrabadores key is created at all.
        If VideoPos.ModuloDisponible() Then
            Item(menuSistema, "Grabadores de video (cámaras por caja)", "sisVideoGrabadores", Sub() AbrirGrabadoresVideo(), "")
        End If
        Item(menuSistema, "Empresas hermanas", "sisHermanas", Sub() AbrirEmpresasHermanas(), "")
        Item(menuSistema, "Sucursales", "crudSucursales", Sub() AbrirSucursales(), "")
        ' Almacenes: no es mantenimiento generico sino de multialmacen; sin la
        ' licencia queda una sola bodega (la del sistema) sin tocar.
        MenuCatalogo.RegistrarLicenciaPermiso("posAlmacenes", {"MULTIALMACEN"})
        ' The MULTIALMACEN requirement for posAlmacenes is registered just before this Item call
        ' with the same key. That registration is therefore already in MenuCatalogo when the entry
        ' is created.
        Item(menuSistema, "Almacenes", "posAlmacenes", Sub() AbrirAlmacenes(), "")
        ' Separators are added unconditionally between blocks. LimpiarSeparadoresSobrantes runs on
        ' the finished drop-down list only after the last conditional part of Sistema has been
        ' added.
        Separador(menuSistema)
        ' Users, profiles, permissions and cash policy form the access-control block. Each entry
        ' has its own key, so granting one of them does not show the others.
        Item(menuSistema, "Usuarios", "frmUsuarios", Sub() AbrirUsuarios(), "")
        Item(menuSistema, "Perfiles de usuario", "sisPerfiles", Sub() AbrirPerfiles(), "")
        Item(menuSistema, "Permisos", "permisos", Sub() AbrirPermisos(), "")
        Item(menuSistema, "Política de caja y nómina", "sisPoliticaCaja", Sub() AbrirPoliticaCaja(), "")
        ' Las herramientas de auditoría y bitácora se agrupan en su submenú.
        Dim menuAuditoria As New ToolStripMenuItem("Auditoría")
        ' Several audit entries reuse keys from other groups. invAuditoriaExistencias also gates
        ' the stock audit under Punto de venta > Procesos, and tesAuditoriaDinero gates the
        ' money-engine audit here, the portfolio audit just below, and the same audit under
        ' Tesorería.
        Item(menuAuditoria, "Bitácora general del sistema", "sisBitacoraGeneral", Sub() AbrirBitacoraGeneral(), "")
        Item(menuAuditoria, "Auditoría de catálogos (quién cambió qué)", "sisAuditoriaCatalogos", Sub() AbrirAuditoriaCatalogos(), "")
        ' Uses sisModulos, the same key as Módulos y licencias and Terminales y su versión, so one
        ' permission shows all three entries.
        Item(menuAuditoria, "Errores de las cajas (Error inesperado)", "sisModulos", Sub() ErroresUnificados(), "")
        Item(menuAuditoria, "Auditoría de artículos entre empresas hermanas", "invAuditoriaHermanas", Sub() AbrirAuditoriaArticulosHermanas(), "")
        Item(menuAuditoria, "Auditoría de existencias", "invAuditoriaExistencias", Sub() AbrirAuditoriaExistencias(), "")
        Item(menuAuditoria, "Auditoría del motor de dinero", "tesAuditoriaDinero", Sub() AbrirAuditoriaDinero(), "")
        Item(menuAuditoria, "Auditoría de cartera (estado de cuenta contra documentos)", "tesAuditoriaDinero", Sub() AbrirAuditoriaCartera(), "")
        Item(menuAuditoria, "Cancelaciones (por usuario, módulo y sucursal)", "posHistorialCancelaciones", Sub() AbrirHistorialCancelaciones(), "")
        ' Uses fisConsultaCfdi, the key that also gates Panel de facturas in both Ventas and
        ' Fiscal.
        Item(menuAuditoria, "Cancelaciones de CFDI (todos los tipos)", "fisConsultaCfdi", Sub() AbrirCancelacionCfdiRapido(), "")
        Item(menuAuditoria, "Procesos ejecutados (y quién los ejecutó)", "sisProcesosEjecutados", Sub() AbrirProcesosEjecutados(), "")
        Item(menuAuditoria, "Autorizaciones (candados de seguridad)", "sisAutorizaciones", Sub() AbrirAutorizaciones(), "")
        ' autorizaSupervisor also gates the key generator added to Sistema right after this
        ' submenu. A user who sees the pending requests therefore also sees that generator.
        Item(menuAuditoria, "Autorizaciones que esperan (las piden las cajas)", "autorizaSupervisor", Sub() AbrirSolicitudesAutorizacion(), "")
        ' The audit submenu is attached only after all its entries exist, so AgregarSubmenu
        ' receives it complete.
        AgregarSubmenu(menuSistema, menuAuditoria)
        Item(menuSistema, "Generar mi clave de autorización", "autorizaSupervisor", Sub() AbrirGenerarClaveAutorizacion(), "")
        Separador(menuSistema)
        ' Folio catalog, folio report and document types form their own block, set off by
        ' separators on both sides.
        Item(menuSistema, "Folios de documentos", "posFolios", Sub() AbrirCatalogoFolios(), "")
        Item(menuSistema, "Reporte de folios (empresa / sucursal / módulo)", "posReporteFolios", Sub() AbrirReporteFolios(), "")
        Item(menuSistema, "Tipos de documento", "posTiposDocumento", Sub() AbrirCatalogoTiposDocumento(), "")
        Separador(menuSistema)
        ' Currencies and taxes sit together between two separators.
        Item(menuSistema, "Monedas", "posMonedas", Sub() AbrirCatalogoMonedas(), "")
        Item(menuSistema, "Impuestos", "posImpuestos", Sub() AbrirCatalogoImpuestos(), "")
        Separador(menuSistema)
        ' The device settings and the server scale share basculaConfig, so one permission shows
        ' both scale entries.
        Item(menuSistema, "Báscula (puerto/protocolo)", "basculaConfig", Sub() AbrirBasculaConfig(), "")
        Item(menuSistema, "Báscula del servidor", "basculaConfig", Sub() AbrirBasculaServidor(), "")
        Item(menuSistema, "Impresora de tickets", "impresoraConfig", Sub() AbrirImpresoraConfig(), "")
        ' Server connection settings, gated by conexionServidor, close the device block.
        Item(menuSistema, "Conexión al servidor", "conexionServidor", Sub() AbrirConfiguracionServidor(), "")
        Separador(menuSistema)
        ' Apariencia, modules and terminals form the last block before the WhatsApp submenu. The
        ' last two share sisModulos.
        Item(menuSistema, "Apariencia", "temaVisualConfig", Sub() AbrirApariencia(), "")
        Item(menuSistema, "Módulos y licencias", "sisModulos", Sub() AbrirCatalogoModulos(), "")
        Item(menuSistema, "Terminales y su versión", "sisModulos", Sub() AbrirTerminales(), "")
        Separador(menuSistema)

        ' --- WhatsApp (subgrupo) ---
        Dim menuWhatsApp As New ToolStripMenuItem("WhatsApp")
        ' Each entry of the WhatsApp submenu has its own wha key.
        Item(menuWhatsApp, "Avisos por WhatsApp (qué manda cada módulo)", "whaEventos", Sub() AbrirWhatsAppEventos(), "")
        Item(menuWhatsApp, "Conversaciones y comprobantes recibidos", "whaConversaciones", Sub() AbrirWhatsAppConversaciones(), "")
        Item(menuWhatsApp, "Bandeja de envíos y costo", "whaBandeja", Sub() AbrirWhatsAppBandeja(), "")
        Item(menuWhatsApp, "Consentimiento (opt-in)", "whaConsentimiento", Sub() AbrirWhatsAppConsentimiento(), "")
        Item(menuWhatsApp, "Plantillas de mensaje", "whaPlantillas", Sub() AbrirWhatsAppPlantillas(), "")
        Separador(menuWhatsApp)
        ' The connection settings sit apart from the day-to-day entries, behind the separator just
        ' above.
        Item(menuWhatsApp, "Conexión con Meta", "whaConfig", Sub() AbrirWhatsAppConfig(), "")
        ' El submenú WhatsApp depende de los módulos que le tocan y desaparece
        ' si ninguno está licenciado.
        MenuCatalogo.RegistrarLicencia(menuWhatsApp, ModulosPorCategoria.ModulosDe("WhatsApp"))
        ' Attached to Sistema after its licence registration, so MenuCatalogo already links the
        ' submenu to the WhatsApp category modules when it becomes a child of Sistema.
        AgregarSubmenu(menuSistema, menuWhatsApp)

        ' "Base de datos" sigue en el menú del sistema, pero como un solo ítem
        ' enganchado en su posición dentro del grupo.
        MenuCatalogo.RegistrarItem(menuSistema, "BDConfig", "bdConfig")

        ' Everything in this block is built only when the session has bdConfig. That includes the
        ' ticket editor, the report designer and their separators. Without bdConfig, Sistema gets
        ' neither the database submenu nor those two entries.
        If Sesion.TienePermiso("bdConfig") Then
            ' Submenú "Base de datos" (bdConfig).
            Dim menuBd As New ToolStripMenuItem("BDConfig")
            ' The database entries are added straight to the drop-down instead of going through
            ' Item. They carry no permission key of their own, so the bdConfig check around them
            ' is their only gate.
            menuBd.DropDownItems.Add("Verificar estado de BD...", Nothing, Sub() EjecutarVerificarEstadoBD())
            menuBd.DropDownItems.Add("Actualizar estructura BD...", Nothing, Sub() EjecutarActualizarEstructura())
            ' Pending migrations run through MigracionesUi, and the two backup entries below run
            ' through RespaldadorUi. Restore and the others call routines of this form.
            menuBd.DropDownItems.Add("Migraciones pendientes...", Nothing, Sub() MigracionesUi.EjecutarConAviso())
            menuBd.DropDownItems.Add("Cargar catálogo contable básico...", Nothing, Sub() EjecutarCargarCatalogoContableBasico())
            ' Respaldo y restauración (Avance F3).
            menuBd.DropDownItems.Add(New ToolStripSeparator())
            ' The backup and restore block follows its own separator. Backing up this company and
            ' backing up every company are separate actions.
            menuBd.DropDownItems.Add("Respaldar esta empresa...", Nothing, Sub() RespaldadorUi.RespaldarManual())
            menuBd.DropDownItems.Add("Respaldar TODAS las empresas...", Nothing, Sub() RespaldadorUi.EjecutarConAviso())
            menuBd.DropDownItems.Add("Restaurar base de datos...", Nothing, Sub() EjecutarRestaurarBD())
            ' Alta de bases (crear / inicializar): solo el superadmin.
            If Sesion.EsSuperAdmin Then
                ' Create and initialize are added only for the super administrator, on top of the
                ' bdConfig check. They sit behind their own separator, apart from the backup
                ' block.
                menuBd.DropDownItems.Add(New ToolStripSeparator())
                menuBd.DropDownItems.Add("Crear base de datos...", Nothing, Sub() EjecutarCrearBaseDatos())
                menuBd.DropDownItems.Add("Inicializar sistema...", Nothing, Sub() EjecutarInicializarSistema())
            End If

            ' Tickets y reportes van dentro del menú Sistema, arriba de BD.
            Separador(menuSistema)
            ' The ticket editor goes through Item with its own key, even though it sits inside the
            ' bdConfig block.
            Item(menuSistema, "Editor de tickets", "sisPlantillasTicket", Sub() AbrirPlantillasTicket(), "")
            If Sesion.EsSuperAdmin Then
                ' The report designer is added directly with no permission key, so the
                ' super-administrator test is its only gate besides bdConfig.
                menuSistema.DropDownItems.Add("Diseñador de reportes...", Nothing, Sub() AbrirDisenadorReportes())
            End If

            Separador(menuSistema)
            ' The database submenu is appended as the last entry of Sistema, after its separator,
            ' and not through AgregarSubmenu. Its position and bdConfig key were recorded with
            ' RegistrarItem before the permission test, whether or not it gets built.
            menuSistema.DropDownItems.Add(menuBd)
        End If
        ' ---------------------------------------------------------------------

        LimpiarSeparadoresSobrantes(menuSistema.DropDownItems)

        ' Entries pass their action either with AddressOf or as a lambda. Both forms fit the same
        ' parameter of Item.
        Dim menuPuntoVenta As New ToolStripMenuItem("Punto de venta")
        Item(menuPuntoVenta, "Abrir el punto de venta", "posVenta", AddressOf AbrirPuntoDeVenta, "")
        Separador(menuPuntoVenta)
        Item(menuPuntoVenta, "Caja (apertura y cierre)", "posCaja", AddressOf AbrirCaja, "")
        Item(menuPuntoVenta, "Depósitos y retiros", "posCajaMovimiento", AddressOf AbrirMovimientoCaja, "")
        Item(menuPuntoVenta, "Consulta de movimientos de caja", "posCajaMovimientosConsulta", Sub() AbrirConsultaMovimientosCaja(), "")
        Item(menuPuntoVenta, "Cortes de caja", "posCortesCaja", Sub() AbrirCortesCaja(), "")
        Item(menuPuntoVenta, "Turnos abiertos", "posTurnosAbiertos", Sub() AbrirTurnosAbiertos(), "")
        ' Sales captured while there was no server connection are reviewed here under their own
        ' key.
        Item(menuPuntoVenta, "Ventas sin servidor por revisar", "posRevisionContingencia", Sub() AbrirRevisionContingencia(), "")
        Item(menuPuntoVenta, "Surtidores", "posSurtidores", Sub() AbrirSurtidores(), "")
        Item(menuPuntoVenta, "Turnos: configurar", "turConfigurar", Sub() AbrirConfigurarTurnos(), "")
        Item(menuPuntoVenta, "Candados de venta", "posCandados", Sub() AbrirCandados(), "")
        ' AddressOf hands AbrirArqueoCaja over directly, while the consultation of counts and
        ' differences below uses a lambda.
        Item(menuPuntoVenta, "Arqueo de caja (conteo sorpresa)", "posArqueoCaja", AddressOf AbrirArqueoCaja, "")
        Item(menuPuntoVenta, "Arqueos y diferencias", "posArqueosConsulta", Sub() AbrirArqueosConsulta(), "")
        Item(menuPuntoVenta, "Caja general de la sucursal", "posCajaGeneral", Sub() AbrirCajaGeneral(), "")
        Separador(menuPuntoVenta)
        ' Cancellation, returns, site orders and cancellation history form one block. Gestor de
        ' devoluciones and Devoluciones de las cajas both use posDevoluciones.
        Item(menuPuntoVenta, "Cancelar venta", "posVentaCancelar", Sub() AbrirVentaCancelacion(), "")
        Item(menuPuntoVenta, "Gestor de devoluciones", "posDevoluciones", Sub() AbrirGestorDevoluciones(), "")
        Item(menuPuntoVenta, "Devoluciones de las cajas", "posDevoluciones", Sub() AbrirGestorDevoluciones(), "")
        Item(menuPuntoVenta, "Ordenes al sitio (cancelar y devolver)", "posOrdenesSitio", Sub() AbrirOrdenServicioPendientes(), "")
        Item(menuPuntoVenta, "Historial de cancelaciones", "posHistorialCancelaciones", Sub() AbrirHistorialCancelaciones(), "")
        Separador(menuPuntoVenta)
        ' The document manager stands alone between two separators.
        Item(menuPuntoVenta, "Gestor de documentos", "posGestorDocumentos", Sub() AbrirGestorDocumentos(), "")
        Separador(menuPuntoVenta)
        ' The catalog submenu is filled completely before AgregarSubmenu attaches it to Punto de
        ' venta.
        Dim menuPventaCat As New ToolStripMenuItem("Catálogos")
        Item(menuPventaCat, "Cajas", "posCajas", Sub() AbrirCajas(), "")
        Item(menuPventaCat, "Acomodar la matriz (familias y productos)", "posAcomodarMatriz", Sub() AbrirAcomodarMatriz(), "")
        Item(menuPventaCat, "Formas de pago", "posFormasPago", AddressOf AbrirCatalogoFormasPago, "")
        Item(menuPventaCat, "Promociones", "posPromociones", Sub() AbrirPromociones(), "")
        ' Catálogos de gasto: comparten catálogo con la Nómina; viven aquí para
        ' que el usuario los pueda abrir sin tener que pasar por Nómina primero.
        Item(menuPventaCat, "Conceptos de gasto", "gtoConceptos", Sub() AbrirConceptosGasto(), "")
        Item(menuPventaCat, "Familias de gasto", "gtoFamilias", Sub() AbrirFamiliasGasto(), "")
        AgregarSubmenu(menuPuntoVenta, menuPventaCat)

        ' The Procesos submenu holds inventory maintenance runs, kept under Punto de venta.
        Dim menuPventaProc As New ToolStripMenuItem("Procesos")
        Item(menuPventaProc, "Auditoría de existencias", "invAuditoriaExistencias", Sub() AbrirAuditoriaExistencias(), "")
        Item(menuPventaProc, "Actualizar impuestos según familia", "invProcImpuestosFamilia", Sub() AbrirActualizarImpuestosFamilia(), "")
        Item(menuPventaProc, "Generar nombres cortos", "invProcNombresCortos", Sub() AbrirGenerarNombresCortos(), "")
        ' Routines written as event handlers are reused by calling them with Me as sender and
        ' EventArgs.Empty. A menu action built here has no real event arguments to pass on.
        Item(menuPventaProc, "Calcular puntos de reorden", "invProcPuntosReorden", Sub() MenuItemInventarioPuntosReorden_Click(Me, EventArgs.Empty), "")
        Item(menuPventaProc, "Artículos sin venta", "invProcSinVenta", Sub() MenuItemArticulosSinVenta_Click(Me, EventArgs.Empty), "")
        Item(menuPventaProc, "Revisar unidades", "invRevisarUnidades", Sub() MenuItemInventarioRevisarUnidades_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuPuntoVenta, menuPventaProc)
        ' Cleanup runs after both submenus are attached, so it works on the final list of the
        ' Punto de venta drop-down.
        LimpiarSeparadoresSobrantes(menuPuntoVenta.DropDownItems)

        ' --- GRUPO: VENTAS ---
        Dim menuVentas As New ToolStripMenuItem("Ventas")
        ' Ventas builds its catalog submenu, then panels and documents, then consultations and
        ' reports. The reports submenu stays in a variable because ColgarReportesDefinidos later
        ' hangs defined reports on it under the ventas key.
        Dim menuVentasCat As New ToolStripMenuItem("Catálogos")
        Item(menuVentasCat, "Clientes", "posClientes", AddressOf CatalogoClientes, "")
        Item(menuVentasCat, "Grupos de clientes", "posGruposClientes", Sub() MenuItemCatalogoGruposClientes_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCat, "Zonas", "posZonas", Sub() MenuItemCatalogoZonas_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCat, "Vendedores", "posVendedores", Sub() MenuItemCatalogoVendedores_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCat, "Listas de precios", "posListasPrecios", Sub() MenuItemCatalogoListasPrecios_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuVentas, menuVentasCat)
        ' Panel administrativo de la empresa.
        Item(menuVentas, "Panel de clientes", "posCatalogoClientes", Sub() MenuItemCatalogoClientesEspeciales_Click(Me, EventArgs.Empty), "")
        ' Client validation reuses posClientes, the key of the client catalog, so anyone who may
        ' open the catalog also sees this entry.
        Item(menuVentas, "Validar clientes en el SAT", "posClientes", Sub() MenuItemValidarClientes_Click(Me, EventArgs.Empty), "")
        Separador(menuVentas)
        ' Quote, order and delivery note are the three capture documents of the sale chain, each
        ' with its own key.
        Item(menuVentas, "Cotización", "posDocCotizacion", Sub() MenuItemDocCotizacion_Click(Me, EventArgs.Empty), "")
        Item(menuVentas, "Pedido", "posDocPedido", Sub() MenuItemDocPedido_Click(Me, EventArgs.Empty), "")
        Item(menuVentas, "Remisión", "posDocRemision", Sub() MenuItemDocRemision_Click(Me, EventArgs.Empty), "")
        Separador(menuVentas)
        ' Exploradores de documentos emitidos (solo lectura, captura desde Punto de Venta / Gestor).
        Dim menuVentasCons As New ToolStripMenuItem("Consultas")
        ' Each consultation opens one document type, and the last entry covers all sales
        ' movements.
        Item(menuVentasCons, "Cotizaciones", "posConsultaCotizaciones", Sub() MenuItemConsultaCotizaciones_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCons, "Pedidos", "posConsultaPedidosVenta", Sub() MenuItemConsultaPedidosVenta_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCons, "Remisiones", "posConsultaRemisiones", Sub() MenuItemConsultaRemisiones_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCons, "Facturas", "posConsultaFacturas", Sub() MenuItemConsultaFacturas_Click(Me, EventArgs.Empty), "")
        Item(menuVentasCons, "Ventas de mostrador", "posConsultaVentas", Sub() ConsultaVentasMostrador(), "")
        Item(menuVentasCons, "Todos los movimientos de venta", "posConsultaTodosMovimientosVenta", Sub() ConsultaTodosMovimientosVenta(), "")
        AgregarSubmenu(menuVentas, menuVentasCons)
        ' Panel de facturas appears both here and under Fiscal with the same key and routine.
        Item(menuVentas, "Panel de facturas", "fisConsultaCfdi", Sub() AbrirConsultaCfdi(), "")
        ' Uses cxpSeguimiento, the same key as the purchase chain tracking under Compras, so one
        ' permission shows both.
        Item(menuVentas, "Seguimiento de la cadena (cotización/pedido/remisión/factura)", "cxpSeguimiento", Sub() SeguimientoVenta(), "")

        ' The reports submenu is attached last in Ventas, so the submenu ColgarReportesDefinidos
        ' fills already sits in place.
        Dim menuVentasReportes As New ToolStripMenuItem("Reportes")
        Item(menuVentasReportes, "Ventas por cliente", "posRepPorCliente", Sub() MenuItemRepCliente_Click(Me, EventArgs.Empty), "")
        Item(menuVentasReportes, "Historial de ventas por cliente", "venHistorialCliente", Sub() MenuItemHistorialVentasCliente_Click(Me, EventArgs.Empty), "")
        Item(menuVentasReportes, "Últimos precios por cliente", "venUltimosPreciosArticulo", Sub() UltimosPreciosArticulo(Me, EventArgs.Empty), "")
        Item(menuVentasReportes, "Ventas por artículo", "posRepVentasPorArticulo", Sub() MenuItemVentasPorArticulo_Click(Me, EventArgs.Empty), "")
        Item(menuVentasReportes, "Antigüedad de saldos de clientes", "posRepAntiguedadSaldosCliente", Sub() MenuItemAntiguedadSaldosClientes_Click(Me, EventArgs.Empty), "")
        ' Pendientes de facturar (Avance 3.1).
        Item(menuVentasReportes, "Pendientes de remisionar", "posRepPendientesVenta", Sub() MenuItemPorSurtir_Click(Me, EventArgs.Empty), "")
        ' Both pending reports share posRepPendientesVenta. One routine lists what still lacks a
        ' delivery note, and the other lists what still lacks an invoice.
        Item(menuVentasReportes, "Pendientes de facturar", "posRepPendientesVenta", Sub() MenuItemPorFacturar_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuVentas, menuVentasReportes)
        ' Cleanup runs once the two submenus and the report submenu are attached.
        LimpiarSeparadoresSobrantes(menuVentas.DropDownItems)

        ' --- GRUPO: COMPRAS ---
        Dim menuCompras As New ToolStripMenuItem("Compras")
        ' Compras follows the same pattern as Ventas: catalogs first, then panels, documents,
        ' consultations and reports.
        Dim menuComprasCat As New ToolStripMenuItem("Catálogos")
        Item(menuComprasCat, "Proveedores", "posProveedores", AddressOf CatalogoProveedores, "")
        Item(menuComprasCat, "Grupos de proveedores", "posGruposProveedores", Sub() MenuGruposProveedores_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuCompras, menuComprasCat)
        Item(menuCompras, "Panel de proveedores", "posCatalogoProveedores", Sub() MenuItemCatalogoProveedoresEspeciales_Click(Me, EventArgs.Empty), "")
        ' Compra táctil and Compra directa share cxpCompra. They call different routines.
        Item(menuCompras, "Compra táctil", "cxpCompra", Sub() MenuItemADminComprasNotaDeCompra_Click(Me, EventArgs.Empty), "")
        Item(menuCompras, "Pedido a empresa hermana", "cxpPedidoHermana", Sub() MenuItemPedidoHermana_Click(Me, EventArgs.Empty), "")
        Item(menuCompras, "Pedido a empresa hermana táctil", "cxpPedidoHermana", Sub() MenuItemPedidoHermana_Click(Me, EventArgs.Empty), "")
        Separador(menuCompras)
        ' Compra directa stands alone between two separators.
        Item(menuCompras, "Compra directa", "cxpCompra", Sub() MenuItemAdminComprasNotaDirecta_Click(Me, EventArgs.Empty), "")
        Separador(menuCompras)
        ' Order, entry order and application of the entry order are the steps of the purchase
        ' chain, each with its own key.
        Item(menuCompras, "Pedido", "cxpDocPedido", Sub() MenuItemDocPedidoCompra_Click(Me, EventArgs.Empty), "")
        Item(menuCompras, "Orden de entrada", "cxpDocOrdenEntrada", Sub() MenuItemOrdenEntrada_Click(Me, EventArgs.Empty), "")
        Item(menuCompras, "Aplicación de orden de entrada", "cxpDocAplicacionOrden", Sub() MenuItemAplicacionOrden_Click(Me, EventArgs.Empty), "")
        Separador(menuCompras)
        ' Exploradores de documentos (solo lectura) y seguimiento de la cadena.
        Dim menuComprasCons As New ToolStripMenuItem("Consultas")
        ' The consultations open one document type each. The last one covers every purchase
        ' movement.
        Item(menuComprasCons, "Compras directas", "cxpConsultaCompras", Sub() MenuItemConsultaNotaDeCompra_Click(Me, EventArgs.Empty), "")
        Item(menuComprasCons, "Pedidos", "cxpConsultaPedidos", Sub() MenuItemConsultaPedidosCompra_Click(Me, EventArgs.Empty), "")
        Item(menuComprasCons, "Pedidos con bajo stock", "cxpPedidosBajoStock", Sub() PedidosBajoStock(), "")
        Item(menuComprasCons, "Órdenes de entrada", "cxpConsultaOrdenesEntrada", Sub() MenuItemConsultaOrdenesEntrada_Click(Me, EventArgs.Empty), "")
        Item(menuComprasCons, "Aplicaciones de orden de entrada", "cxpConsultaAplicaciones", Sub() MenuItemConsultaAplicaciones_Click(Me, EventArgs.Empty), "")
        Item(menuComprasCons, "Todos los movimientos de compra", "cxpConsultaTodosMovimientos", Sub() MenuItemConsultaTodosMovimientos_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuCompras, menuComprasCons)
        ' Chain tracking and the regeneration of supplier-per-article data sit directly under
        ' Compras, outside the consultations submenu.
        Item(menuCompras, "Seguimiento de la cadena (pedido/orden/aplicación/pago)", "cxpSeguimiento", Sub() SeguimientoCompra(), "")
        ' Regenerating suppliers per article from purchases has its own key,
        ' cxpRegenerarProveedores.
        Item(menuCompras, "Regenerar proveedores por artículo desde las compras", "cxpRegenerarProveedores", Sub() RegenerarProveedores(), "")
        ' Permiso distinto al de captura: corregir una compra lo autoriza un
        ' supervisor aparte de la captura.
        Item(menuCompras, "Compras en la unidad equivocada", "invCorregirUnidadCompra", Sub() MenuItemCorregirUnidadCompras_Click(Me, EventArgs.Empty), "")
        ' Both cost corrections use invAjusteCosto, distinct from the cxpCompra key used for
        ' capture. They differ only in the routine they call.
        Item(menuCompras, "Corregir costos de una compra", "invAjusteCosto", Sub() MenuItemAjusteCostoCompras_Click(Me, EventArgs.Empty), "")
        Item(menuCompras, "Corregir costos de una compra táctil", "invAjusteCosto", Sub() MenuItemAjusteCostoComprasTactil_Click(Me, EventArgs.Empty), "")
        ' This reports submenu is the one linked to the compras key in the ColgarReportesDefinidos
        ' dictionary.
        Dim menuComprasReportes As New ToolStripMenuItem("Reportes")
        Item(menuComprasReportes, "Compras por proveedor", "cxpRepPorProveedor", Sub() MenuItemRepCompraPorProveedor_Click(Me, EventArgs.Empty), "")
        Item(menuComprasReportes, "Compras por artículo", "cxpRepPorArticulo", Sub() MenuItemRepComprasPorArticulo_Click(Me, EventArgs.Empty), "")
        Item(menuComprasReportes, "Análisis de proveedor", "cxpJuntaProveedor", Sub() AbrirJuntaProveedor(), "")
        Item(menuComprasReportes, "Antigüedad de saldos a proveedor", "cxpRepAntiguedadSaldos", Sub() MenuItemAntiguedadSaldosProveedores_Click(Me, EventArgs.Empty), "")
        ' --- Surtido y facturación: qué falta por surtir y qué falta por facturar. ---
        Item(menuComprasReportes, "Pendientes de surtir", "cxpRepPendientes", Sub() PendientesSurtir(), "")
        ' Both pending reports share cxpRepPendientes.
        Item(menuComprasReportes, "Pendientes de facturar", "cxpRepPendientes", Sub() PendientesFacturar(), "")
        AgregarSubmenu(menuCompras, menuComprasReportes)
        Separador(menuCompras)
        ' Calls AbrirGestorDevoluciones, the same routine as the returns entries under Punto de
        ' venta. Here it is reached through the cxpDevoluciones key instead of posDevoluciones.
        Item(menuCompras, "Gestor de devoluciones a proveedor", "cxpDevoluciones", Sub() AbrirGestorDevoluciones(), "")
        ' Compras is cleaned after its last entry, so the separator added just before the returns
        ' manager is judged against the final list.
        LimpiarSeparadoresSobrantes(menuCompras.DropDownItems)

        ' --- GRUPO: TESORERÍA ---
        Dim menuTesoreria As New ToolStripMenuItem("Tesorería")
        ' The Tesorería catalogs (accounts and banks) go in their own submenu at the top of the
        ' group.
        Dim menuTesCat As New ToolStripMenuItem("Catálogos")
        Item(menuTesCat, "Cuentas contables", "posCuentasContables", Sub() MenuCuentasContables_Click(Me, EventArgs.Empty), "")
        Item(menuTesCat, "Bancos", "tesBancos", Sub() MenuItemCatalogoBancos_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuTesoreria, menuTesCat)
        Separador(menuTesoreria)
        ' Repositorios financieros and Ruta del dinero share tesRepositorios.
        Item(menuTesoreria, "Repositorios financieros", "tesRepositorios", Sub() MenuItemCatalogoRepositorios_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Ruta del dinero", "tesRepositorios", Sub() MenuItemRutaDinero_Click(Me, EventArgs.Empty), "")
        ' The repositories ledger uses tesMovimientos, the same key as Movimientos y traspasos
        ' further down.
        Item(menuTesoreria, "Libro de repositorios", "tesMovimientos", Sub() MovimientosCajaRepositorios(), "")
        ' Gated by cxcCobranza, the collections key also used by Registrar cobro and Cronograma de
        ' cobros under CxC / CxP.
        Item(menuTesoreria, "Dinero por recibir", "cxcCobranza", Sub() MenuItemDepositosPorRecibir_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Calendario de pagos", "tesPagosDelDia", Sub() MenuItemDepositoSaldosDelDia_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Proyectos", "tesProyectos", Sub() MenuItemProyectos_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Pagos programados (nómina, por programa)", "tesPagosProgramados", Sub() MenuItemPagosProgramados_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Metas de pago a proveedor (facturas por día)", "tesMetasPago", Sub() MenuItemMetas_Click(Me, EventArgs.Empty), "")
        ' Comisiones cargadas por el cobrador por cada cobro de terminal (TEF) y su cuenta contable.
        Item(menuTesoreria, "Comisiones de terminal", "tesComisionesTerminal", Sub() MenuItemRepComisionesTerminales_Click(Me, EventArgs.Empty), "")
        ' Cobros de terminal de las ventas de contado: aplicar los que nadie fue a cobrar.
        Item(menuTesoreria, "Cobros de terminal sin venta", "tesCobrosTerminal", Sub() MenuItemRepCobrosTerminales_Click(Me, EventArgs.Empty), "")
        ' Moving a payment to another account has its own key, tesReasignarCuentaPago.
        Item(menuTesoreria, "Mover un cobro de cuenta", "tesReasignarCuentaPago", Sub() MenutItemReasignarCuentaPagos_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Conciliación bancaria", "tesConciliacion", Sub() MenuItemConciliacionBancaria_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Movimientos y traspasos", "tesMovimientos", Sub() MenuItemTesMovimientos_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Pólizas", "tesPolizas", Sub() MenuItemTesPolizasEnviar_Click(Me, EventArgs.Empty), "")
        ' The expense entry and the expense consultation use separate keys, gtoAlta and
        ' gtoConsulta.
        Item(menuTesoreria, "Gastos", "gtoAlta", Sub() NuevoGastoToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Consulta de gastos", "gtoConsulta", Sub() ConsultaGastosToolStripButton_Click(Me, EventArgs.Empty), "")
        ' Reportes de gastos (Avance 2): por familia y detalle.
        Dim menuTesReportes As New ToolStripMenuItem("Reportes")
        ' Each report key is rep plus GASTOS plus the text passed to RepGastos. FAMILIAPERIODO
        ' gives repGASTOSFAMILIAPERIODO, and DETALLEOBSERVACIONES gives
        ' repGASTOSDETALLEOBSERVACIONES.
        Item(menuTesReportes, "Gastos", "repGASTOSFAMILIAPERIODO", Sub() RepGastos("FAMILIAPERIODO"), "")
        Item(menuTesReportes, "Gastos (detalle)", "repGASTOSDETALLEOBSERVACIONES", Sub() RepGastos("DETALLEOBSERVACIONES"), "")
        AgregarSubmenu(menuTesoreria, menuTesReportes)
        ' The general cash, vault and bank count uses tesArqueo, a different key from the
        ' cash-register count under Punto de venta.
        Item(menuTesoreria, "Arqueo de caja general / bóveda / banco", "tesArqueo", Sub() ArqueoToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuTesoreria, "Auditoría del motor de dinero", "tesAuditoriaDinero", Sub() AbrirAuditoriaDinero(), "")

        ' Tesorería is cleaned after its last entry.
        LimpiarSeparadoresSobrantes(menuTesoreria.DropDownItems)

        ' --- GRUPO: INVENTARIOS ---
        Dim menuInventarios As New ToolStripMenuItem("Inventarios")
        ' The inventory catalogs submenu groups the article, unit, line, brand and product type
        ' catalogs.
        Dim menuInvCat As New ToolStripMenuItem("Catálogos")
        Item(menuInvCat, "Artículos", "posArticulos", AddressOf CatalogoArticulos, "")
        Item(menuInvCat, "Unidades", "posUnidades", AddressOf CatalogoUnidades, "")
        ' The same routine and key as the sister-company article audit under Sistema > Auditoría,
        ' so one permission shows it in both places.
        Item(menuInvCat, "Artículos entre empresas hermanas (auditar e igualar)", "invAuditoriaHermanas", Sub() AbrirAuditoriaArticulosHermanas(), "")
        Item(menuInvCat, "Líneas de artículos", "posLineas", Sub() LineasArticuloToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvCat, "Importación de imágenes", "posImportarImagenes", Sub() ImportarImagenesToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvCat, "Grupos de artículos", "posGruposArticulos", Sub() GruposArticulosToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvCat, "Marcas", "posMarcas", Sub() MarcasToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvCat, "Tipos de producto", "posTiposProducto", Sub() TiposProductoToolStripButton_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuInventarios, menuInvCat)
        ' The general catalog, group stock and cost recalculation sit directly under Inventarios,
        ' before the movement block.
        Item(menuInventarios, "Catálogo general", "posCatalogoGeneral", Sub() CatalogoGeneralToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInventarios, "Existencias del grupo", "invExistenciasGrupo", Sub() ExistenciasGrupoToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInventarios, "Recalcular costos", "invRecalcularCosto", Sub() RecalcularCostoToolStripButton_Click(Me, EventArgs.Empty), "")
        Separador(menuInventarios)
        ' Movements, waste, surplus, counting and consultations form the movement block.
        Item(menuInventarios, "Movimiento de inventario", "invMovimiento", Sub() MovimientoToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInventarios, "Mermas", "invMerma", Sub() NuevaMerma(), "")
        Item(menuInventarios, "Ajuste sobrantes", "invMermaInversa", Sub() InversasToolStripButton_Click(Me, EventArgs.Empty), "")
        ' Inventarios táctil shares invMerma with Mermas, so one permission shows both.
        Item(menuInventarios, "Inventarios táctil", "invMerma", Sub() CajaToolStripButton__Click(Me, EventArgs.Empty), "")
        Item(menuInventarios, "Consulta de movimientos", "invConsultaMovimientos", Sub() ConsultaMovimientosToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInventarios, "Mis movimientos", "invMisMovimientos", Sub() MisMovimientosToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInventarios, "Ajuste de existencia (levantamiento simple)", "invAjusteExistencia", Sub() AjusteExistenciaToolStripButton_Click(Me, EventArgs.Empty), "")
        ' The physical inventory submenu is built and cleaned completely before it is registered
        ' or attached. This settles the separators between its three blocks first.
        Dim menuInvFisico As New ToolStripMenuItem("Inventario físico")
        Item(menuInvFisico, "Levantamiento completo (marbetes y recuento)", "invInventarioFisico", Sub() InventarioFisico(), "")
        Separador(menuInvFisico)
        Item(menuInvFisico, "Preinventario (recorrido previo)", "invPreinventario", Sub() PreinventarioToolStripButton_Click(Me, EventArgs.Empty), "")
        Separador(menuInvFisico)
        Item(menuInvFisico, "Contadores de inventario", "invContadores", Sub() ContadoresInventario(), "")
        Item(menuInvFisico, "Ciclo de conteos", "invCiclosConteo", Sub() CiclosConteo(), "")
        Separador(menuInvFisico)
        Item(menuInvFisico, "Reportes de inventario físico", "invRepFisico", Sub() ReportesInventarioFisico(), "")
        LimpiarSeparadoresSobrantes(menuInvFisico.DropDownItems)
        ' The submenu is registered whether or not the licence is present. Only the attachment
        ' below depends on it.
        MenuCatalogo.RegistrarSubmenu(menuInventarios, menuInvFisico)
        ' El inventario físico es un módulo licenciado: aunque la familia
        ' Inventarios esté encendida, sin el candado no hay conteo ni marbetes.
        MenuCatalogo.RegistrarLicencia(menuInvFisico, {"INV_FISICO"})
        ' The submenu and the separator before it are added only when INV_FISICO is licensed and
        ' at least one real entry remains. With the separator inside the test, an unlicensed setup
        ' adds no separator for it.
        If Sesion.ModuloLicenciado("INV_FISICO") AndAlso
           TieneItemsReales(menuInvFisico) Then
            Separador(menuInventarios)
            menuInventarios.DropDownItems.Add(menuInvFisico)
        End If
        ' Traspaso entre almacenes; solo con multialmacen licenciado.
        MenuCatalogo.RegistrarLicenciaPermiso("invTraspasoAlmacen", {"MULTIALMACEN"})
        ' Both the separator and the transfer entry are inside this test, so without MULTIALMACEN
        ' neither is added.
        If Sesion.ModuloLicenciado("MULTIALMACEN") Then
            Separador(menuInventarios)
            Item(menuInventarios, "Traspaso entre almacenes", "invTraspasoAlmacen", Sub() TraspasoAlmacenToolStripButton_Click(Me, EventArgs.Empty), "")
        End If
        ' This separator is added in every case and sets off the presentation conversion entry.
        Separador(menuInventarios)
        Item(menuInventarios, "Convertir presentación (bulto a kilo)", "invConvertir", Sub() ConvertirPresentacionToolStripButton_Click(Me, EventArgs.Empty), "")
        ' The inventory reports submenu is the one linked to both the inventarios and inventario
        ' keys in the ColgarReportesDefinidos dictionary.
        Dim menuInvReportes As New ToolStripMenuItem("Reportes")
        Item(menuInvReportes, "Existencia a costo promedio por sucursal", "invRepExistenciaCostoSucursal", Sub() ReporteExistenciaCostoSucursalToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvReportes, "Existencia a costo promedio por almacén", "invRepExistenciaCostoAlmacen", Sub() ReporteExistenciaCostoAlmacenToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvReportes, "Artículos con más de una unidad de medida", "invRepMultiUnidad", Sub() ReporteArticulosMultiUnidadToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuInvReportes, "Kardex", "invKardex", Sub() KardexToolStripButton_Click(Me, EventArgs.Empty), "")
        ' Últimas compras reuses cxpRepPorArticulo, the key of Compras por artículo under Compras
        ' > Reportes.
        Item(menuInvReportes, "Últimas compras", "cxpRepPorArticulo", Sub() UltimasComprasPorArticulo(), "")
        ' Faltantes por punto de reorden (Avance 4.1): QUÉ comprar y en qué proveedor.
        Item(menuInvReportes, "Faltantes por punto de reorden", "invRepFaltantes", Sub() RepFaltantesToolStripButton_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuInventarios, menuInvReportes)
        ' Inventarios is cleaned here, before the Maquila block below. That block may add its own
        ' separator and submenu, and it does so only as a pair.
        LimpiarSeparadoresSobrantes(menuInventarios.DropDownItems)

        ' --- GRUPO: PRODUCCIÓN (Avance F0 de la industrialización) ---
        Dim menuProduccion As New ToolStripMenuItem("Producción")
        ' Producción has no separators, so it gets no cleanup call.
        Item(menuProduccion, "Centros de trabajo", "proCentrosTrabajo", Sub() CentrosTrabajoToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuProduccion, "Recetas", "proRecetas", Sub() CatalogoRecetas(), "")
        Item(menuProduccion, "Órdenes de producción", "proOrdenAlta", Sub() OrdenAltaToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuProduccion, "Consulta de órdenes de producción", "proOrdenConsulta", Sub() OrdenConsultaToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuProduccion, "Producción táctil", "proProducirTactil", Sub() ProducirTactilToolStripButton_Click(Me, EventArgs.Empty), "")

        ' --- GRUPO: MAQUILA ---
        Dim menuMaquila As New ToolStripMenuItem("Maquila")
        ' Each caption carries its step number, so the order of these calls is the order of the
        ' flow the user sees, from catalog to consultation and reports.
        Item(menuMaquila, "1. Maquiladores (catálogo)", "maqMaquiladores", Sub() CatálogoDeMaquiladores(), "")
        Item(menuMaquila, "2. Lista de precios de maquila", "maqPrecios", Sub() PreciosToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuMaquila, "3. Enviar materia prima a maquila", "maqEnvio", Sub() EnvioToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuMaquila, "4. Recibir producto terminado (liquidar maquila)", "maqRecepcion", Sub() RecepcionToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuMaquila, "5. Devolución de sobrante", "maqDevolucion", Sub() DevolucionToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuMaquila, "6. Consulta de maquila", "maqConsulta", Sub() ConsultaPartidasToolStripButton_Click(Me, EventArgs.Empty), "")
        Dim menuMaqReportes As New ToolStripMenuItem("Reportes")
        ' Reports 7a and 7b continue the numbering inside their own submenu.
        Item(menuMaqReportes, "7a. Material en poder de maquiladores", "maqRepSaldos", Sub() ReporteSaldosMaquiladorToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuMaqReportes, "7b. Rendimiento real vs receta", "maqRepRendimiento", Sub() ReporteRendimientoToolStripButton_Click(Me, EventArgs.Empty), "")
        AgregarSubmenu(menuMaquila, menuMaqReportes)
        ' Maquila is cleaned before it is registered and possibly attached to Inventarios.
        LimpiarSeparadoresSobrantes(menuMaquila.DropDownItems)
        ' Maquila es un submenú de Inventarios: sale si su módulo está licenciado.
        MenuCatalogo.RegistrarSubmenu(menuInventarios, menuMaquila)
        MenuCatalogo.RegistrarLicencia(menuMaquila, ModulosPorCategoria.ModulosDe("Maquila"))
        ' Attachment tests the MAQUILA module directly, while the registration above links the
        ' submenu to the modules of the Maquila category. The separator is added only together
        ' with the submenu.
        If Sesion.ModuloLicenciado("MAQUILA") AndAlso TieneItemsReales(menuMaquila) Then
            Separador(menuInventarios)
            menuInventarios.DropDownItems.Add(menuMaquila)
        End If

        ' --- GRUPO: LOGÍSTICA ---
        Dim menuLogistica As New ToolStripMenuItem("Logística")
        ' Logística has no separators and gets no cleanup call.
        Item(menuLogistica, "Vehículos", "logVehiculos", AddressOf Vehiculos, "")
        Item(menuLogistica, "Choferes", "logChoferes", AddressOf Choferes, "")
        Item(menuLogistica, "Puntos de revisión", "logPuntosRevision", AddressOf PuntosDeRevision, "")
        Item(menuLogistica, "Check-in de vehículo", "logCheckIn", AddressOf CheckInDeVehiculo, "")
        Item(menuLogistica, "Orden de taller", "logOrdenTaller", Sub() OrdenTallerToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuLogistica, "Consulta de órdenes de taller", "logOrdenTaller", Sub() ConsultaOrdenesTaller(), "")
        Item(menuLogistica, "Pedir refacciones a proveedor", "logTallerPedido", Sub() PedirRefaccionesToolStripButton_Click(Me, EventArgs.Empty), "")
        Item(menuLogistica, "Talleres externos", "logTalleresExternos", Sub() AbrirTalleresExternos(), "")
        Item(menuLogistica, "Estados de orden de taller", "logEstatusOrdenTaller", Sub() AbrirEstatusOrdenTaller(), "")
        ' The shipment entries pass their routines with AddressOf.
        Item(menuLogistica, "Embarques", "logEmbarqueAlta", AddressOf AbrirAltaEmbarque, "")
        Item(menuLogistica, "Consulta de embarques", "logEmbarqueConsulta", AddressOf AbrirConsultaEmbarques, "")
        Item(menuLogistica, "Vencimientos", "logVencimientos", AddressOf AbrirVencimientosEmbarques, "")
        ' Carta porte 2.0: el catálogo y el armado del CFDI son módulos aparte.
        Item(menuLogistica, "Cartas porte", "logCartaPorte", AddressOf AbrirCartaPorte, "")
        ' The three carta porte entries share the logCartaPorte key and the AbrirCartaPorte
        ' routine. Only their last argument differs: empty, armar and catalogos.
        Item(menuLogistica, "Armar carta porte", "logCartaPorte", Sub() AbrirCartaPorte(), "armar")
        Item(menuLogistica, "Catálogos de carta porte", "logCartaPorte", Sub() AbrirCartaPorte(), "catalogos")

        ' --- GRUPO: NÓMINA ---
        Dim menuNomina As New ToolStripMenuItem("Nómina")
        ' The employees submenu comes first in Nómina, with the catalog, bosses and positions.
        Dim menuNomEmp As New ToolStripMenuItem("Empleados")
        Item(menuNomEmp, "Catálogo de empleados", "nomEmpleados", AddressOf AbrirEmpleadosNomina, "")
        ' Jefes and Puestos share nomCatalogos and differ in their last argument, as do Variables,
        ' Periodos, Tipos de contrato and Días festivos, which use the same key.
        Item(menuNomEmp, "Jefes", "nomCatalogos", Sub() AbrirJefesNomina(), "jefes")
        Item(menuNomEmp, "Puestos", "nomCatalogos", Sub() AbrirPuestosNomina(), "puestos")
        AgregarSubmenu(menuNomina, menuNomEmp)
        ' Bonos y deducciones and Reglas de nómina share nomConceptos, with conceptos and reglas
        ' as their last argument.
        Item(menuNomina, "Bonos y deducciones", "nomConceptos", Sub() AbrirConceptosNomina(), "conceptos")
        Item(menuNomina, "Reglas de nómina", "nomConceptos", Sub() AbrirReglasNomina(), "reglas")
        Item(menuNomina, "Variables de nómina", "nomCatalogos", Sub() AbrirVariablesNomina(), "variables")
        ' Loans and advances pass their routines with AddressOf and use separate keys.
        Item(menuNomina, "Préstamos", "nomPrestamos", AddressOf AbrirPrestamosEmpleados, "")
        Item(menuNomina, "Adelantos", "nomAdelantos", AddressOf AbrirAdelantosEmpleados, "")
        ' Vacaciones and Permisos share nomVacacionesPermisos, with vacaciones and permisos as
        ' their last argument.
        Item(menuNomina, "Vacaciones", "nomVacacionesPermisos", Sub() AbrirVacacionesPendientes(), "vacaciones")
        Item(menuNomina, "Permisos", "nomVacacionesPermisos", Sub() AbrirHistorialPermisos(), "permisos")
        ' Prenómina and Recibos de nómina use separate keys, nomPrenomina and nomRecibos.
        Item(menuNomina, "Prenómina", "nomPrenomina", AddressOf AbrirPrenomina, "")
        ' Recibos de nómina: el corte del periodo, en su pestaña de Prenómina.
        Item(menuNomina, "Recibos de nómina", "nomRecibos", AddressOf AbrirTimbradoNomina, "")
        ' Faltantes de caja (Avance 2).
        Item(menuNomina, "Faltantes de caja", "nomFaltantesCaja", Sub() AbrirFaltantesCaja(), "")
        ' Every payroll report uses nomReportes with a different last argument: empleados,
        ' prestamos, adelantos, conceptos, nomina, saldos and plantilla.
        Dim menuNomRep As New ToolStripMenuItem("Reportes")
        Item(menuNomRep, "Reporte general de empleados", "nomReportes", Sub() mnuReinoRepEmpleados_Click(), "empleados")
        Item(menuNomRep, "Reporte de préstamos", "nomReportes", Sub() mnuReinoPrestamosEmpleado_Click(), "prestamos")
        Item(menuNomRep, "Reporte de adelantos", "nomReportes", Sub() mnuReinoAdelantos_Click(), "adelantos")
        Item(menuNomRep, "Conceptos de nómina", "nomReportes", Sub() mnuReinoBonosDeducciones_Click(), "conceptos")
        Item(menuNomRep, "Nómina pagada", "nomReportes", Sub() mnuRegistrosPagados_Click(), "nomina")
        ' Lo que deben los empleados: siguiente periodo a cobrar y saldo a la vista.
        Item(menuNomRep, "Lo que deben", "nomReportes", Sub() mnuReportesNomina_Click(), "saldos")
        Item(menuNomRep, "Plantilla", "nomReportes", Sub() mnuReinoReportePlantillaNomina_Click(), "plantilla")
        AgregarSubmenu(menuNomina, menuNomRep)

        ' --- SUBMENÚ NÓMINA FISCAL (Avance 12) ---
        MenuCatalogo.RegistrarLicenciaPermiso("nomFiscal", {"NOMINA_FISCAL"})
        ' All seven fiscal payroll entries use nomFiscal, registered with NOMINA_FISCAL just
        ' above, and differ only in their last argument.
        Dim menuNomFiscal As New ToolStripMenuItem("Fiscal")
        Item(menuNomFiscal, "Configuración del emisor y CSD", "nomFiscal", Sub() AbrirNominaFiscalEmisor(), "emisor")
        Item(menuNomFiscal, "Catálogo fiscal de empleados", "nomFiscal", Sub() AbrirNominaFiscalEmpleados(), "empleados")
        Item(menuNomFiscal, "Captura de SBC", "nomFiscal", Sub() ConfigNomFiscalSbc(), "sbc")
        Item(menuNomFiscal, "Mapeo de conceptos SAT", "nomFiscal", Sub() AbrirNominaFiscalMapeo(), "mapeo")
        Item(menuNomFiscal, "Timbrar prenómina", "nomFiscal", Sub() AbrirNominaFiscalTimbrar(), "timbrar")
        Item(menuNomFiscal, "Estado de CFDIs", "nomFiscal", Sub() ConfigNomFiscalEstado(), "estado")
        Item(menuNomFiscal, "Tablas fiscales (UMA, salario mínimo, subsidio)", "nomFiscal", Sub() AbrirNominaFiscalTablas(), "tablas")
        AgregarSubmenu(menuNomina, menuNomFiscal)

        ' Catálogos de nómina (periodos, contratos, festivos y configuración por sucursal).
        Dim menuNomCat As New ToolStripMenuItem("Catálogos")
        ' Periods, contract types and holidays share nomCatalogos. The per-branch settings use
        ' their own key, nomConfigSucursal.
        Item(menuNomCat, "Periodos", "nomCatalogos", Sub() AbrirPeriodosNomina(), "periodos")
        Item(menuNomCat, "Tipos de contrato", "nomCatalogos", Sub() AbrirTiposDeContrato(), "contratos")
        Item(menuNomCat, "Días festivos", "nomCatalogos", Sub() AbrirDiasFestivos(), "festivos")
        ' Tablas de horario por sucursal (Avance 11).
        Item(menuNomCat, "Configuración por sucursal", "nomConfigSucursal", Sub() AbrirConfigNominaSucursal(), "")
        AgregarSubmenu(menuNomina, menuNomCat)
        ' Nómina is cleaned after its four submenus and direct entries are in place.
        LimpiarSeparadoresSobrantes(menuNomina.DropDownItems)

        ' --- GRUPO: RECURSOS HUMANOS ---
        ' RH (expediente, documentos, reclutamiento, entrevistas) y Relojes son
        ' grupos propios, fuera del módulo de Nómina.
        Dim menuRh As New ToolStripMenuItem("Recursos Humanos")
        ' Each Recursos Humanos entry has its own rh key, with no shared keys and no last
        ' argument.
        Item(menuRh, "Expediente del empleado", "rhExpediente", Sub() AbrirRhExpediente(), "")
        Item(menuRh, "Minutas y actas", "rhMinutas", Sub() AbrirRhMinutas(), "")
        Item(menuRh, "Vacantes", "rhVacantes", Sub() AbrirRhVacantes(), "")
        Item(menuRh, "Entrevistas de selección", "rhEntrevista", Sub() mnuRhEntrevistas_Click(), "")
        Item(menuRh, "Entrevistadores", "rhEntrevistadores", Sub() AbrirRhEntrevistadores(), "")
        Item(menuRh, "Documentos por vencer", "rhDocumentosPorVencer", Sub() AbrirRhDocumentosPorVencer(), "")
        Item(menuRh, "Jornadas", "rhJornadas", Sub() AbrirRhJornadas(), "")
        Item(menuRh, "Autorizaciones", "rhAutorizaciones", Sub() AbrirRhAutorizaciones(), "")
        Item(menuRh, "Vacaciones de ley", "rhVacacionesLey", Sub() AbrirRhVacacionesLey(), "")
        Item(menuRh, "Historial laboral", "rhHistorialLaboral", Sub() AbrirRhHistorialLaboral(), "")
        Item(menuRh, "Créditos y retenciones", "rhCreditos", Sub() AbrirRhCreditos(), "")
        Item(menuRh, "Tipos de incidencia", "rhTiposIncidencia", Sub() AbrirRhTiposIncidencia(), "")
        Item(menuRh, "Tipos de documento", "rhDocumentoTipos", Sub() AbrirRhDocumentoTipos(), "")
        Item(menuRh, "Perfil del puesto", "rhRequisitosPuesto", Sub() AbrirRhRequisitosPuesto(), "")
        Item(menuRh, "Banco de preguntas", "rhBancoPreguntas", Sub() AbrirRhBancoPreguntas(), "")
        Item(menuRh, "Turnos y horarios", "rhTurnos", Sub() AbrirRhTurnos(), "")
        ' Recursos Humanos is cleaned even though no separator was added to it.
        LimpiarSeparadoresSobrantes(menuRh.DropDownItems)

        ' Checadores holds the clock catalog, checks download and its reports, outside Nómina.
        Dim menuChk As New ToolStripMenuItem("Checadores")
        Item(menuChk, "Catálogo de checadores", "chkRelojes", Sub() AbrirRelojes(), "")
        Item(menuChk, "Sincronizar checadas", "chkDescargar", Sub() AbrirDescargarChecadas(), "")
        Dim menuChkRep As New ToolStripMenuItem("Reportes")
        ' Vista de Asistencia: nombres de sucursales como columnas.
        Item(menuChkRep, "Reporte de asistencia", "nomReportes", Sub() AbrirReporteAsistenciaPorEmpleado(), "asistencia")
        ' Reporte de asistencia solo de sucursales (por día).
        Item(menuChkRep, "Asistencia por sucursal", "nomReportes", Sub() AbrirReporteAsistenciaPorSucursal(), "dia")
        ' Matriz empleados × días.
        Item(menuChkRep, "Checadas empleado-sucursal", "chkConsulta", Sub() AbrirChecadasEmpleado(), "empleado")
        ' Checadas por checador: las checadas de cada reloj.
        Item(menuChkRep, "Checadas por checador", "chkReportes", Sub() AbrirReporteChecadasPorChecador(), "reloj")
        ' Aperturas por sucursal-día: cuándo abrió cada sucursal.
        Item(menuChkRep, "Aperturas por sucursal", "chkConsulta", Sub() AbrirAperturasDeSucursal(), "aperturas")
        ' Aperturas and the raw per-clock report use nomReportes, while their neighbours use
        ' chkConsulta or chkReportes. This submenu mixes keys from two groups.
        Item(menuChkRep, "Aperturas", "nomReportes", Sub() AbrirReporteAperturas(), "aper")
        Item(menuChkRep, "Checadas por checador (cruda)", "nomReportes", Sub() AbrirReporteNominaChecadasPorChecador(), "porch")
        Item(menuChkRep, "Checaron en otra sucursal", "chkReportes", Sub() AbrirChecaronEnOtraSucursal(), "otra")
        Item(menuChkRep, "Falta por homologar", "chkReportes", Sub() AbrirFaltaPorHomologar(), "homologacion")
        AgregarSubmenu(menuChk, menuChkRep)
        ' Employee matching and the checks consultation come after the reports submenu. Consulta
        ' de checadas calls the same routine as Aperturas por sucursal with the same key but an
        ' empty last argument.
        Item(menuChk, "Homologar empleados", "chkHomologar", Sub() AbrirHomologarFaltas(), "")
        Item(menuChk, "Consulta de checadas", "chkConsulta", Sub() AbrirAperturasDeSucursal(), "")
        LimpiarSeparadoresSobrantes(menuChk.DropDownItems)

        ' CxC / CxP is the group registered under the CxC-CxP category. Its report submenu is
        ' linked to the cxccxp, cxc and cxp keys.
        Dim menuCxc As New ToolStripMenuItem("CxC / CxP")
        Dim menuCxcCat As New ToolStripMenuItem("Catálogos")
        Item(menuCxcCat, "Conceptos de cobranza", "cxcConceptos", Sub() AbrirConceptosCobranza(), "")
        AgregarSubmenu(menuCxc, menuCxcCat)

        ' The client submenu holds collections, charges, advances, bonuses, returned checks and
        ' the statement.
        Dim menuCxcClientes As New ToolStripMenuItem("Clientes")
        ' Registrar cobro and Cronograma de cobros share cxcCobranza.
        Item(menuCxcClientes, "Registrar cobro", "cxcCobranza", Sub() AbrirCobranza(), "")
        Item(menuCxcClientes, "Cargo a cliente", "cxcCargo", Sub() AbrirCargoCxc(), "")
        Item(menuCxcClientes, "Anticipos de cliente", "cxcAnticipo", Sub() AbrirAnticipoCxc(), "")
        Item(menuCxcClientes, "Bonificación a cliente", "cxcBonificacion", Sub() AbrirBonificacionCxc(), "")
        Item(menuCxcClientes, "Cheque devuelto", "cxcChequeDevuelto", Sub() AbrirChequeDevueltoCxc(), "")
        Item(menuCxcClientes, "Estado de cuenta", "cxcEstadoCuenta", Sub() AbrirEstadoCuentaCliente(), "")
        ' Cronograma del ciclo de cobros de clientes (Avance B).
        Item(menuCxcClientes, "Cronograma de cobros", "cxcCobranza", Sub() AbrirCobranzaCxc(), "")
        AgregarSubmenu(menuCxc, menuCxcClientes)

        ' The supplier submenu mirrors the client one with cxp keys.
        Dim menuCxpProveedores As New ToolStripMenuItem("Proveedores")
        ' Registrar pago and Cronograma de pagos share cxpPago.
        Item(menuCxpProveedores, "Registrar pago", "cxpPago", Sub() AbrirPagoProveedor(), "")
        Item(menuCxpProveedores, "Cargo a proveedor", "cxpCargo", Sub() AbrirCargoCxp(), "")
        Item(menuCxpProveedores, "Anticipos a proveedor", "cxpAnticipo", Sub() AbrirAnticipoCxp(), "")
        Item(menuCxpProveedores, "Bonificación de proveedor", "cxpBonificacion", Sub() AbrirBonificacionCxp(), "")
        Item(menuCxpProveedores, "Cheque propio devuelto", "cxpChequeDevuelto", Sub() AbrirChequeDevueltoCxp(), "")
        Item(menuCxpProveedores, "Estado de cuenta", "cxpEstadoCuenta", Sub() AbrirEstadoCuentaProveedor(), "")
        ' Cronograma del ciclo de pagos a proveedores (Avance B).
        Item(menuCxpProveedores, "Cronograma de pagos", "cxpPago", Sub() AbrirCronogramaCxp(), "")
        AgregarSubmenu(menuCxc, menuCxpProveedores)

        ' The combined report submenu holds client reports, a separator and then supplier reports.
        ' It is cleaned on its own before being attached, and the whole group is cleaned after.
        Dim menuCxcRep As New ToolStripMenuItem("Reportes")
        Item(menuCxcRep, "Cobros por cliente", "cxcRepPorCliente", Sub() AbrirReportePorClienteCxc(), "")
        Item(menuCxcRep, "Consecutivo de cobros", "cxcRepConsecutivo", Sub() AbrirReporteConsecutivoCxc(), "")
        Item(menuCxcRep, "Movimientos de CxC", "cxcRepMovimientos", Sub() AbrirReporteMovimientosCxc(), "")
        Item(menuCxcRep, "Aplicación de anticipos de clientes", "cxcRepAnticipos", Sub() AbrirReporteAnticiposCxc(), "")
        Separador(menuCxcRep)
        Item(menuCxcRep, "Pagos por proveedor", "cxpRepPagosPorProveedor", Sub() AbrirReportePagosPorProveedorCxp(), "")
        Item(menuCxcRep, "Consecutivo de pagos", "cxpRepConsecutivo", Sub() AbrirReporteConsecutivoCxp(), "")
        Item(menuCxcRep, "Movimientos de CxP", "cxpRepMovimientos", Sub() AbrirReporteMovimientosCxp(), "")
        Item(menuCxcRep, "Aplicación de anticipos a proveedores", "cxpRepAnticipos", Sub() AbrirReporteAnticiposCxp(), "")
        LimpiarSeparadoresSobrantes(menuCxcRep.DropDownItems)

        ' Attached after its own cleanup, so the separator between client and supplier reports is
        ' settled first.
        AgregarSubmenu(menuCxc, menuCxcRep)
        LimpiarSeparadoresSobrantes(menuCxc.DropDownItems)

        ' --- GRUPO: TRASPASOS (físico, separado del inventario) ---
        ' El traspaso mueve un artículo de una sucursal a otra o a un almacén.
        ' Cuatro pasos: Solicitud, Surtir, Recepción y Devolución. Hay dos flujos:
        ' el normal por almacén y el multisucursal.
        Dim menuTraspasos As New ToolStripMenuItem("Traspasos")
        ' La mercancía en tránsito va primero en el submenú.
        Item(menuTraspasos, "Mercancía en tránsito", "traTransito", Sub() AbrirTransitoTraspasos(), "")
        ' Separates goods in transit from the two transfer flows below.
        Separador(menuTraspasos)
        ' El normal por almacén agrupa sus pasos en un submenú, igual que los
        ' demás (Punto de Venta, Compras, etc.).
        Dim menuTraEa As New ToolStripMenuItem("Traspasos entre almacenes")
        ' The four steps of the warehouse flow, in order, followed by a consultation after a
        ' separator.
        Item(menuTraEa, "Solicitud", "traEaSolicitud", Sub() AbrirSolicitudTraspasoEa(), "")
        Item(menuTraEa, "Surtir", "traEaSurtir", Sub() AbrirSurtirTraspasoEa(), "")
        Item(menuTraEa, "Recepción", "traEaRecepcion", Sub() AbrirRecepcionTraspasoEa(), "")
        Item(menuTraEa, "Devolución", "traEaDevolucion", Sub() AbrirDevolucionTraspasoEa(), "")
        Separador(menuTraEa)
        Item(menuTraEa, "Consulta de traspasos", "traEaConsulta", Sub() AbrirConsultaTraspasosEa(), "")
        LimpiarSeparadoresSobrantes(menuTraEa.DropDownItems)
        AgregarSubmenu(menuTraspasos, menuTraEa)
        ' El traspaso multisucursal también va agrupado en su submenú.
        Dim menuTraMs As New ToolStripMenuItem("Traspaso multisucursal")
        ' The multi-branch flow adds a panel before the same four steps, with the Surtir step done
        ' by the other branch.
        Item(menuTraMs, "Panel de traspasos", "traMsConsulta", Sub() AbrirPanelTraspasosMs(), "")
        Item(menuTraMs, "Solicitud", "traMsSolicitud", Sub() AbrirSolicitudTraspasoMs(), "")
        Item(menuTraMs, "Surtir (otra sucursal)", "traMsSurtir", Sub() AbrirSurtirTraspasoMs(), "")
        Item(menuTraMs, "Recepción", "traMsRecepcion", Sub() AbrirRecepcionTraspasoMs(), "")
        Item(menuTraMs, "Devolución", "traMsDevolucion", Sub() AbrirDevolucionTraspasoMs(), "")
        Separador(menuTraMs)
        Item(menuTraMs, "Consulta de traspasos", "traMsConsulta", Sub() AbrirConsultaTraspasosMs(), "")
        LimpiarSeparadoresSobrantes(menuTraMs.DropDownItems)
        AgregarSubmenu(menuTraspasos, menuTraMs)
        ' Reportes de traspasos (Avance O): trazabilidad y cierre de incidencias.
        Dim menuTraRep As New ToolStripMenuItem("Reportes")
        ' The transfer reports submenu is the one linked to the traspasos key in the dictionary.
        Item(menuTraRep, "Trazabilidad de solicitudes", "traRepTrazabilidad", Sub() AbrirReporteTrazabilidad(), "")
        Item(menuTraRep, "Incidencias (faltantes y dañadas)", "traRepIncidencias", Sub() AbrirReporteIncidencias(), "")
        AgregarSubmenu(menuTraspasos, menuTraRep)
        ' Traspasos is cleaned after its three submenus are attached.
        LimpiarSeparadoresSobrantes(menuTraspasos.DropDownItems)

        ' Fiscal starts with the invoicing entries, followed by consultation, tax setup and
        ' catalog update blocks.
        Dim menuFiscal As New ToolStripMenuItem("Fiscal")
        Item(menuFiscal, "Factura directa", "fisFacturaDirecta", Sub() AbrirFacturaDirectaVs0104(), "")
        Item(menuFiscal, "Factura sin inventario", "fisFacturaDirecta", Sub() AbrirFacturaDirectaVs0104(), "")
        Item(menuFiscal, "Factura referenciada", "fisFacturaReferenciada", Sub() AbrirFacturaReferenciada(), "")
        Item(menuFiscal, "Facturar un ticket (cambiar el cliente)", "fisFacturarCapturados", Sub() AbrirFacturarTicket(), "")
        Item(menuFiscal, "Facturar documentos capturados", "fisFacturarCapturados", Sub() AbrirFacturarCapturados(), "")
        ' Pending payment complements have their own key, fisComplementosPago.
        Item(menuFiscal, "Complementos de pago pendientes", "fisComplementosPago", Sub() AbrirComplementosPago(), "")
        Separador(menuFiscal)
        Item(menuFiscal, "Panel de facturas", "fisConsultaCfdi", Sub() AbrirConsultaCfdi(), "")
        Item(menuFiscal, "Control de timbres", "fisTimbres", Sub() AbrirTimbres(), "")
        ' Panel de facturas, stamp control and bulk download form the consultation block.
        Item(menuFiscal, "Descarga masiva del SAT", "fisDescargaSat", Sub() AbrirDescargaSat(), "")
        Separador(menuFiscal)
        Item(menuFiscal, "Anexo fiscal (guía de impuestos)", "fisAnexoFiscal", Sub() AbrirAnexoFiscal(), "")
        ' Tax assignment by line, tax diagnosis and withholding rules form the tax-setup block,
        ' each with its own key.
        Item(menuFiscal, "Impuestos por línea (asignación masiva de IVA)", "fisImpuestosPorLinea", Sub() AbrirImpuestosPorLinea(), "")
        Item(menuFiscal, "Artículos con impuestos mal configurados", "fisDiagnosticoImpuestos", Sub() AbrirDiagnosticoImpuestos(), "")
        Item(menuFiscal, "Reglas de retención (IVA e ISR)", "fisReglasRetencion", Sub() AbrirReglasRetencion(), "")
        Separador(menuFiscal)
        ' The catalog update stands alone after the last separator, gated by sisCatalogoSat.
        Item(menuFiscal, "Actualizar catálogo SAT (CFDI)", "sisCatalogoSat", Sub() AbrirCatalogoSat(), "")
        ' Fiscal is cleaned after its last entry.
        LimpiarSeparadoresSobrantes(menuFiscal.DropDownItems)

        ' La ayuda se queda en el menú principal: actualizaciones, videos
        ' tutoriales, los accesos rápidos, el cambio de clave y la salida.
        Dim menuAyuda As New ToolStripMenuItem("Ayuda")
        ' Buscar e instalar actualizaciones conforme sale una mejora.
        Dim itemActualizar As New ToolStripMenuItem("Buscar actualizaciones...")
        ' The Help entries are wired with AddHandler instead of going through Item, so they get no
        ' permission key. Only Acerca de goes through Item, with AboutBox1 as its key.
        AddHandler itemActualizar.Click, Sub() RevisarActualizacion()
        menuAyuda.DropDownItems.Add(itemActualizar)
        ' Demostraciones en video de los módulos.
        Dim itemVideos As New ToolStripMenuItem("Videos tutoriales...")
        AddHandler itemVideos.Click, Sub() AbrirVideosAyuda()
        menuAyuda.DropDownItems.Add(itemVideos)
        ' Decidir cuáles aparecen en la barra de accesos.
        Dim itemAccesosBarra As New ToolStripMenuItem("Accesos de la barra...")
        AddHandler itemAccesosBarra.Click, Sub() ElegirAccesosBarra()
        menuAyuda.DropDownItems.Add(itemAccesosBarra)
        ' El propio usuario cambia su clave.
        Dim itemCambiarClave As New ToolStripMenuItem("Cambiar mi contraseña...")
        AddHandler itemCambiarClave.Click, Sub() AbrirCambiarPassword()
        menuAyuda.DropDownItems.Add(itemCambiarClave)
        Item(menuAyuda, "Acerca de", "AboutBox1", Sub() AbrirAcercaDe(), "")
        ' Uses the DropDownItems.Add overload that takes text, image and click handler. Nothing
        ' leaves the entry without an image.
        menuAyuda.DropDownItems.Add("Salir", Nothing, Sub() Salir())

        ' Se registra la licencia de cada grupo para que el menú pueda
        ' ocultarlo cuando el módulo no está activo.
        MenuCatalogo.RegistrarLicencia(menuInventarios, ModulosPorCategoria.ModulosDe("Inventarios"))
        ' Each group is registered with the modules of its category. The same thirteen category
        ' names are tested with CategoriaDisponible below, one for one.
        MenuCatalogo.RegistrarLicencia(menuTraspasos, ModulosPorCategoria.ModulosDe("Traspasos"))
        MenuCatalogo.RegistrarLicencia(menuFiscal, ModulosPorCategoria.ModulosDe("Fiscal"))
        MenuCatalogo.RegistrarLicencia(menuPuntoVenta, ModulosPorCategoria.ModulosDe("Punto de venta"))
        MenuCatalogo.RegistrarLicencia(menuVentas, ModulosPorCategoria.ModulosDe("Ventas"))
        MenuCatalogo.RegistrarLicencia(menuCompras, ModulosPorCategoria.ModulosDe("Compras"))
        MenuCatalogo.RegistrarLicencia(menuCxc, ModulosPorCategoria.ModulosDe("CxC-CxP"))
        MenuCatalogo.RegistrarLicencia(menuTesoreria, ModulosPorCategoria.ModulosDe("Tesoreria"))
        MenuCatalogo.RegistrarLicencia(menuProduccion, ModulosPorCategoria.ModulosDe("Produccion"))
        MenuCatalogo.RegistrarLicencia(menuLogistica, ModulosPorCategoria.ModulosDe("Logistica"))
        MenuCatalogo.RegistrarLicencia(menuNomina, ModulosPorCategoria.ModulosDe("Nomina"))
        MenuCatalogo.RegistrarLicencia(menuRh, ModulosPorCategoria.ModulosDe("Recursos Humanos"))
        MenuCatalogo.RegistrarLicencia(menuChk, ModulosPorCategoria.ModulosDe("Checadores"))

        ' Las llaves de los accesos rápidos apuntan al sitio donde cayó el
        ' ítem, así que no importan las reorganizaciones futuras del menú.
        MenuCatalogo.RegistrarAlias("acc:Empleados", "Empleados", "nomEmpleados")
        ' An alias maps an acc: key and a short caption to a permission key. The AsistSuc alias
        ' targets nomReportes#dia, matching the nomReportes entry whose last argument is dia,
        ' Asistencia por sucursal under Checadores > Reportes.
        MenuCatalogo.RegistrarAlias("acc:Sincronizar", "Sincronizar", "chkDescargar")
        MenuCatalogo.RegistrarAlias("acc:PreNomina", "Pre-Nómina", "nomPrenomina")
        MenuCatalogo.RegistrarAlias("acc:AsistSuc", "Asist. Suc.", "nomReportes#dia")
        ' Accesos rápidos que se definían en la configuración y nunca cayeron en el menú.
        MenuCatalogo.RegistrarAlias("acc:Expediente", "Expediente", "rhExpediente")
        ' Expediente and Minutas point to the same keys as the first two Recursos Humanos entries.
        MenuCatalogo.RegistrarAlias("acc:Minutas", "Minutas", "rhMinutas")

        ' --- Reportes: los reportes definidos cuelgan de sus grupos;
        '     los que no tienen grupo van a "Otros reportes" del menú Sistema. ---
        Dim menuReportes As New ToolStripMenuItem("Reportes")
        ' Otros reportes is passed, together with Sistema, as the destination for reports whose
        ' group key is not in the dictionary.
        Dim menuRepOtros As New ToolStripMenuItem("Otros reportes")
        ' Cada grupo trae a su lado su submenú de reportes.
        ColgarReportesDefinidos(New Dictionary(Of String, (ToolStripMenuItem, ToolStripMenuItem)) From {
            {"ventas", (menuVentas, menuVentasReportes)},
            {"compras", (menuCompras, menuComprasReportes)},
            {"tesoreria", (menuTesoreria, menuTesReportes)},
            {"inventarios", (menuInventarios, menuInvReportes)},
            {"inventario", (menuInventarios, menuInvReportes)},
            {"cxccxp", (menuCxc, menuCxcRep)},
            {"cxc", (menuCxc, menuCxcRep)},
            {"cxp", (menuCxc, menuCxcRep)},
            {"puntodeventa", (menuPuntoVenta, menuReportes)},
            {"nomina", (menuNomina, menuNomRep)},
            {"checadores", (menuChk, menuChkRep)},
            {"traspasos", (menuTraspasos, menuTraRep)}
        }, (menuSistema, menuRepOtros))
        ' Familias operativas en el orden de la barra de menús. Cada una se
        ' muestra solo si su categoría está disponible.
        Dim familias As New List(Of ToolStripItem)
        ' Groups are added in the order they will appear on the menu bar. A group whose category
        ' is unavailable never enters the list, even though it was fully built above.
        If ModulosPorCategoria.CategoriaDisponible("Inventarios") Then familias.Add(menuInventarios)
        If ModulosPorCategoria.CategoriaDisponible("Traspasos") Then familias.Add(menuTraspasos)
        If ModulosPorCategoria.CategoriaDisponible("Fiscal") Then familias.Add(menuFiscal)
        If ModulosPorCategoria.CategoriaDisponible("Punto de venta") Then familias.Add(menuPuntoVenta)
        If ModulosPorCategoria.CategoriaDisponible("Ventas") Then familias.Add(menuVentas)
        If ModulosPorCategoria.CategoriaDisponible("Compras") Then familias.Add(menuCompras)
        If ModulosPorCategoria.CategoriaDisponible("CxC-CxP") Then familias.Add(menuCxc)
        If ModulosPorCategoria.CategoriaDisponible("Tesoreria") Then familias.Add(menuTesoreria)
        If ModulosPorCategoria.CategoriaDisponible("Produccion") Then familias.Add(menuProduccion)
        If ModulosPorCategoria.CategoriaDisponible("Logistica") Then familias.Add(menuLogistica)
        If ModulosPorCategoria.CategoriaDisponible("Checadores") Then familias.Add(menuChk)
        If ModulosPorCategoria.CategoriaDisponible("Nomina") Then familias.Add(menuNomina)
        If ModulosPorCategoria.CategoriaDisponible("Recursos Humanos") Then familias.Add(menuRh)
        ' Réplica, Sistema and Ayuda enter the list without a category test, but they still pass
        ' through the real-items filter below.
        familias.Add(menuReplica)
        familias.Add(menuSistema)
        familias.Add(menuAyuda)
        ' The order is registered with the full candidate list, before the filter drops groups
        ' that have no real items.
        MenuCatalogo.RegistrarOrdenBarra(familias)

        ' Every element of familias is a ToolStripMenuItem, so each one goes through
        ' TieneItemsReales. A group that has no real items is left off the strip.
        Dim itemsMenu As ToolStripItem() = familias.
            Where(Function(i) Not TypeOf i Is ToolStripMenuItem OrElse TieneItemsReales(CType(i, ToolStripMenuItem))).
            ToArray()
        ' AddRange keeps the order of itemsMenu. The navigation button is inserted at index 0
        ' afterwards, so it comes before all groups.
        menu.Items.AddRange(itemsMenu)
        ' El botón de navegación se fija al extremo izquierdo.
        menu.Items.Insert(0, Navegacion.CrearBoton(Me))

        ' MainMenuStrip makes this strip the form's main menu, the strip that the menus of MDI
        ' child forms merge into.
        MainMenuStrip = menu
        ' Apila barraAccesos debajo del menú principal y la barra de estado al pie.
        ConstruirBarraAccesos()
        ' The status bar is built before either bar is added to Controls, so each one goes in
        ' already filled.
        ConstruirBarraEstado()
        ' StatusStrip docks to the bottom by default. WinForms docks the control added later
        ' first, so adding menu after barraAccesos puts the menu bar above the access bar.
        Controls.Add(barraEstado)
        Controls.Add(barraAccesos)
        ' Botón de WhatsApp (conversaciones).
        PrepararWhatsApp()

        ' Added after the access bar and after PrepararWhatsApp, so it takes the topmost edge.
        Controls.Add(menu)

        ' Load and Shown are wired only now, once every control exists. Both fire later, when the
        ' form is displayed, Load before Shown.
        AddHandler Load, AddressOf PrincipalForm_Load
        ' More Shown handlers are added after this one. Handlers run in the order they were added,
        ' so PrincipalForm_Shown runs before the font preload, the support report and the
        ' pending-item notices.
        AddHandler Shown, AddressOf PrincipalForm_Shown

        ' Centinela del aviso de mercancía que va hacia una sucursal hermana.
        AvisoMercanciaHermana.Iniciar(Me)
        ' Centinela del aviso de traspasos que las cajas capturaron.
        AvisoTraspasosCaja.Iniciar(Me)
        ' Centinela del aviso de cortes de caja que se reabrieron sin volver a cerrarlos.
        AvisoCorteReabierto.Iniciar(Me)

        ' Carga en memoria de la fuente y los títulos, para que la primera caja
        ' abierta no se vea con otra letra.
        AddHandler Shown, Sub() SonidosYFuentes.PrecargarFuenteYTitulos()

        ' Reporte periódico al monitor de soporte. Va en un hilo para no frenar el inicio.
        AddHandler Shown, Sub() Task.Run(Sub() ClienteApi.ReportarSoporteRemoto())

        ' Las visitas programadas a un taller esta semana.
        AddHandler Shown, Sub() RevisarVisitasTallerSemana()
        ' Autorizaciones de Recursos Humanos: los avisos de cada pendiente y el
        ' recordatorio de los que siguen sin resolver.
        AddHandler Shown, Sub() AvisosRh.RevisarAutorizaciones()
        ' Added after RevisarAutorizaciones on the same Shown event, so the reminder of overdue
        ' items runs after the notices of each pending item.
        AddHandler Shown, Sub() AvisosRh.RecordarAutorizacionesVencidas()

        ' Al cerrar el form, se dispara el respaldo automático: si está prendida la config, el sistema saca una copia sola del día.
        AddHandler FormClosed, AddressOf PrincipalForm_FormClosed

    End Sub

End Class
