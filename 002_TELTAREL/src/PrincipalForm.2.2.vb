Partial Public Class PrincipalForm
    Inherits Form

    Private botonWhatsApp As ToolStripButton = New ToolStripButton() With {
        .Text = "WhatsApp",
        .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
        .TextImageRelation = TextImageRelation.ImageAboveText,
        .ForeColor = Color.White,
        .AutoSize = True,
        .ToolTipText = "Conversaciones de WhatsApp"}
    ''' <summary>
    ''' 15000 ms is 15 seconds. A Windows Forms timer ticks on the UI thread and is not started
    ''' here.
    ''' </summary>
    Private relojWhatsApp As New System.Windows.Forms.Timer() With {.Interval = 15000}
    ''' <summary>
    ''' Spring makes this label take up the leftover width of the status bar.
    ''' </summary>
    Private lblUsuarioEstado As ToolStripStatusLabel = New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private lblSinServidor As ToolStripStatusLabel = TELTAREL.Offline.AvisoSinServidor.NuevoRenglon()

    Public Sub New()
        Me.Text = "Sistema TELTAREL"
        Me.WindowState = FormWindowState.Maximized
        Me.IsMdiContainer = True

        ' ==========  MENÚ PRINCIPAL  ==========
        ' FUENTE ÚNICA DE TODAS LAS OPCIONES (módulo MenuCatalogo). Aquí se
        ' registran opción por opción. La barra se arma desde el catálogo de
        ' abajo, así que al imprimirse y al filtrarse son SIEMPRE lo mismo;
        ' todo lo agregado entra solo a la impresión, sin tocar nada más.
        '
        ' Secciones:
        '   11 = Réplica
        '   1 = Sistema      2 = Punto de venta     3 = Ventas
        '   4 = Compras      5 = Tesorería          6 = Inventarios
        '   7 = Traspasos    8 = Fiscal             9 = Ayuda
        '   10 = Reportes generales
        MenuCatalogo.Reiniciar()
        Dim miRED As New ToolStripMenuItem("Réplica")
        'RÉPLICA
        ' Visibilidad de las opciones de riesgo, por licencia y permiso. La
        ' navegación sin licencia o permiso necesarios se blinda en
        ' ConstruirOpcion.
        ' La réplica se configura desde el servidor central (la raíz del grupo),
        ' que es quien GOBIERNA a sus sitios. No desde un sitio.
        MenuCatalogo.RegistrarLicenciaPermiso("sisSitiosSincronizacion", New String() {"MULTISITIO"})
        MenuCatalogo.RegistrarLicenciaPermiso("sisEstadoSincronizacion", New String() {"MULTISITIO"})
        ' The licence rules for both keys are registered just above, before any item that uses
        ' them is created.
        Item(miRED, "Tablero de réplica", "sisEstadoSincronizacion", Sub() AbrirReplicaEstado(), "")
        Item(miRED, "Nuevo sitio", "sisSitiosSincronizacion", Sub() AbrirReplicaAltaSitio(), "")
        Item(miRED, "Conectar a un central", "sisSitiosSincronizacion", Sub() AbrirReplicaConectarCentral(), "")
        ' The two pieces join into a single caption; nothing depends on the split.
        Item(miRED, "Qu" & "é sube al momento", "sisSitiosSincronizacion", Sub() AbrirReplicaPrevisualizar(), "")
        Item(miRED, "Existencias del grupo", "sisSitiosSincronizacion", Sub() AbrirReplicaExistencias(), "")
        Item(miRED, "Órdenes a los sitios", "sisEstadoSincronizacion", Sub() AbrirReplicaOrdenes(), "")
        Item(miRED, "Cuarentena", "sisEstadoSincronizacion", Sub() AbrirReplicaCuarentena(), "")
        Item(miRED, "Bitácora de réplica", "sisEstadoSincronizacion", Sub() AbrirReplicaBitacora(), "")

        ' ----- 1. MÓDULO SISTEMA -----
        Dim miCATALOGO As New ToolStripMenuItem("Sistema")

        ' -----  Sólo Administrador  -----
        ' Configuración general del sistema
        Item(miCATALOGO, "Panel", "sisTablero", Sub() AbrirTableroSistema(), "")
        Item(miCATALOGO, "Llaves de automatización (API)", "sisApiTokens", Sub() AbrirApiLlaves(), "")
        ' REGLA: lo de abajo son catálogos o pantallas POR EMPRESA. Cada
        ' empresa del grupo administra los suyos.
        Item(miCATALOGO, "Datos de la empresa", "configuracionEmpresa", Sub() AbrirDatosEmpresa(), "")
        '- Parámetros SMTP (correo)
        Item(miCATALOGO, "Correo de salida", "sisCorreoSalida", Sub() AbrirCorreoSalida(), "")
        Item(miCATALOGO, "Casillas iniciales", "sisCasillasIniciales", Sub() AbrirCasillasIniciales(), "")
        Item(miCATALOGO, "Formatos impresos", "sisFormatosImpresos", Sub() AbrirFormatosImpresos(), "")
        Item(miCATALOGO, "Soporte remoto", "sisSoporteRemoto", Sub() AbrirSoporteRemoto(), "")
        ' Administración de empresas
        Item(miCATALOGO, "Empresas", "posEmpresas", Sub() AbrirEmpresas(), "")
        Item(miCATALOGO, "Enlaces entre empresas", "sisEnlacesEmpresa", Sub() AbrirEnlacesEmpresa(), "")
        Item(miCATALOGO, "Pendientes de enlace", "sisEnlacesPendientes", Sub() AbrirEnlacesPendientes(), "")
        Item(miCATALOGO, "Movimientos con empresas del grupo", "hermanasMovimientos", Sub() AbrirMovimientosHerma(), "")
        ' Grabadores de video: sólo aparece cuando el módulo está disponible.
        If VideoPos.ModuloDisponible() Then
            Item(miCATALOGO, "Grabadores de video (cámaras por caja)", "sisVideoGrabadores", Sub() AbrirVideoGrabadores(), "")
        End If
        Item(miCATALOGO, "Empresas hermanas", "sisHermanas", Sub() AbrirHermanas(), "")
        ' Ubicación física de cada empresa.
        Item(miCATALOGO, "Sucursales", "crudSucursales", Sub() AbrirSucursales(), "")
        ' Catálogo de almacenes (se libera cuando la licencia lo permite). Va con
        ' Sucursales.
        MenuCatalogo.RegistrarLicenciaPermiso("posAlmacenes", New String() {"MULTIALMACEN"})
        ' The key's MULTIALMACEN rule is registered just before this call. Unlike "Traspaso entre
        ' almacenes" below, this item is not wrapped in a ModuloLicenciado check here.
        Item(miCATALOGO, "Almacenes", "posAlmacenes", Sub() AbrirAlmacenes(), "")
        ' -----  Sólo Administrador  -----
        ' Usuarios y permisos
        Separador(miCATALOGO)
        Item(miCATALOGO, "Usuarios", "frmUsuarios", Sub() AbrirUsuarios(), "") '--> Tiene que quedar visible para los usuarios
        Item(miCATALOGO, "Perfiles de usuario", "sisPerfiles", Sub() AbrirPerfiles(), "")
        Item(miCATALOGO, "Permisos", "permisos", Sub() AbrirPermisos(), "")
        Item(miCATALOGO, "Política de caja y nómina", "sisPoliticaCaja", Sub() AbrirPoliticaCaja(), "")
        ' Auditoría: lo que pasa en el sistema, opción por opción, y quién lo
        ' hizo. Por licencia Y permiso (lo blinda ConstruirOpcion).
        Dim miAUDITORIA As New ToolStripMenuItem("Auditoría")
        Item(miAUDITORIA, "Bitácora general del sistema", "sisBitacoraGeneral", Sub() AbrirBitacoraGeneral(), "")
        Item(miAUDITORIA, "Auditoría de catálogos (quién cambió qué)", "sisAuditoriaCatalogos", Sub() AbrirAuditoriaCatalogos(), "")
        ' This item uses the same key, "sisModulos", as "Módulos y licencias" and "Terminales y su
        ' versión". One permission covers all three.
        Item(miAUDITORIA, "Errores de las cajas (Error inesperado)", "sisModulos", Sub() AbrirErrores(), "")
        Item(miAUDITORIA, "Auditoría de artículos entre empresas hermanas", "invAuditoriaHermanas", Sub() AbrirAuditoriaHermanas(), "")
        Item(miAUDITORIA, "Auditoría de existencias", "invAuditoriaExistencias", Sub() AbrirAuditoria(), "")
        Item(miAUDITORIA, "Auditoría del motor de dinero", "tesAuditoriaDinero", Sub() AbrirAuditoriaDinero(), "")
        ' This item shares "tesAuditoriaDinero" with the money-engine audit above and in
        ' Tesorería.
        Item(miAUDITORIA, "Auditoría de cartera (estado de cuenta contra documentos)", "tesAuditoriaDinero", Sub() AbrirAuditoriaCartera(), "")
        ' ChrW(243) yields "ó", so the caption reads the same as one written with a literal
        ' accent.
        Item(miAUDITORIA, "Cancelaciones (por usuario, m" & ChrW(243) & "dulo y sucursal)", "posHistorialCancelaciones", Sub() AbrirCancelaciones(), "")
        Item(miAUDITORIA, "Procesos ejecutados (y qui" & ChrW(233) & "n los ejecut" & ChrW(243) & ")", "sisProcesosEjecutados", Sub() AbrirProcesosEjecutados(), "")
        Item(miAUDITORIA, "Autorizaciones (candados de seguridad)", "sisAutorizaciones", Sub() AbrirAutorizaciones(), "")
        ' This key, "autorizaSupervisor", is also used by "Generar mi clave de autorización"
        ' further down.
        Item(miAUDITORIA, "Autorizaciones que esperan (las piden las cajas)", "autorizaSupervisor", Sub() AbrirAutorizaPendientesSupervisor(), "")
        ' La auditoría va como submenú dentro de Sistema.
        AgregarSubmenu(miCATALOGO, miAUDITORIA)
        ' Clave de autorización propia del administrador. Es para el Super
        ' Administrador, que no tiene una caja que se la pida.
        Item(miCATALOGO, "Generar mi clave de autorización", "autorizaSupervisor", Sub() AbrirAutorizaParaMi(), "")
        Separador(miCATALOGO)
        ' Los folios de los documentos viven aquí, con los catálogos, porque son
        ' catálogos que se configuran una sola vez.
        Item(miCATALOGO, "Folios de documentos", "posFolios", Sub() AbrirFolios(), "")
        Item(miCATALOGO, "Reporte de folios (empresa / sucursal / m" & ChrW(243) & "dulo)", "posReporteFolios", Sub() AbrirReporteFolios(), "")
        Item(miCATALOGO, "Tipos de documento", "posTiposDocumento", Sub() AbrirTiposDocumento(), "")
        Separador(miCATALOGO)
        ' Monedas de operación y sus tipos de cambio.
        Item(miCATALOGO, "Monedas", "posMonedas", Sub() AbrirMonedas(), "")
        ' Impuestos (IVA, ISR, exento, compuesto).
        Item(miCATALOGO, "Impuestos", "posImpuestos", Sub() AbrirImpuestos(), "")
        Separador(miCATALOGO)
        ' Puerto y protocolo de las básculas, por empresa.
        Item(miCATALOGO, "Báscula (puerto/protocolo)", "basculaConfig", Sub() AbrirBasculaConfig(), "")
        ' Both scale entries use "basculaConfig", so one permission controls both.
        Item(miCATALOGO, "Báscula del servidor", "basculaConfig", Sub() AbrirBasculaServidor(), "")
        Item(miCATALOGO, "Impresora de tickets", "impresoraConfig", Sub() AbrirImpresoraConfig(), "")
        Item(miCATALOGO, "Conexión al servidor", "conexionServidor", Sub() AbrirConexionServidor(), "")
        Separador(miCATALOGO)
        Item(miCATALOGO, "Apariencia", "temaVisualConfig", Sub() AbrirTemaVisual(), "")
        ' Módulos y licencias
        Item(miCATALOGO, "Módulos y licencias", "sisModulos", Sub() AbrirLicencias(), "")
        Item(miCATALOGO, "Terminales y su versión", "sisModulos", Sub() AbrirVersionesTerminales(), "")
        Separador(miCATALOGO)
        ' WhatsApp Business (Meta): integración oficial.
        Dim miWHATSAPP As New ToolStripMenuItem("WhatsApp")
        Item(miWHATSAPP, "Avisos por WhatsApp (qué manda cada módulo)", "whaEventos", Sub() AbrirWhaEventos(), "")
        Item(miWHATSAPP, "Conversaciones y comprobantes recibidos", "whaConversaciones", Sub() AbrirWhaConversaciones(), "")
        Item(miWHATSAPP, "Bandeja de envíos y costo", "whaBandeja", Sub() AbrirWhaBandeja(), "")
        Item(miWHATSAPP, "Consentimiento (opt-in)", "whaConsentimiento", Sub() AbrirWhaConsentimiento(), "")
        Item(miWHATSAPP, "Plantillas de mensaje", "whaPlantillas", Sub() AbrirWhaPlantillas(), "")
        Separador(miWHATSAPP)
        Item(miWHATSAPP, "Conexión con Meta", "whaConfig", Sub() AbrirWhaConfig(), "")
        ' Por licencia (licenciaMODULOS) y su permiso propio.
        MenuCatalogo.RegistrarLicencia(miWHATSAPP, ModulosPorCategoria.ModulosDe("WhatsApp"))
        AgregarSubmenu(miCATALOGO, miWHATSAPP)
        ' BDConfig: se registra la opción completa para que se pueda dar el
        ' permiso; las subopciones de creación e inicialización quedan sólo
        ' para el Super Administrador.
        MenuCatalogo.RegistrarItem(miCATALOGO, "BDConfig", "bdConfig")
        ' Everything up to End If exists only for holders of "bdConfig". That includes "Editor de
        ' tickets", the report designer and their separators, even though "Editor de tickets" has
        ' its own key. Without that permission none of it is built.
        If Sesion.TienePermiso("bdConfig") Then
            Dim miBDCONFIG As New ToolStripMenuItem("BDConfig")
            ' These entries are added straight to DropDownItems rather than through Item, so none
            ' carries a permission key of its own. Access to them rests on "bdConfig" and, further
            ' down, on EsSuperAdmin.
            miBDCONFIG.DropDownItems.Add("Verificar estado de BD...", Nothing, Sub() AbrirBDConfig())
            miBDCONFIG.DropDownItems.Add("Actualizar estructura BD...", Nothing, Sub() AbrirBDUpgrade())
            ' Migraciones pendientes.
            miBDCONFIG.DropDownItems.Add("Migraciones pendientes...", Nothing, Sub() AbrirMigracionesPendientes())
            ' Carga, o completa al día, el plan contable básico que el sistema trae
            ' integrado: no sustituye lo que el sitio haya agregado.
            miBDCONFIG.DropDownItems.Add("Cargar catálogo contable básico...", Nothing, Sub() AbrirCuentasReset())
            ' Respaldo y restauración de la BASE DE DATOS de la empresa.
            miBDCONFIG.DropDownItems.Add(New ToolStripSeparator())
            miBDCONFIG.DropDownItems.Add("Respaldar esta empresa...", Nothing, Sub() AbrirBDRespaldar())
            miBDCONFIG.DropDownItems.Add("Respaldar TODAS las empresas...", Nothing, Sub() AbrirBDRespaldarTodas())
            miBDCONFIG.DropDownItems.Add("Restaurar base de datos...", Nothing, Sub() AbrirBDRestore())
            ' Crear base de datos e inicializar son del Super Administrador.
            If Sesion.EsSuperAdmin Then
                miBDCONFIG.DropDownItems.Add(New ToolStripSeparator())
                miBDCONFIG.DropDownItems.Add("Crear base de datos...", Nothing, Sub() AbrirBDCrear())
                miBDCONFIG.DropDownItems.Add("Inicializar sistema...", Nothing, Sub() AbrirBDInit())
            End If
            Separador(miCATALOGO)
            ' El editor de tickets es de la empresa: cada una formatea sus tickets.
            Item(miCATALOGO, "Editor de tickets", "sisPlantillasTicket", Sub() AbrirPlantillasTicket(), "")
            ' El diseñador de reportes lo maneja sólo el Super Administrador.
            If Sesion.EsSuperAdmin Then
                ' This entry is added directly, with no permission key. The only gates are the
                ' enclosing "bdConfig" check and EsSuperAdmin.
                miCATALOGO.DropDownItems.Add("Diseñador de reportes...", Nothing, Sub() AbrirDisenadorReportes())
            End If
            Separador(miCATALOGO)
            ' The BDConfig submenu is appended last, after the separator above. Its subitems are
            ' already complete at this point.
            miCATALOGO.DropDownItems.Add(miBDCONFIG)
        End If
        ' Separadores que hayan quedado pegados al filtrar las opciones por
        ' permisos.
        LimpiarSeparadoresSobrantes(miCATALOGO.DropDownItems)

        ' ----- 2. MÓDULO PUNTO DE VENTA -----
        Dim miPVENTA As New ToolStripMenuItem("Punto de venta")
        Item(miPVENTA, "Abrir el punto de venta", "posVenta", AddressOf AbrirPuntoDeVenta, "")

        ' -----  MÓDULO CAJA    -----------
        Separador(miPVENTA)
        Item(miPVENTA, "Caja (apertura y cierre)", "posCaja", AddressOf AbrirCaja, "")
        Item(miPVENTA, "Dep" & ChrW(243) & "sitos y retiros", "posCajaMovimiento", AddressOf AbrirMovimientoCaja, "")
        Item(miPVENTA, "Consulta de movimientos de caja", "posCajaMovimientosConsulta", Sub() AbrirCajaMovimientosConsulta(), "")
        Item(miPVENTA, "Cortes de caja", "posCortesCaja", Sub() AbrirCortesCaja(), "")
        Item(miPVENTA, "Turnos abiertos", "posTurnosAbiertos", Sub() AbrirTurnosAbiertos(), "")
        Item(miPVENTA, "Ventas sin servidor por revisar", "posRevisionContingencia", Sub() AbrirRevisionContingencia(), "")
        Item(miPVENTA, "Surtidores", "posSurtidores", Sub() AbrirSurtidores(), "")
        Item(miPVENTA, "Candados de venta", "posCandados", Sub() AbrirCandados(), "")
        Item(miPVENTA, "Arqueo de caja (conteo sorpresa)", "posArqueoCaja", AddressOf AbrirArqueoCaja, "")
        Item(miPVENTA, "Arqueos y diferencias", "posArqueosConsulta", Sub() AbrirArqueosConsulta(), "")
        Item(miPVENTA, "Caja general de la sucursal", "posCajaGeneral", Sub() AbrirCajaGeneralSucursal(), "")

        ' Cancelación de ventas y devoluciones.
        Separador(miPVENTA)
        Item(miPVENTA, "Cancelar venta", "posVentaCancelar", Sub() AbrirCancelarVenta(), "")
        ' This is the same call as "Gestor de devoluciones a proveedor" in Compras. Only the
        ' permission key differs.
        Item(miPVENTA, "Gestor de devoluciones", "posDevoluciones", Sub() AbrirDevoluciones(), "")
        Item(miPVENTA, "Historial de cancelaciones", "posHistorialCancelaciones", Sub() AbrirHistorialCancelaciones(), "")

        ' Gestor de documentos: la tabla de ventas filtrable por fechas.
        Separador(miPVENTA)
        Item(miPVENTA, "Gestor de documentos", "posGestorDocumentos", Sub() AbrirGestorDocumentos(), "")

        ' ----- CATÁLOGOS (menú del PV) -----
        Separador(miPVENTA)
        Dim miPVEN_CATAL As New ToolStripMenuItem("Catálogos")
        Item(miPVEN_CATAL, "Cajas", "posCajas", Sub() AbrirCajas(), "")
        Item(miPVEN_CATAL, "Acomodar la matriz (familias y productos)", "posAcomodarMatriz", Sub() AbrirAcomodarMatriz(), "")
        Item(miPVEN_CATAL, "Formas de pago", "posFormasPago", Sub() AbrirFormasPago(), "")
        ' Promociones del PV.
        Item(miPVEN_CATAL, "Promociones", "posPromociones", Sub() AbrirPromociones(), "")
        ' Conceptos del gasto y sus familias.
        Item(miPVEN_CATAL, "Conceptos de gasto", "gtoConceptos", Sub() AbrirGtoConceptos(), "")
        Item(miPVEN_CATAL, "Familias de gasto", "gtoFamilias", Sub() AbrirGtoFamilias(), "")
        AgregarSubmenu(miPVENTA, miPVEN_CATAL)

        ' ----- PROCESOS DEL PUNTO DE VENTA -----
        ' Existencia valorada, impuestos por familia, nombres cortos, punto de
        ' reorden y artículos sin venta. Por licencia y permiso de SU opción.
        Dim miPVEN_PROC As New ToolStripMenuItem("Procesos")
        ' This item shares key and handler with "Auditoría de existencias" under Sistema >
        ' Auditoría.
        Item(miPVEN_PROC, "Auditoría de existencias", "invAuditoriaExistencias", Sub() AbrirAuditoria(), "")
        Item(miPVEN_PROC, "Actualizar impuestos según familia", "invProcImpuestosFamilia", Sub() AbrirProcImpuestosFamilia(), "")
        Item(miPVEN_PROC, "Generar nombres cortos", "invProcNombresCortos", Sub() AbrirProcNombresCortos(), "")
        Item(miPVEN_PROC, "Calcular puntos de reorden", "invProcPuntosReorden", Sub() AbrirProcPuntosReorden(), "")
        Item(miPVEN_PROC, "Artículos sin venta", "invProcSinVenta", Sub() AbrirProcSinVenta(), "")
        Item(miPVEN_PROC, "Revisar unidades", "invRevisarUnidades", Sub() AbrirRevisarUnidades(), "")
        AgregarSubmenu(miPVENTA, miPVEN_PROC)

        LimpiarSeparadoresSobrantes(miPVENTA.DropDownItems)

        ' ----- 3. MÓDULO VENTAS -----
        Dim miVENTA As New ToolStripMenuItem("Ventas")
        ' -----  Catálogos Ventas  -----
        Dim miVEN_CATAL As New ToolStripMenuItem("Catálogos")
        Item(miVEN_CATAL, "Clientes", "posClientes", Sub() AbrirClientes(), "")
        Item(miVEN_CATAL, "Grupos de clientes", "posGruposClientes", Sub() AbrirGruposClientes(), "")
        Item(miVEN_CATAL, "Zonas", "posZonas", Sub() AbrirZonas(), "")
        Item(miVEN_CATAL, "Vendedores", "posVendedores", Sub() AbrirVendedores(), "")
        Item(miVEN_CATAL, "Listas de precios", "posListasPrecios", Sub() AbrirListasPrecios(), "")
        AgregarSubmenu(miVENTA, miVEN_CATAL)
        ' Vista rápida de clientes.
        Item(miVENTA, "Panel de clientes", "posCatalogoClientes", Sub() AbrirConsultaDeClientes(), "")
        ' Validación de clientes contra el SAT.
        Item(miVENTA, "Validar clientes en el SAT", "posClientes", Sub() AbrirClientesRequisitos(), "")
        Separador(miVENTA)
        ' Captura del documento en el menú del módulo; el seguimiento y la
        ' conversión se hacen desde el gestor de documentos.
        Item(miVENTA, "Cotizaci" & ChrW(243) & "n", "posDocCotizacion", Sub() AbrirDocumento("COTIZACION"), "")
        ' This is the same AbrirDocumento("PEDIDO") call as the purchase "Pedido" item in Compras.
        ' The two differ only in permission key.
        Item(miVENTA, "Pedido", "posDocPedido", Sub() AbrirDocumento("PEDIDO"), "")
        Item(miVENTA, "Remisi" & ChrW(243) & "n", "posDocRemision", Sub() AbrirDocumento("REMISION"), "")
        Separador(miVENTA)
        ' Consultas: cada una abre la consulta de ese papel (un renglón por folio)
        ' con sus filtros.
        Dim miVEN_CONSU As New ToolStripMenuItem("Consultas")
        Item(miVEN_CONSU, "Cotizaciones", "posConsultaCotizaciones", Sub() AbrirConsultaCotizaciones(), "")
        Item(miVEN_CONSU, "Pedidos", "posConsultaPedidosVenta", Sub() AbrirConsultaPedidosVenta(), "")
        Item(miVEN_CONSU, "Remisiones", "posConsultaRemisiones", Sub() AbrirConsultaRemisiones(), "")
        Item(miVEN_CONSU, "Facturas", "posConsultaFacturas", Sub() AbrirConsultaFacturas(), "")
        ' Ventas de mostrador:
        Item(miVEN_CONSU, "Ventas de mostrador", "posConsultaVentas", Sub() AbrirConsultaVentas(), "")
        ' Vista única filtrable por tipo + rango de fechas + coincidencia de texto.
        Item(miVEN_CONSU, "Todos los movimientos de venta", "posConsultaTodosMovimientosVenta", Sub() AbrirConsultaTodosMovimientosVenta(), "")
        AgregarSubmenu(miVENTA, miVEN_CONSU)
        ' Validación de facturas CFDI contra el SAT (vista rápida: vigente o cancelada).
        Item(miVENTA, "Panel de facturas", "fisConsultaCfdi", Sub() AbrirConsultaCfdi(), "")
        ' Seguimiento de la cadena que cita un folio.
        Item(miVENTA, "Seguimiento de la cadena (cotizaci" & ChrW(243) & "n/pedido/remisi" & ChrW(243) & "n/factura)", "cxpSeguimiento", Sub() AbrirSeguimiento("cxc"), "")
        ' -----  REPORTES -----
        Dim miVEN_REP As New ToolStripMenuItem("Reportes")
        Item(miVEN_REP, "Ventas por cliente", "posRepPorCliente", Sub() AbrirVentasPorCliente(), "")
        Item(miVEN_REP, "Historial de ventas por cliente", "venHistorialCliente", Sub() AbrirHistorialClienteVenta(), "")
        Item(miVEN_REP, "Últimos precios por cliente", "venUltimosPreciosArticulo", Sub() AbrirUltimosPreciosArticulo(), "")
        Item(miVEN_REP, "Ventas por artículo", "posRepVentasPorArticulo", Sub() AbrirVentasPorArticulo(), "")
        Item(miVEN_REP, "Antigüedad de saldos de clientes", "posRepAntiguedadSaldosCliente", Sub() AbrirAntiguedadSaldosCliente(), "")
        Item(miVEN_REP, "Pendientes de remisionar", "posRepPendientesVenta", Sub() AbrirPendientesVenta(), "")
        ' Both pending reports share "posRepPendientesVenta"; the handler is what separates them.
        Item(miVEN_REP, "Pendientes de facturar", "posRepPendientesVenta", Sub() AbrirPendientesFacturar(), "")
        AgregarSubmenu(miVENTA, miVEN_REP)
        LimpiarSeparadoresSobrantes(miVENTA.DropDownItems)

        ' ----- 4. MÓDULO COMPRAS -----
        Dim miCompra As New ToolStripMenuItem("Compras")
        ' -----  Compras  -----
        Dim miCXP_CATAL As New ToolStripMenuItem("Catálogos")
        Item(miCXP_CATAL, "Proveedores", "posProveedores", Sub() AbrirProveedores(), "")
        Item(miCXP_CATAL, "Grupos de proveedores", "posGruposProveedores", Sub() AbrirGruposProveedores(), "")
        AgregarSubmenu(miCompra, miCXP_CATAL)
        ' Vista rápida de los proveedores con su saldo.
        Item(miCompra, "Panel de proveedores", "posCatalogoProveedores", Sub() AbrirConsultaDeProveedores(), "")
        ' Compra táctil y pedidos a empresas hermanas.
        Item(miCompra, "Compra táctil", "cxpCompra", Sub() AbrirCompraTactil(), "")
        Item(miCompra, "Pedido a empresa hermana", "cxpPedidoHermana", Sub() AbrirPedidoHermana(), "")
        Item(miCompra, "Pedido a empresa hermana táctil", "cxpPedidoHermana", Sub() AbrirPedidoHermanaTactil(), "")
        Separador(miCompra)
        Item(miCompra, "Compra directa", "cxpCompra", Sub() AbrirDocumento("COMPRA"), "")
        Separador(miCompra)
        ' Los documentos que se CITAN después: el pedido a proveedor y, cuando la
        ' mercancía llega, la orden de entrada; la cuenta por pagar, el costo y el
        ' inventario se calculan al APLICAR.
        Item(miCompra, "Pedido", "cxpDocPedido", Sub() AbrirDocumento("PEDIDO"), "")
        Item(miCompra, "Orden de entrada", "cxpDocOrdenEntrada", Sub() AbrirDocumento("ORDEN"), "")
        ' La aplicación que llena una orden ya surtida.
        Item(miCompra, "Aplicación de orden de entrada", "cxpDocAplicacionOrden", Sub() AbrirDocumento("APLORDEN"), "")
        Separador(miCompra)
        ' Consultas de Compra (CxP)
        Dim miCXP_CONSU As New ToolStripMenuItem("Consultas")
        Item(miCXP_CONSU, "Compras directas", "cxpConsultaCompras", Sub() AbrirConsultaCxCompras(), "")
        Item(miCXP_CONSU, "Pedidos", "cxpConsultaPedidos", Sub() AbrirConsultaPedidos(), "")
        Item(miCXP_CONSU, "Órdenes de entrada", "cxpConsultaOrdenesEntrada", Sub() AbrirConsultaOrdenesEntrada(), "")
        Item(miCXP_CONSU, "Aplicaciones de orden de entrada", "cxpConsultaAplicaciones", Sub() AbrirConsultaAplicaciones(), "")
        Item(miCXP_CONSU, "Todos los movimientos de compra", "cxpConsultaTodosMovimientos", Sub() AbrirConsultaTodosMovimientos(), "")
        AgregarSubmenu(miCompra, miCXP_CONSU)
        ' Seguimiento de la cadena de una compra.
        Item(miCompra, "Seguimiento de la cadena (pedido/orden/aplicaci" & ChrW(243) & "n/pago)", "cxpSeguimiento", Sub() AbrirSeguimiento("cxp"), "")
        ' Compra en unidad equivocada: corrige una orden de entrada ya cerrada que
        ' se generó con una unidad de medida incorrecta.
        Item(miCompra, "Compras en la unidad equivocada", "invCorregirUnidadCompra", Sub() AbrirCorregirUnidadCompra(), "")
        ' Corrección de costos en compras ya aplicadas, sin mover existencia.
        Item(miCompra, "Corregir costos de una compra", "invAjusteCosto", Sub() AbrirCorregirCostoCompra(), "")
        ' La corrección de costos para la compra táctil.
        Item(miCompra, "Corregir costos de una compra t" & ChrW(225) & "ctil", "invAjusteCosto", Sub() AbrirCorregirCostoCompraTactil(), "")
        ' Reportes de Compra (CxP)
        Dim miCXP_REP As New ToolStripMenuItem("Reportes")
        Item(miCXP_REP, "Compras por proveedor", "cxpRepPorProveedor", Sub() AbrirComprasPorProveedor(), "")
        Item(miCXP_REP, "Compras por artículo", "cxpRepPorArticulo", Sub() AbrirComprasPorArticulo(), "")
        Item(miCXP_REP, "Antigüedad de saldos a proveedor", "cxpRepAntiguedadSaldos", Sub() AbrirAntiguedadSaldosProveedor(), "")
        Item(miCXP_REP, "Pendientes de surtir", "cxpRepPendientes", Sub() AbrirPendientesCompra(), "")
        ' This item shares "cxpRepPendientes" with "Pendientes de surtir".
        Item(miCXP_REP, "Pendientes de facturar", "cxpRepPendientes", Sub() AbrirPendientesComprados(), "")
        AgregarSubmenu(miCompra, miCXP_REP)
        Separador(miCompra)
        ' La devolución a proveedor regresa mercancía al proveedor.
        Item(miCompra, "Gestor de devoluciones a proveedor", "cxpDevoluciones", Sub() AbrirDevoluciones(), "")

        LimpiarSeparadoresSobrantes(miCompra.DropDownItems)

        ' ----- 5. MÓDULO TESORERIA -----
        Dim miTesoreria As New ToolStripMenuItem("Tesorería")
        ' -----  Catálogos  -----
        Dim miTES_CATAL As New ToolStripMenuItem("Catálogos")
        Item(miTES_CATAL, "Cuentas contables", "posCuentasContables", Sub() AbrirCuentasContables(), "")
        Item(miTES_CATAL, "Bancos", "tesBancos", Sub() AbrirBancos(), "")
        AgregarSubmenu(miTesoreria, miTES_CATAL)
        Separador(miTesoreria)
        Item(miTesoreria, "Repositorios financieros", "tesRepositorios", Sub() AbrirRepositorios(), "")
        ' Las rutas del dinero
        Item(miTesoreria, "Ruta del dinero", "tesRepositorios", Sub() AbrirRutas(), "")
        ' -----  Movimientos y consultas  -----
        ' Las opciones sólo se muestran con el permiso correspondiente.
        Item(miTesoreria, "Libro de repositorios", "tesMovimientos", Sub() AbrirLibroBanco(), "")
        ' This treasury option is governed by the collections key "cxcCobranza", not by a treasury
        ' key.
        Item(miTesoreria, "Dep" & ChrW(243) & "sitos de hermanas por recibir", "cxcCobranza", Sub() AbrirDepositosHermanas(), "")
        Item(miTesoreria, "Calendario de pagos", "tesPagosDelDia", Sub() AbrirPagosDelDia(), "")
        Item(miTesoreria, "Proyectos", "tesProyectos", Sub() AbrirProyectos(), "")
        ' Pagos programados (nómina, por programa).
        Item(miTesoreria, "Pagos programados (n" & ChrW(243) & "mina, por programa)", "tesPagosProgramados", Sub() AbrirPagosProgramados(), "")
        Item(miTesoreria, "Metas de pago a proveedor (facturas por d" & ChrW(237) & "a)", "tesMetasPago", Sub() AbrirMetasPago(), "")
        Item(miTesoreria, "Comisiones de terminal", "tesComisionesTerminal", Sub() AbrirComisionesTerminal(), "")
        Item(miTesoreria, "Cobros de terminal sin venta", "tesCobrosTerminal", Sub() AbrirCobrosTerminal(), "")
        Item(miTesoreria, "Mover un cobro de cuenta", "tesReasignarCuentaPago", Sub() AbrirReasignarCuentaPago(), "")
        ' Conciliación bancaria: concilia el libro contra el estado de cuenta.
        Item(miTesoreria, "Conciliación bancaria", "tesConciliacion", Sub() AbrirConciliacion(), "")
        Item(miTesoreria, "Movimientos y traspasos", "tesMovimientos", Sub() AbrirMovimientos(), "")
        Item(miTesoreria, "Pólizas", "tesPolizas", Sub() AbrirPolizas(), "")
        Item(miTesoreria, "Gastos", "gtoAlta", Sub() AbrirGtoAlta(), "")
        Item(miTesoreria, "Consulta de gastos", "gtoConsulta", Sub() AbrirGtoConsulta(), "")
        ' -----  Reportes  -----
        Dim miTES_REP As New ToolStripMenuItem("Reportes")
        Item(miTES_REP, "Gastos", "repGASTOSFAMILIAPERIODO", Sub() AbrirReporteGastosFamiliaPeriodo(), "")
        Item(miTES_REP, "Gastos (detalle)", "repGASTOSDETALLEOBSERVACIONES", Sub() AbrirReporteGastosDetalle(), "")
        AgregarSubmenu(miTesoreria, miTES_REP)
        ' -----  Arqueo y auditoría  -----
        Item(miTesoreria, "Arqueo de caja general / b" & ChrW(243) & "veda / banco", "tesArqueo", Sub() AbrirArqueo(), "")
        Item(miTesoreria, "Auditoría del motor de dinero", "tesAuditoriaDinero", Sub() AbrirAuditoriaDinero(), "")
        LimpiarSeparadoresSobrantes(miTesoreria.DropDownItems)

        ' ----- 6. MÓDULO INVENTARIOS -----
        Dim miINVENT As New ToolStripMenuItem("Inventarios")
        ' -----  Catálogos  -----
        Dim miINV_CATAL As New ToolStripMenuItem("Catálogos")
        Item(miINV_CATAL, "Artículos", "posArticulos", Sub() AbrirArticulos(), "")
        Item(miINV_CATAL, "Unidades", "posUnidades", Sub() AbrirUnidades(), "")
        ' Auditar e igualar los artículos entre empresas hermanas:
        Item(miINV_CATAL, "Art" & ChrW(237) & "culos entre empresas hermanas (auditar e igualar)", "invAuditoriaHermanas", Sub() AbrirAuditoriaHermanas(), "")
        Item(miINV_CATAL, "L" & ChrW(237) & "neas de art" & ChrW(237) & "culos", "posLineas", Sub() AbrirLineas(), "")
        ' Carga de fotografías por la clave del artículo como nombre.
        Item(miINV_CATAL, "Importaci" & ChrW(243) & "n de im" & ChrW(225) & "genes", "posImportarImagenes", Sub() AbrirImportarImagenes(), "")
        Item(miINV_CATAL, "Grupos de art" & ChrW(237) & "culos", "posGruposArticulos", Sub() AbrirGruposArticulos(), "")
        Item(miINV_CATAL, "Marcas", "posMarcas", Sub() AbrirMarcas(), "")
        Item(miINV_CATAL, "Tipos de producto", "posTiposProducto", Sub() AbrirTiposProducto(), "")
        AgregarSubmenu(miINVENT, miINV_CATAL)
        ' Catálogo general de productos (una fila por artículo y empresa/sucursal).
        Item(miINVENT, "Catálogo general", "posCatalogoGeneral", Sub() AbrirCatalogoGeneral(), "")
        ' Existencias entre empresas del grupo (vista multi-RFC por producto).
        Item(miINVENT, "Existencias del grupo", "invExistenciasGrupo", Sub() AbrirExistenciasGrupo(), "")
        ' Recalcula el costo promedio ponderado de los artículos.
        Item(miINVENT, "Recalcular costos", "invRecalcularCosto", Sub() AbrirRecalcularCosto(), "")
        Separador(miINVENT)
        ' Movimientos MANUALES: todo lo que se registra capturando a mano,
        ' agrupado en un solo lugar.
        Item(miINVENT, "Movimiento de inventario", "invMovimiento", Sub() AbrirMovimiento(), "")
        Item(miINVENT, "Mermas", "invMerma", Sub() AbrirMermas(), "")
        Item(miINVENT, "Ajuste sobrantes", "invMermaInversa", Sub() AbrirSobrantes(), "")
        ' The touch inventory screen is gated by "invMerma", the same key as "Mermas".
        Item(miINVENT, "Inventarios t" & ChrW(225) & "ctil", "invMerma", Sub() AbrirInventariosTactil(), "")
        Item(miINVENT, "Consulta de movimientos", "invConsultaMovimientos", Sub() AbrirConsultaMovimientos(), "")
        ' La vista PERSONAL de los movimientos que uno mismo registró.
        Item(miINVENT, "Mis movimientos", "invMisMovimientos", Sub() AbrirMisMovimientos(), "")
        Item(miINVENT, "Ajuste de existencia (levantamiento simple)", "invAjusteExistencia", Sub() AbrirAjusteExistencia(), "")
        ' Inventario físico.
        Dim miINV_FISICO As New ToolStripMenuItem("Inventario físico")
        Item(miINV_FISICO, "Levantamiento completo (marbetes y recuento)", "invInventarioFisico", Sub() AbrirInventarioFisico(), "")
        Separador(miINV_FISICO)
        ' El preinventario se hace ANTES del levantamiento.
        Item(miINV_FISICO, "Preinventario (recorrido previo)", "invPreinventario", Sub() AbrirPreinventario(), "")
        Separador(miINV_FISICO)
        Item(miINV_FISICO, "Contadores de inventario", "invContadores", Sub() AbrirContadoresInventario(), "")
        Item(miINV_FISICO, "Ciclo de conteos", "invCiclosConteo", Sub() AbrirCiclosConteo(), "")
        Separador(miINV_FISICO)
        Item(miINV_FISICO, "Reportes de inventario f" & ChrW(237) & "sico", "invRepFisico", Sub() AbrirReportesInventarioFisico(), "")
        LimpiarSeparadoresSobrantes(miINV_FISICO.DropDownItems)
        ' El inventario físico es una licencia aparte: se registra su rama y sólo
        ' se muestra si la empresa la contrató y quedan opciones reales.
        MenuCatalogo.RegistrarSubmenu(miINVENT, miINV_FISICO)
        ' The branch and its license are recorded in the catalog even when it is not shown below.
        ' The catalog then lists it for printing and filtering in every case.
        MenuCatalogo.RegistrarLicencia(miINV_FISICO, New String() {"INV_FISICO"})
        ' The separator and the submenu go in together, and only when both tests pass. An
        ' unlicensed or empty "Inventario físico" therefore leaves no stray separator.
        If Sesion.ModuloLicenciado("INV_FISICO") AndAlso TieneItemsReales(miINV_FISICO) Then
            Separador(miINVENT)
            miINVENT.DropDownItems.Add(miINV_FISICO)
        End If
        ' Traspaso entre almacenes (por módulo MULTIALMACEN).
        MenuCatalogo.RegistrarLicenciaPermiso("invTraspasoAlmacen", New String() {"MULTIALMACEN"})
        ' The key's licence rule is registered unconditionally just above. The item and its
        ' separator are only added when MULTIALMACEN is licensed for the session.
        If Sesion.ModuloLicenciado("MULTIALMACEN") Then
            Separador(miINVENT)
            Item(miINVENT, "Traspaso entre almacenes", "invTraspasoAlmacen", Sub() AbrirTraspasoAlmacen(), "")
        End If
        Separador(miINVENT)
        Item(miINVENT, "Convertir presentaci" & ChrW(243) & "n (bulto a kilo)", "invConvertir", Sub() AbrirConvertirPresentacion(), "")
        Dim miINV_REP As New ToolStripMenuItem("Reportes")
        Item(miINV_REP, "Existencia a costo promedio por sucursal", "invRepExistenciaCostoSucursal", Sub() AbrirExistenciaCostoSucursal(), "")
        Item(miINV_REP, "Existencia a costo promedio por almac" & ChrW(233) & "n", "invRepExistenciaCostoAlmacen", Sub() AbrirExistenciaCostoAlmacen(), "")
        Item(miINV_REP, "Art" & ChrW(237) & "culos con m" & ChrW(225) & "s de una unidad de medida", "invRepMultiUnidad", Sub() AbrirArticulosMultiUnidad(), "")
        ' Kardex por artículo-empresa.
        Item(miINV_REP, "Kardex", "invKardex", Sub() AbrirKardex(), "")
        Item(miINV_REP, "Faltantes por punto de reorden", "invRepFaltantes", Sub() AbrirFaltantesRoP(), "")
        AgregarSubmenu(miINVENT, miINV_REP)
        ' This cleanup runs before Maquila is appended below. The separator added there is only
        ' ever added together with the Maquila submenu, so it never ends up trailing.
        LimpiarSeparadoresSobrantes(miINVENT.DropDownItems)

        ' ----- 6b. MÓDULO PRODUCCIÓN -----
        Dim miProd As New ToolStripMenuItem("Producción")
        ' Centros de trabajo, recetas y órdenes de producción.
        Item(miProd, "Centros de trabajo", "proCentrosTrabajo", Sub() AbrirCentrosTrabajo(), "")
        Item(miProd, "Recetas", "proRecetas", Sub() AbrirRecetas(), "")
        Item(miProd, "Órdenes de producción", "proOrdenAlta", Sub() AbrirProduccion(), "")
        Item(miProd, "Consulta de órdenes de producción", "proOrdenConsulta", Sub() AbrirConsultaProduccion(), "")
        Item(miProd, "Producción táctil", "proProducirTactil", Sub() AbrirProduccionTactil(), "")

        ' ----- 6b2. MÓDULO MAQUILA -----
        ' Cadena: enviar a maquilar, recibir el producto terminado (liquidar),
        ' devolver sobrante, y consultar y reportar el material que se quedó con
        ' los maquiladores.
        Dim miMaq As New ToolStripMenuItem("Maquila")
        ' El alta del maquilador.
        Item(miMaq, "1. Maquiladores (cat" & ChrW(225) & "logo)", "maqMaquiladores", Sub() AbrirMaquiladores(), "")
        ' Lista de precios de maquila: una partida por (maquilador, producto, concepto).
        Item(miMaq, "2. Lista de precios de maquila", "maqPrecios", Sub() AbrirMaquilaPrecios(), "")
        ' La ENTREGA de materia prima a maquiladores.
        Item(miMaq, "3. Enviar materia prima a maquila", "maqEnvio", Sub() AbrirMaquilaEnvio(), "")
        ' Liquidar la maquila: el producto terminado regresa al inventario.
        Item(miMaq, "4. Recibir producto terminado (liquidar maquila)", "maqRecepcion", Sub() AbrirMaquilaRecepcion(), "")
        Item(miMaq, "5. Devoluci" & ChrW(243) & "n de sobrante", "maqDevolucion", Sub() AbrirMaquilaDevolucion(), "")
        Item(miMaq, "6. Consulta de maquila", "maqConsulta", Sub() AbrirMaquilaConsulta(), "")
        Dim miMaqRep As New ToolStripMenuItem("Reportes")
        ' Lo que el maquilador tiene de materia prima nuestra y el rendimiento
        ' real del lote contra la receta.
        Item(miMaqRep, "7a. Material en poder de maquiladores", "maqRepSaldos", Sub() AbrirMaquilaRepSaldos(), "")
        Item(miMaqRep, "7b. Rendimiento real vs receta", "maqRepRendimiento", Sub() AbrirMaquilaRepRendimiento(), "")
        AgregarSubmenu(miMaq, miMaqRep)
        LimpiarSeparadoresSobrantes(miMaq.DropDownItems)
        ' The branch is recorded under Inventarios whether or not it is licensed. Only the If
        ' below decides whether it is actually attached.
        MenuCatalogo.RegistrarSubmenu(miINVENT, miMaq)
        ' Maquila se contrata por categoría (licenciaMODULOS = MAQUILA).
        MenuCatalogo.RegistrarLicencia(miMaq, ModulosPorCategoria.ModulosDe("Maquila"))
        ' This check tests only the code "MAQUILA". The registration above takes the whole list
        ' from ModulosPorCategoria.ModulosDe("Maquila"). AndAlso skips TieneItemsReales when the
        ' module is unlicensed.
        If Sesion.ModuloLicenciado("MAQUILA") AndAlso TieneItemsReales(miMaq) Then
            Separador(miINVENT)
            miINVENT.DropDownItems.Add(miMaq)
        End If

        ' ----- 6c. MÓDULO LOGISTICA (flota: taller, check-in y embarques) -----
        Dim miLOG As New ToolStripMenuItem("Logística")
        ' El catálogo de vehículos.
        Item(miLOG, "Veh" & ChrW(237) & "culos", "logVehiculos", Sub() AbrirVehiculos(), "")
        ' Los choferes, cada quien con el vehículo que tiene asignado.
        Item(miLOG, "Choferes", "logChoferes", Sub() AbrirChoferes(), "")
        ' Los puntos de revisión del check-in.
        Item(miLOG, "Puntos de revisi" & ChrW(243) & "n", "logPuntosRevision", Sub() AbrirPuntosRevision(), "")
        ' El check-in: la inspección de entrada y salida del vehículo.
        Item(miLOG, "Check-in de veh" & ChrW(237) & "culo", "logCheckIn", Sub() AbrirCheckIn(), "")
        ' Las órdenes de taller y su consulta.
        Item(miLOG, "Orden de taller", "logOrdenTaller", Sub() AbrirOrdenTaller(), "")
        Item(miLOG, "Consulta de órdenes de taller", "logOrdenTaller", Sub() AbrirConsultaTaller(), "")
        ' El pedido de refacciones a proveedor.
        Item(miLOG, "Pedir refacciones a proveedor", "logTallerPedido", Sub() AbrirTallerPedido(), "")
        ' Los talleres externos y los estados de la orden de taller.
        Item(miLOG, "Talleres externos", "logTalleresExternos", Sub() AbrirTalleresExternos(), "")
        Item(miLOG, "Estados de orden de taller", "logEstatusOrdenTaller", Sub() AbrirEstatusOrdenTaller(), "")
        ' Los embarques y su consulta.
        Item(miLOG, "Embarques", "logEmbarqueAlta", Sub() AbrirEmbarqueAlta(), "")
        Item(miLOG, "Consulta de embarques", "logEmbarqueConsulta", Sub() AbrirEmbarqueConsulta(), "")
        ' Los vencimientos de documentos.
        Item(miLOG, "Vencimientos", "logVencimientos", Sub() AbrirVencimientos(), "")

        ' ----- 7. MÓDULO NÓMINA -----
        Dim miNOM As New ToolStripMenuItem("Nómina")
        Dim miNOM_EMP As New ToolStripMenuItem("Empleados")
        Item(miNOM_EMP, "Catálogo de empleados", "nomEmpleados", Sub() AbrirEmpleados(), "")
        ' The fifth argument is a sub-key that tells apart items sharing one permission key.
        ' Within "nomReportes" the sub-keys used here are all different: empleados, prestamos,
        ' adelantos, conceptos, nomina, saldos, plantilla, asistencia, dia, aper and porch.
        ' Shortcuts like "nomReportes#dia" address an item by the pair.
        Item(miNOM_EMP, "Jefes", "nomCatalogos", Sub() AbrirJefes(), "jefes")
        Item(miNOM_EMP, "Puestos", "nomCatalogos", Sub() AbrirPuestos(), "puestos")
        AgregarSubmenu(miNOM, miNOM_EMP)
        ' Conceptos de nómina
        Item(miNOM, "Bonos y deducciones", "nomConceptos", Sub() AbrirNominaConceptos(), "conceptos")
        ' Las REGLAS con fórmula para que la nómina calcule sola.
        Item(miNOM, "Reglas de n" & ChrW(243) & "mina", "nomConceptos", Sub() AbrirReglasNomina(), "reglas")
        ' Los VALORES de las constantes que las reglas usan por nombre.
        Item(miNOM, "Variables de n" & ChrW(243) & "mina", "nomCatalogos", Sub() AbrirVariablesNomina(), "variables")
        Item(miNOM, "Pr" & ChrW(233) & "stamos", "nomPrestamos", Sub() AbrirPrestamos(), "")
        Item(miNOM, "Adelantos", "nomAdelantos", Sub() AbrirAdelantos(), "")
        Item(miNOM, "Vacaciones", "nomVacacionesPermisos", Sub() AbrirVacaciones(), "vacaciones")
        ' This is the same AbrirPermisos() call as "Permisos" under Sistema, here under the key
        ' "nomVacacionesPermisos" with sub-key "permisos".
        Item(miNOM, "Permisos", "nomVacacionesPermisos", Sub() AbrirPermisos(), "permisos")
        Item(miNOM, "Pren" & ChrW(243) & "mina", "nomPrenomina", Sub() AbrirPrenomina(), "")
        Item(miNOM, "Recibos de n" & ChrW(243) & "mina", "nomRecibos", Sub() AbrirRecibosNomina(), "")
        ' Control de faltantes de caja por corte y por cajera.
        Item(miNOM, "Faltantes de caja", "nomFaltantesCaja", Sub() AbrirFaltantesCaja(), "")
        ' Reportes de nómina
        Dim miNOM_REP As New ToolStripMenuItem("Reportes")
        Item(miNOM_REP, "Reporte general de empleados", "nomReportes", Sub() AbrirReporteEmpleados(), "empleados")
        Item(miNOM_REP, "Reporte de pr" & ChrW(233) & "stamos", "nomReportes", Sub() AbrirReportePrestamos(), "prestamos")
        Item(miNOM_REP, "Reporte de adelantos", "nomReportes", Sub() AbrirReporteAdelantos(), "adelantos")
        Item(miNOM_REP, "Conceptos de n" & ChrW(243) & "mina", "nomReportes", Sub() AbrirReporteConceptos(), "conceptos")
        Item(miNOM_REP, "N" & ChrW(243) & "mina pagada", "nomReportes", Sub() AbrirSaldosNomina(), "nomina")
        Item(miNOM_REP, "Lo que deben", "nomReportes", Sub() AbrirSaldosPrestamos(), "saldos")
        Item(miNOM_REP, "Plantilla", "nomReportes", Sub() AbrirPlantilla(), "plantilla")
        AgregarSubmenu(miNOM, miNOM_REP)
        ' Lo fiscal: el emisor y sus CSD, el alta fiscal de cada empleado, el SBC,
        ' el mapeo de conceptos al SAT, el timbrado y el estado de los CFDIs.
        MenuCatalogo.RegistrarLicenciaPermiso("nomFiscal", New String() {"NOMINA_FISCAL"})
        Dim miNOM_FISC As New ToolStripMenuItem("Fiscal")
        Item(miNOM_FISC, "Configuraci" & ChrW(243) & "n del emisor y CSD", "nomFiscal", Sub() AbrirEmisorNomina(), "emisor")
        Item(miNOM_FISC, "Cat" & ChrW(225) & "logo fiscal de empleados", "nomFiscal", Sub() AbrirEmpleadosFiscal(), "empleados")
        Item(miNOM_FISC, "Captura de SBC", "nomFiscal", Sub() AbrirSBCNomina(), "sbc")
        Item(miNOM_FISC, "Mapeo de conceptos SAT", "nomFiscal", Sub() AbrirMapeoConceptosSAT(), "mapeo")
        Item(miNOM_FISC, "Timbrar prenómina", "nomFiscal", Sub() AbrirTimbrarNomina(), "timbrar")
        Item(miNOM_FISC, "Estado de CFDIs", "nomFiscal", Sub() AbrirEstadoCFDINomina(), "estado")
        AgregarSubmenu(miNOM, miNOM_FISC)
        ' Catálogos de la nómina (periodos, contratos, festivos, config. de sucursal).
        Dim miNOM_CAT As New ToolStripMenuItem("Catálogos")
        Item(miNOM_CAT, "Periodos", "nomCatalogos", Sub() AbrirPeriodos(), "periodos")
        Item(miNOM_CAT, "Tipos de contrato", "nomCatalogos", Sub() AbrirTiposContrato(), "contratos")
        Item(miNOM_CAT, "D" & ChrW(237) & "as festivos", "nomCatalogos", Sub() AbrirFestivos(), "festivos")
        ' La configuración POR SUCURSAL.
        Item(miNOM_CAT, "Configuraci" & ChrW(243) & "n por sucursal", "nomConfigSucursal", Sub() AbrirNominaConfigSucursal(), "")
        AgregarSubmenu(miNOM, miNOM_CAT)
        LimpiarSeparadoresSobrantes(miNOM.DropDownItems)

        ' ----- 7b. MÓDULO RECURSOS HUMANOS -----
        Dim miRH As New ToolStripMenuItem("Recursos Humanos")
        Item(miRH, "Expediente del empleado", "rhExpediente", Sub() AbrirExpediente(), "")
        Item(miRH, "Minutas y actas", "rhMinutas", Sub() AbrirMinutas(), "")
        Item(miRH, "Vacantes", "rhVacantes", Sub() AbrirVacantes(), "")
        Item(miRH, "Entrevistas de selección", "rhEntrevista", Sub() AbrirEntrevista(), "")
        Item(miRH, "Entrevistadores", "rhEntrevistadores", Sub() AbrirEntrevistadores(), "")
        Item(miRH, "Documentos por vencer", "rhDocumentosPorVencer", Sub() AbrirDocumentosPorVencer(), "")
        Item(miRH, "Jornadas", "rhJornadas", Sub() AbrirJornadas(), "")
        ' This is the same AbrirAutorizaciones() call as the entry under Sistema > Auditoría, with
        ' a different key.
        Item(miRH, "Autorizaciones", "rhAutorizaciones", Sub() AbrirAutorizaciones(), "")
        Item(miRH, "Vacaciones de ley", "rhVacacionesLey", Sub() AbrirVacacionesLey(), "")
        Item(miRH, "Historial laboral", "rhHistorialLaboral", Sub() AbrirHistorialLaboral(), "")
        Item(miRH, "Cr" & ChrW(233) & "ditos y retenciones", "rhCreditos", Sub() AbrirCreditos(), "")
        Item(miRH, "Tipos de incidencia", "rhTiposIncidencia", Sub() AbrirTiposIncidencia(), "")
        Item(miRH, "Tipos de documento", "rhDocumentoTipos", Sub() AbrirDocumentoTipos(), "")
        Item(miRH, "Perfil del puesto", "rhRequisitosPuesto", Sub() AbrirRequisitosPuesto(), "")
        Item(miRH, "Banco de preguntas", "rhBancoPreguntas", Sub() AbrirBancoPreguntas(), "")
        Item(miRH, "Turnos y horarios", "rhTurnos", Sub() AbrirTurnos(), "")
        LimpiarSeparadoresSobrantes(miRH.DropDownItems)

        ' ----- 8. MÓDULO CHECADORES -----
        Dim miCHK As New ToolStripMenuItem("Checadores")
        Item(miCHK, "Catálogo de checadores", "chkRelojes", Sub() AbrirRelojes(), "")
        Item(miCHK, "Sincronizar checadas", "chkDescargar", Sub() AbrirDescargas(), "")
        Dim miCHK_REP As New ToolStripMenuItem("Reportes")
        ' These attendance reports use "nomReportes", so the payroll reports permission also
        ' reveals them.
        Item(miCHK_REP, "Reporte de asistencia", "nomReportes", Sub() AbrirReporteAsistencia(), "asistencia")
        Item(miCHK_REP, "Asistencia por sucursal", "nomReportes", Sub() AbrirReporteAsistenciaSucursal(), "dia")
        Item(miCHK_REP, "Checadas empleado-sucursal", "chkConsulta", Sub() AbrirAsistenciaEmpleadoSucursal(), "empleado")
        Item(miCHK_REP, "Checadas por checador", "chkReportes", Sub() AbrirReporteChecadasChecador(), "reloj")
        Item(miCHK_REP, "Aperturas por sucursal", "chkConsulta", Sub() AbrirAperturas(), "aperturas")
        Item(miCHK_REP, "Aperturas", "nomReportes", Sub() AbrirReporteAperturas(), "aper")
        Item(miCHK_REP, "Checadas por checador (cruda)", "nomReportes", Sub() AbrirReporteChecadasPorChecador(), "porch")
        Item(miCHK_REP, "Checaron en otra sucursal", "chkReportes", Sub() AbrirReporteChecoOtraSucursal(), "otra")
        Item(miCHK_REP, "Falta por homologar", "chkReportes", Sub() AbrirHomologacionPendiente(), "homologacion")
        AgregarSubmenu(miCHK, miCHK_REP)
        Item(miCHK, "Homologar empleados", "chkHomologar", Sub() AbrirReporteHomologar(), "")
        Item(miCHK, "Consulta de checadas", "chkConsulta", Sub() AbrirConsultaChecadas(), "")
        LimpiarSeparadoresSobrantes(miCHK.DropDownItems)

        ' ----- CXC / CXP -----
        Dim miCXC As New ToolStripMenuItem("CxC / CxP")

        ' -----  Catálogos  -----
        Dim miCXC_CATAL As New ToolStripMenuItem("Catálogos")
        Item(miCXC_CATAL, "Conceptos de cobranza", "cxcConceptos", Sub() AbrirCxcConceptos(), "")
        AgregarSubmenu(miCXC, miCXC_CATAL)

        ' -----  CXC  -----
        ' Clientes: lo que nos pagan o nos deben.
        Dim miCXC_CXC As New ToolStripMenuItem("Clientes")
        Item(miCXC_CXC, "Registrar cobro", "cxcCobranza", Sub() AbrirCobranza(), "")
        Item(miCXC_CXC, "Cargo a cliente", "cxcCargo", Sub() AbrirCargoCliente(), "")
        Item(miCXC_CXC, "Anticipos de cliente", "cxcAnticipo", Sub() AbrirAnticipoCliente(), "")
        Item(miCXC_CXC, "Bonificaci" & ChrW(243) & "n a cliente", "cxcBonificacion", Sub() AbrirBonificacionCliente(), "")
        Item(miCXC_CXC, "Cheque devuelto", "cxcChequeDevuelto", Sub() AbrirChequeDevuelto(), "")
        Item(miCXC_CXC, "Estado de cuenta", "cxcEstadoCuenta", Sub() AbrirEstadoCuenta("cxc"), "")
        Item(miCXC_CXC, "Cronograma de cobros", "cxcCobranza", Sub() AbrirProgCxC(), "")
        AgregarSubmenu(miCXC, miCXC_CXC)

        ' CXP: lo que nosotros pagamos o nos devuelven.
        Dim miCXC_CXP As New ToolStripMenuItem("Proveedores")
        Item(miCXC_CXP, "Registrar pago", "cxpPago", Sub() AbrirPagoProveedor(), "")
        Item(miCXC_CXP, "Cargo a proveedor", "cxpCargo", Sub() AbrirCargoProveedor(), "")
        Item(miCXC_CXP, "Anticipos a proveedor", "cxpAnticipo", Sub() AbrirAnticipoProveedor(), "")
        Item(miCXC_CXP, "Bonificaci" & ChrW(243) & "n de proveedor", "cxpBonificacion", Sub() AbrirBonificacionProveedor(), "")
        Item(miCXC_CXP, "Cheque propio devuelto", "cxpChequeDevuelto", Sub() AbrirChequeDevueltoProveedor(), "")
        Item(miCXC_CXP, "Estado de cuenta", "cxpEstadoCuenta", Sub() AbrirEstadoCuenta("cxp"), "")
        Item(miCXC_CXP, "Cronograma de pagos", "cxpPago", Sub() AbrirProgCxP(), "")
        AgregarSubmenu(miCXC, miCXC_CXP)

        Dim miCXC_REP As New ToolStripMenuItem("Reportes")
        ' Consultas de Cobros a Cliente
        Item(miCXC_REP, "Cobros por cliente", "cxcRepPorCliente", Sub() AbrirCobrosPorCliente(), "")
        Item(miCXC_REP, "Consecutivo de cobros", "cxcRepConsecutivo", Sub() AbrirCobrosConsecutivo(), "")
        Item(miCXC_REP, "Movimientos de CxC", "cxcRepMovimientos", Sub() AbrirMovimientos("cxc"), "")
        Item(miCXC_REP, "Aplicaci" & ChrW(243) & "n de anticipos de clientes", "cxcRepAnticipos", Sub() AbrirAplicacionAnticipos("cxc"), "")
        Separador(miCXC_REP)
        ' Consultas de Pagos a proveedor
        Item(miCXC_REP, "Pagos por proveedor", "cxpRepPagosPorProveedor", Sub() AbrirPagosPorProveedor(), "")
        Item(miCXC_REP, "Consecutivo de pagos", "cxpRepConsecutivo", Sub() AbrirPagosConsecutivo(), "")
        Item(miCXC_REP, "Movimientos de CxP", "cxpRepMovimientos", Sub() AbrirMovimientos("cxp"), "")
        Item(miCXC_REP, "Aplicaci" & ChrW(243) & "n de anticipos a proveedores", "cxpRepAnticipos", Sub() AbrirAplicacionAnticipos("cxp"), "")
        ' This cleanup runs before the submenu is attached. If one half of the reports is filtered
        ' out, the separator between CxC and CxP goes with it.
        LimpiarSeparadoresSobrantes(miCXC_REP.DropDownItems)
        AgregarSubmenu(miCXC, miCXC_REP)

        LimpiarSeparadoresSobrantes(miCXC.DropDownItems)

        ' ----- TRASPASOS  -----
        Dim miCONSOLID As New ToolStripMenuItem("Traspasos")
        Item(miCONSOLID, "Mercanc" & ChrW(237) & "a en tr" & ChrW(225) & "nsito", "traTransito", Sub() AbrirTransito(), "")
        Separador(miCONSOLID)
        Dim miCONSOLID_AL As New ToolStripMenuItem("Traspasos entre almacenes")
        Item(miCONSOLID_AL, "Solicitud", "traEaSolicitud", Sub() AbrirSolicitudTraspaso(), "")
        Item(miCONSOLID_AL, "Surtir", "traEaSurtir", Sub() AbrirSurtirTraspaso(), "")
        Item(miCONSOLID_AL, "Recepci" & ChrW(243) & "n", "traEaRecepcion", Sub() AbrirRecepcionTraspaso(), "")
        Item(miCONSOLID_AL, "Devoluci" & ChrW(243) & "n", "traEaDevolucion", Sub() AbrirDevolucionTraspaso(), "")
        Separador(miCONSOLID_AL)
        Item(miCONSOLID_AL, "Consulta de traspasos", "traEaConsulta", Sub() AbrirConsultaTraspasos(), "")
        ' The separator before "Consulta de traspasos" is removed here if nothing remains above or
        ' below it.
        LimpiarSeparadoresSobrantes(miCONSOLID_AL.DropDownItems)
        AgregarSubmenu(miCONSOLID, miCONSOLID_AL)
        ' Traspaso multisucursal: solicitud, surtir, recepción y devolución; la
        ' consulta los une.
        Dim miCONSOLID_CU As New ToolStripMenuItem("Traspaso multisucursal")
        Item(miCONSOLID_CU, "Solicitud", "traMsSolicitud", Sub() AbrirSolicitudMs(), "")
        Item(miCONSOLID_CU, "Surtir" & " (otra sucursal)", "traMsSurtir", Sub() AbrirSurtirMs(), "")
        Item(miCONSOLID_CU, "Recepci" & ChrW(243) & "n", "traMsRecepcion", Sub() AbrirRecepcionMs(), "")
        Item(miCONSOLID_CU, "Devoluci" & ChrW(243) & "n", "traMsDevolucion", Sub() AbrirDevolucionMs(), "")
        Separador(miCONSOLID_CU)
        Item(miCONSOLID_CU, "Consulta de traspasos", "traMsConsulta", Sub() AbrirConsultaTraspasosMs(), "")
        LimpiarSeparadoresSobrantes(miCONSOLID_CU.DropDownItems)
        AgregarSubmenu(miCONSOLID, miCONSOLID_CU)

        ' Reportes de traspasos: vistas sólo de lectura.
        Dim miCON_REP As New ToolStripMenuItem("Reportes")
        Item(miCON_REP, "Trazabilidad de solicitudes", "traRepTrazabilidad", Sub() AbrirTrazabilidadTraspaso(), "")
        Item(miCON_REP, "Incidencias (faltantes y da" & ChrW(241) & "adas)", "traRepIncidencias", Sub() AbrirIncidenciasTraspaso(), "")
        AgregarSubmenu(miCONSOLID, miCON_REP)

        LimpiarSeparadoresSobrantes(miCONSOLID.DropDownItems)

        ' ----- 9. MÓDULO FISCAL -----
        Dim miFISCAL As New ToolStripMenuItem("Fiscal")
        ' Facturación directa y referenciada, por su licencia y permiso propios.
        Item(miFISCAL, "Factura directa", "fisFacturaDirecta", Sub() AbrirFacturaDirecta(), "")
        Item(miFISCAL, "Factura referenciada", "fisFacturaReferenciada", Sub() AbrirFacturaReferenciada(), "")
        ' El cambio de cliente de un TICKET.
        Item(miFISCAL, "Facturar un ticket (cambiar el cliente)", "fisFacturarCapturados", Sub() AbrirFacturaTicket(), "")
        ' Lote de capturados a facturar.
        Item(miFISCAL, "Facturar documentos capturados", "fisFacturarCapturados", Sub() AbrirFacturarCapturados(), "")
        ' Los complementos de pago PENDIENTES de las facturas PPD.
        Item(miFISCAL, "Complementos de pago pendientes", "fisComplementosPago", Sub() AbrirComplementosPago(), "")
        Separador(miFISCAL)
        ' El panel de facturas CFDI emitidas vs recibidas contra el SAT
        Item(miFISCAL, "Panel de facturas", "fisConsultaCfdi", Sub() AbrirConsultaCfdi(), "")
        ' Control de timbres.
        Item(miFISCAL, "Control de timbres", "fisTimbres", Sub() AbrirTimbres(), "")
        ' Descarga MASIVA del SAT: las emitidas y las recibidas.
        Item(miFISCAL, "Descarga masiva del SAT", "fisDescargaSat", Sub() AbrirDescargaMasivaSAT(), "")
        ' Qué impuestos lleva cada producto (IVA, IEPS, ISR retenido).
        Separador(miFISCAL)
        Item(miFISCAL, "Anexo fiscal (gu" & ChrW(237) & "a de impuestos)", "fisAnexoFiscal", Sub() AbrirAnexoFiscal(), "")
        ' Asignación masiva de impuestos por línea.
        Item(miFISCAL, "Impuestos por l" & ChrW(237) & "nea (asignaci" & ChrW(243) & "n masiva de IVA)", "fisImpuestosPorLinea", Sub() AbrirImpuestosPorLineaIva(), "")
        Item(miFISCAL, "Art" & ChrW(237) & "culos con impuestos mal configurados", "fisDiagnosticoImpuestos", Sub() AbrirDiagnosticoImpuestos(), "")
        ' Los catálogos c_ del SAT (CFDI) que consume el timbrado.
        Separador(miFISCAL)
        Item(miFISCAL, "Actualizar cat" & ChrW(225) & "logo SAT (CFDI)", "sisCatalogoSat", Sub() AbrirCatalogoSat(), "")
        LimpiarSeparadoresSobrantes(miFISCAL.DropDownItems)
        ' -----------------------------------------------  9. AYUDA---------------------------------------------------------------------
        Dim miAYUDA As New ToolStripMenuItem("Ayuda")
        ' Buscar actualizaciones
        Dim miBusActu As New ToolStripMenuItem("Buscar actualizaciones...")
        AddHandler miBusActu.Click, Sub() VerificarActualizacion()
        ' The Ayuda entries added directly like this carry no permission key. "Acerca de" is the
        ' only one that goes through Item.
        miAYUDA.DropDownItems.Add(miBusActu)

        ' Videos tutoriales dentro del sistema.
        Dim miTutoriales As New ToolStripMenuItem("Videos tutoriales...")
        AddHandler miTutoriales.Click, Sub() AbrirVideosTutoriales()
        miAYUDA.DropDownItems.Add(miTutoriales)

        ' Accesos de la barra de navegación: lo elige el usuario (sólo se listan
        ' las opciones que tiene permitidas).
        Dim miAccesos As New ToolStripMenuItem("Accesos de la barra...")
        AddHandler miAccesos.Click, Sub() AbrirAccesosBarra()
        miAYUDA.DropDownItems.Add(miAccesos)

        ' Cambiar mi contraseña: cada usuario cambia la suya.
        Dim miClave As New ToolStripMenuItem("Cambiar mi contraseña...")
        AddHandler miClave.Click, Sub() AbrirCambiarClave()
        miAYUDA.DropDownItems.Add(miClave)

        ' Unlike the other Ayuda entries, this one has a permission key ("AboutBox1").
        Item(miAYUDA, "Acerca de", "AboutBox1", Sub() AbrirAboutBox(), "")

        ' Acceso a SALIR del sistema
        miAYUDA.DropDownItems.Add("Salir", Nothing, Sub() CerrarAplicacion())

        ' ==========  ALIMENTAR EL MENÚ COMPLETO DEL SISTEMA  ==========
        ' Los menús con categoría de licencia declaran cuáles necesitan: salen
        ' únicamente si la empresa los tiene contratados, combinado con el
        ' permiso de cada opción. El catálogo completo vive en ModulosPorCategoria.
        MenuCatalogo.RegistrarLicencia(miINVENT, ModulosPorCategoria.ModulosDe("Inventarios"))
        ' Licences are attached to the top-level menus after all their items are built.
        MenuCatalogo.RegistrarLicencia(miCONSOLID, ModulosPorCategoria.ModulosDe("Traspasos"))
        MenuCatalogo.RegistrarLicencia(miFISCAL, ModulosPorCategoria.ModulosDe("Fiscal"))
        MenuCatalogo.RegistrarLicencia(miPVENTA, ModulosPorCategoria.ModulosDe("Punto de venta"))
        MenuCatalogo.RegistrarLicencia(miVENTA, ModulosPorCategoria.ModulosDe("Ventas"))
        MenuCatalogo.RegistrarLicencia(miCompra, ModulosPorCategoria.ModulosDe("Compras"))
        MenuCatalogo.RegistrarLicencia(miCXC, ModulosPorCategoria.ModulosDe("CxC-CxP"))
        MenuCatalogo.RegistrarLicencia(miTesoreria, ModulosPorCategoria.ModulosDe("Tesoreria"))
        MenuCatalogo.RegistrarLicencia(miProd, ModulosPorCategoria.ModulosDe("Produccion"))
        MenuCatalogo.RegistrarLicencia(miLOG, ModulosPorCategoria.ModulosDe("Logistica"))
        MenuCatalogo.RegistrarLicencia(miNOM, ModulosPorCategoria.ModulosDe("Nomina"))
        MenuCatalogo.RegistrarLicencia(miRH, ModulosPorCategoria.ModulosDe("Recursos Humanos"))
        MenuCatalogo.RegistrarLicencia(miCHK, ModulosPorCategoria.ModulosDe("Checadores"))

        ' ----- ACCESOS DIRECTOS -----
        ' Cada uno da acceso a una opción que vive más adentro del menú; su
        ' nombre corto lo lleva sólo la barra de accesos.
        MenuCatalogo.RegistrarAlias("acc:Empleados", "Empleados", "nomEmpleados")
        MenuCatalogo.RegistrarAlias("acc:Sincronizar", "Sincronizar", "chkDescargar")
        MenuCatalogo.RegistrarAlias("acc:PreNomina", "Pre-Nómina", "nomPrenomina")
        ' The alias target "nomReportes#dia" names an item as key#sub-key. It points at
        ' "Asistencia por sucursal" under Checadores, which is the nomReportes item with sub-key
        ' "dia". Renaming that sub-key breaks this shortcut.
        MenuCatalogo.RegistrarAlias("acc:AsistSuc", "Asist. Suc.", "nomReportes#dia")
        MenuCatalogo.RegistrarAlias("acc:Expediente", "Expediente", "rhExpediente")
        MenuCatalogo.RegistrarAlias("acc:Minutas", "Minutas", "rhMinutas")

        ' Los REPORTES definidos se cuelgan en el bloque "Reportes" de cada
        ' sección; lo que ninguna sección reclame cae en "Otros reportes" de
        ' Sistema.
        Dim miPV_REP As New ToolStripMenuItem("Reportes")
        Dim miSIS_OTROS As New ToolStripMenuItem("Otros reportes")
        ' Each entry maps a section name to its menu and its "Reportes" block. Several names can
        ' share one pair: "inventarios"/"inventario", and "cxccxp"/"cxc"/"cxp". The last tuple is
        ' the fallback for names no entry claims. This dictionary uses the default case-sensitive
        ' comparer, so a name only matches in exactly this lowercase form. "puntodeventa" points
        ' at miPV_REP, which is created empty just above and is not yet a child of miPVENTA,
        ' unlike the other report menus.
        ColgarReportesDefinidos(New Dictionary(Of String, (ToolStripMenuItem, ToolStripMenuItem)) From {
            {"ventas", (miVENTA, miVEN_REP)},
            {"compras", (miCompra, miCXP_REP)},
            {"tesoreria", (miTesoreria, miTES_REP)},
            {"inventarios", (miINVENT, miINV_REP)},
            {"inventario", (miINVENT, miINV_REP)},
            {"cxccxp", (miCXC, miCXC_REP)},
            {"cxc", (miCXC, miCXC_REP)},
            {"cxp", (miCXC, miCXC_REP)},
            {"puntodeventa", (miPVENTA, miPV_REP)},
            {"nomina", (miNOM, miNOM_REP)},
            {"checadores", (miCHK, miCHK_REP)},
            {"traspasos", (miCONSOLID, miCON_REP)}}, (miCATALOGO, miSIS_OTROS))

        ' ========  ORDEN DE LAS SECCIONES EN LA BARRA  ========
        ' Inventarios, Traspasos y Fiscal arriba, y al final Réplica, Sistema y
        ' Ayuda. El orden se guarda en el catálogo y es el que la barra imprime.
        Dim ORDEN_BARRA As New List(Of ToolStripItem)
        ' Sections appear on the bar in the order they are added to this list, not the order they
        ' were built. For example, Checadores comes before Nómina here. Each one needs its
        ' category to be available.
        If ModulosPorCategoria.CategoriaDisponible("Inventarios") Then ORDEN_BARRA.Add(miINVENT)
        If ModulosPorCategoria.CategoriaDisponible("Traspasos") Then ORDEN_BARRA.Add(miCONSOLID)
        If ModulosPorCategoria.CategoriaDisponible("Fiscal") Then ORDEN_BARRA.Add(miFISCAL)
        If ModulosPorCategoria.CategoriaDisponible("Punto de venta") Then ORDEN_BARRA.Add(miPVENTA)
        If ModulosPorCategoria.CategoriaDisponible("Ventas") Then ORDEN_BARRA.Add(miVENTA)
        If ModulosPorCategoria.CategoriaDisponible("Compras") Then ORDEN_BARRA.Add(miCompra)
        If ModulosPorCategoria.CategoriaDisponible("CxC-CxP") Then ORDEN_BARRA.Add(miCXC)
        If ModulosPorCategoria.CategoriaDisponible("Tesoreria") Then ORDEN_BARRA.Add(miTesoreria)
        If ModulosPorCategoria.CategoriaDisponible("Produccion") Then ORDEN_BARRA.Add(miProd)
        If ModulosPorCategoria.CategoriaDisponible("Logistica") Then ORDEN_BARRA.Add(miLOG)
        If ModulosPorCategoria.CategoriaDisponible("Checadores") Then ORDEN_BARRA.Add(miCHK)
        If ModulosPorCategoria.CategoriaDisponible("Nomina") Then ORDEN_BARRA.Add(miNOM)
        If ModulosPorCategoria.CategoriaDisponible("Recursos Humanos") Then ORDEN_BARRA.Add(miRH)
        ' Réplica, Sistema and Ayuda are added with no category check. They still pass the
        ' real-items filter below.
        ORDEN_BARRA.Add(miRED)
        ORDEN_BARRA.Add(miCATALOGO)
        ORDEN_BARRA.Add(miAYUDA)
        ' The order is recorded before the empty sections are dropped. The catalog therefore keeps
        ' every section in this list, including ones that end up with no visible options.
        MenuCatalogo.RegistrarOrdenBarra(ORDEN_BARRA)

        ' Sólo se pegan a la barra las secciones que conservan opciones reales.
        Me.menu.Items.AddRange(ORDEN_BARRA.Where(Function(i) TypeOf i IsNot ToolStripMenuItem OrElse TieneItemsReales(CType(i, ToolStripMenuItem))).ToArray())
        ' Botón de Navegación al FRENTE de la barra, después del AddRange y sin
        ' limpiar separadores, para que ni el orden ni la poda lo afecten.
        Me.menu.Items.Insert(0, Navegacion.CrearBoton(Me))
        ' The form is an MDI container, so Windows Forms merges the menus of MDI child forms into
        ' this MainMenuStrip.
        Me.MainMenuStrip = menu

        ' Barra de accesos directos a las opciones del menú.
        ConstruirBarraAccesos()

        ' Estado con semáforo en la parte inferior
        ConstruirBarraEstado()

        ' The status bar is added before the access bar and the menu. The final docking of the
        ' three bars relies on this sequence of Controls.Add calls.
        Me.Controls.Add(barraEstado)

        ' Barra de acceso rápido: después de StatusStrip para dockearse justo
        ' encima de la barra de estado.
        Me.Controls.Add(barraAccesos)

        ' WhatsApp Business (Meta): se prepara su parte de la barra de estado.
        PrepararWhatsApp()

        ' El menú se agrega AL FINAL, después de la barra de accesos y la de
        ' estado, para que reciba el DOCK SUPERIOR y quede arriba del todo.
        Me.Controls.Add(menu)

        ' ----- Tema (imagen y color) -----
        AddHandler Me.Load, AddressOf TELTAREL.Tema.Aplicar
        ' Shown handlers run in the order they are attached. AplicarPleno runs first, then the
        ' no-server notice, the update check, the remote-support report and AplicarFotoEscuela.
        ' Load, which carries Tema.Aplicar, fires before any of them.
        AddHandler Me.Shown, AddressOf TELTAREL.Tema.AplicarPleno
        ' This starts in the constructor, before Load and Shown have fired.
        AvisoMercanciaHermana.Iniciar(Me)
        ' Aviso cuando no hay conexión con el servidor.
        AddHandler Me.Shown, AddressOf TELTAREL.Offline.AvisoSinServidor.Atender
        ' Revisa si hay versión nueva del sistema. Si no hay conexión
        ' simplemente no ocurre nada.
        AddHandler Me.Shown, AddressOf TELTAREL.ActualizacionAuto.VerificarSiProcede

        ' Reporta en segundo plano el soporte remoto de la terminal.
        AddHandler Me.Shown, Sub()
                                 ' The report runs on a thread-pool task. The Shown handler
                                 ' returns at once, and nothing awaits the task, so the window
                                 ' does not wait for the result.
                                 Task.Run(Sub() ClienteApi.ReportarSoporteRemoto())
                             End Sub

        AddHandler Me.Shown, AddressOf AplicarFotoEscuela
    End Sub
End Class
