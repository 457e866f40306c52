Imports Npgsql

Public Module PerfilesDeFabrica

    ' Todo perfil recibe en su primer arranque los formularios de la seccion
    ' General (base comun) mas los propios del rol.
    Private ReadOnly Base() As String = {"AboutBox1", "impresoraConfig", "basculaConfig", "conexionServidor", "temaVisualConfig"}

    ' El gerente recibe todos los formularios menos los de renta del conteo: esa
    ' herramienta temporal es detectada por esta lista (no por haber estado en
    ' alguna vez en otro perfil, que seria una regla fragil).
    Public ReadOnly PerfilesQueElGerenteNoCubre() As String = {"CONTEO"}

    ' Herramientas de consulta: reimprimir un documento, exportar y los cuadros
    ' de suma. Todo perfil las hereda porque solo leen (y respetan sus propios
    ' permisos); al gerente le llegan por el universal.
    Public ReadOnly HerramientasDeConsulta() As String = {"consReimprimir", "consExportar", "consSumas"}

    ''' <summary>
    ''' A value type, so reading an element of List(Of PerfilFabrica) yields a copy. Changes to a
    ''' stored entry need a local variable and a write-back.
    ''' </summary>
    Private Structure PerfilFabrica
        Public Codigo As String
        Public Descripcion As String
        Public PantallaInicio As String
        ''' <summary>
        ''' Names as in sis_formularios.nombre_formulario. Duplicates do no harm, because seeding
        ''' applies Distinct and ON CONFLICT.
        ''' </summary>
        Public Permisos() As String
    End Structure

    ''' <summary>
    ''' Rebuilds the whole list on every call and is called twice per Asegurar run. Order matters:
    ''' ENCARGADO_ALMACEN reads four earlier profiles, SUPERVISOR_TOUCH is widened after that, and
    ''' GERENTE, added last, unions all earlier ones.
    ''' </summary>
    Private Function Definiciones() As List(Of PerfilFabrica)
        Dim lista As New List(Of PerfilFabrica)

        ' Perfil temporal, no se borra para no afectar a quien ya lo tenga: un
        ' capturista que pasa informacion del conteo al sistema.
        lista.Add(New PerfilFabrica With {.Codigo = "CONTEO", .Descripcion = "Ayudante de conteo (temporal)", .PantallaInicio = "MENU", .Permisos = {"invFisicoConteo"}})

        ' La caja manda: todo lo que afecta el efectivo (saldos iniciales,
        ' retiros, entregas a la caja general, arqueos y pagos a proveedores de
        ' caja menor) vive en la caja; el cajero no lo ve. El supervisor de caja
        ' supervisa y autoriza lo que cruza corte o efectivo.
        lista.Add(New PerfilFabrica With {
            .Codigo = "CAJERO",
            .Descripcion = "Cajero (punto de venta)",
            .PantallaInicio = "PUNTO_VENTA",
            .Permisos = {"posVenta", "posCaja", "cxpPedidoHermana", "turOperar", "turConsult" & "ar"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "SUPERVISOR_CAJA",
            .Descripcion = "Supervisor de caja",
            .PantallaInicio = "PUNTO_VENTA",
            .Permisos = {"posVenta", "posCaja", "posCajaMovimiento", "posCajaCobros", "posCajaMovimientosConsulta", "posCajaMovimientoCancelar", "posCortesCaja", "posDevoluciones", "posCancelarDevolucion", "posVentaCancelar", "posHistorialCancelaciones", "posTurnosAbiertos", "posCerrarTurnoSupervision", "posAbrirTurnoSinClave", "posCerrarTurnoSinClave", "posCreditoSinClave", "posSurtidores", "posCandados", "posGestorDocumentos", "gtoConceptos", "posCajaGeneral", "posArqueoCaja", "posArqueosConsulta", "sisPoliticaCaja", "posVerCosto", "posPrecioMargen", "posAbrirCajon", "posCajaPagoProveedores", "posRevisionContingencia", "posReabrirCorte", "autorizaSupervisor", "sisAutorizaciones", "posOrdenesSitio", "posClienteListaPrecio"}
        })
        ' Supervisor de flujo, para una computadora dedicada de caja/supervision
        ' (escritorio, mas cajas que punto de venta): supervisa lo que pasa por
        ' las cajas sin aumentar caros ni mirar el costo. No vende por su cuenta
        ' y no abre turnos; de los pagos a proveedores y los cobros a credito
        ' solo toca los de fuera del sistema, y si a mano un cortesito de propina,
        ' pero revisa los pagos y los ingresos de tesoreria, reemborsa y expide
        ' las facturas capturadas (sin crear nuevas, que es contador o administrativo).
        lista.Add(New PerfilFabrica With {
            .Codigo = "SUPERVISOR_TOUCH",
            .Descripcion = "Supervisor de cajas (escritorio touch, no vende)",
            .PantallaInicio = "SUPERVISOR_TOUCH",
            .Permisos = {"posCaja", "posCajaMovimiento", "posCajaCobros", "posCajaMovimientosConsulta", "posCajaMovimientoCancelar", "posCortesCaja", "posDevoluciones", "posCancelarDevolucion", "posVentaCancelar", "posHistorialCancelaciones", "posTurnosAbiertos", "posCerrarTurnoSupervision", "posAbrirTurnoSinClave", "posCerrarTurnoSinClave", "posSurtidores", "posGestorDocumentos", "gtoConceptos", "posCajaGeneral", "posArqueoCaja", "posArqueosConsulta", "posVerCosto", "posAbrirCajon", "posCajaPagoProveedores", "cxpPago", "cxcCobranza", "cxpPagoFuera", "cxcCobroFuera", "posRevisionContingencia", "posCorregirCorte", "posReabrirCorte", "autorizaSupervisor", "sisAutorizaciones", "posOrdenesSitio", "posArticulos", "posConsultaVentas", "posConsultaTodosMovimientosVenta", "fisFacturarCapturados", "fisCancelarCfdi", "tesPagosDelDia", "tesReasignarCuentaPago", "cxpCompra", "cxpPedidoHermana", "invMerma", "invMermaInversa", "invTraspasoAlmacen", "invExistenciasGrupo", "invAjusteCosto", "invMisMovimientos", "cxcEstadoCuenta", "cxcCancelarCobro", "cxcCambiarFormaPago", "cxpEstadoCuenta", "cxpCancelarPago", "cxcCancelarCargo", "cxpCancelarCargo", "cxpDevoluciones", "cxpCancelarDevolucionCompra", "gtoConsulta", "gtoCancelar", "posCatalogoGeneral", "posCatalogoProveedores", "posProveedores", "posClientes", "posCatalogoClientes", "posClienteListaPrecio"}
        })
        ' ALMACEN is not among the profiles merged into ENCARGADO_ALMACEN and SUPERVISOR_TOUCH;
        ' its forms reach other profiles only through GERENTE.
        lista.Add(New PerfilFabrica With {
            .Codigo = "ALMACEN",
            .Descripcion = "Almacenista",
            .PantallaInicio = "MENU",
            .Permisos = {"invMovimiento", "invMerma", "invMermaInversa", "invConsultaMovimientos", "invKardex", "invTraspasoAlmacen", "invConvertir", "invRepExistenciaCostoAlmacen", "invRepFaltantes", "invFisicoConteo", "invPreinventario", "traEaSolicitud", "traEaSurtir", "traEaRecepcion", "traEaConsulta", "traTransito", "traMsSolicitud", "traMsSurtir", "traMsRecepcion", "traMsConsulta", "traEaDevolucion", "traMsDevolucion", "posCatalogoGeneral", "invExistenciasGrupo"}
        })
        ' Almacenista puro de bodega: recibe y captura compras recibidas, y mueve
        ' el inventario; no crea pedidos de compra ni trabaja traslados, taller o
        ' relojes (eso es de los perfiles mas grandes).
        lista.Add(New PerfilFabrica With {
            .Codigo = "ALMACENISTA",
            .Descripcion = "Almacenista de bodega (compras e inventarios)",
            .PantallaInicio = "ALMACEN",
            .Permisos = {"cxpCompra", "cxpCancelarCompra", "cxpPedidoHermana", "invMerma", "invMermaInversa", "invTraspasoAlmacen", "invMovimiento", "invMisMovimientos", "proProducirTactil", "impresoraConfig"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "INVENTARIOS",
            .Descripcion = "Encargado de inventarios",
            .PantallaInicio = "MENU",
            .Permisos = {"invInventarioFisico", "invFisicoConteo", "invFisicoResolver", "invContadores", "invCiclosConteo", "invRepFisico", "invAyudantesConteo", "invPreinventario", "invMovimiento", "invMerma", "invMermaInversa", "invConsultaMovimientos", "invKardex", "invTraspasoAlmacen", "invRepExistenciaCostoAlmacen", "invRepExistenciaCostoSucursal", "invRepFaltantes", "invRepMultiUnidad", "invConvertir", "invProcImpuestosFamilia", "invProcNombresCortos", "posAcomodarMatriz", "invProcPuntosReorden", "invProcSinVenta", "invRevisarUnidades", "invAjusteCosto", "invRecalcularCosto", "invCorregirUnidadCompra", "invAuditoriaExistencias", "invAuditoriaRecomponer", "sisProcesosEjecutados", "posArticulos", "posCatalogoGeneral", "posLineas", "posImportarImagenes", "posGruposArticulos", "posMarcas", "posUnidades", "posAgrupadores", "posTiposProducto", "traEaConsulta", "traMsConsulta", "traRepIncidencias", "traRepTrazabilidad", "traTransito", "invExistenciasGrupo"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "COMPRAS",
            .Descripcion = "Compras",
            .PantallaInicio = "MENU",
            .Permisos = {"cxpDocPedido", "invProcSinVenta", "cxpDocOrdenEntrada", "cxpDocAplicacionOrden", "cxpCompra", "cxpConsultaPedidos", "cxpPedidosBajoStock", "cxpRegenerarProveedores", "cxpConsultaOrdenesEntrada", "cxpConsultaCompras", "cxpConsultaAplicaciones", "cxpConsultaTodosMovimientos", "cxpSeguimiento", "cxpDevoluciones", "cxpCancelarDevolucionCompra", "cxpSaldarPedido", "cxpRepPendientes", "cxpRepPorProveedor", "cxpRepPorArticulo", "cxpJuntaProveedor", "posProveedores", "posCatalogoProveedores", "posGruposProveedores", "posArticulos", "posCatalogoGeneral", "invExistenciasGrupo"}
        })
        ' Mostrador: vende desde la computadora de oficina, cotiza, arma y surte
        ' hermanas, pero no cancela documentos ni toca el historial de cambios.
        ' No autoriza su propia venta a credito; el jefe de ventas y el supervisor
        ' si.
        Dim ventasMostrador() As String = {"posDocCotizacion", "posDocPedido", "posDocRemision", "posConsultaCotizaciones", "posConsultaPedidosVenta", "posConsultaRemisiones", "posConsultaVentas", "posRepPendientesVenta", "posVentaContado", "posClientes", "posCatalogoClientes", "posClienteListaPrecio", "posVendedores", "posListasPrecios", "posZonas", "posGruposClientes", "invExistenciasGrupo"}
        lista.Add(New PerfilFabrica With {
            .Codigo = "VENTAS",
            .Descripcion = "Ventas (mostrador)",
            .PantallaInicio = "MENU",
            .Permisos = ventasMostrador
        })
        ' Jefe de ventas: todo lo del mostrador mas autorizar ventas a credito
        ' (avalando en lugar del supervisor), el gestor de documentos, cancelar
        ' cualquier movimiento de venta y los reportes (que sin costo solo toca el
        ' gerente).
        lista.Add(New PerfilFabrica With {
            .Codigo = "VENTAS_JEFE",
            .Descripcion = "Jefe de ventas",
            .PantallaInicio = "MENU",
            .Permisos = ventasMostrador.Concat(New String() {"posVentaCredito", "posGestorDocumentos", "posConsultaTodosMovimientosVenta", "posRepPorCliente", "venHistorialCliente", "venUltimosPreciosArticulo", "posRepVentasPorArticulo", "posRepAntiguedadSaldosCliente", "posPromociones", "posVerCosto", "posPrecioMargen", "posCatalogoGeneral", "posArticulos", "sisTablero"}).ToArray()
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "TESORERIA",
            .Descripcion = "Tesoreria",
            .PantallaInicio = "MENU",
            .Permisos = {"tesBancos", "tesMovimientos", "tesConciliacion", "tesRepositorios", "tesComisionesTerminal", "tesCobrosTerminal", "posCuentasContables", "tesArqueo", "posArqueosConsulta", "gtoAlta", "gtoConceptos", "gtoFamilias", "gtoConsulta", "gtoCancelar"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "PRODUCCION",
            .Descripcion = "Produccion",
            .PantallaInicio = "MENU",
            .Permisos = {"proOrdenAlta", "proOrdenConsulta", "proCentrosTrabajo", "proRecetas", "proProducirTactil"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "CXC",
            .Descripcion = "Cobranza a clientes",
            .PantallaInicio = "MENU",
            .Permisos = {"cxcCobranza", "cxcCancelarCobro", "cxcCambiarFormaPago", "cxcReprogramar", "cxcCargo", "cxcCancelarCargo", "cxcAnticipo", "cxcBonificacion", "cxcAjusteSaldo", "cxcCobroFuera", "cxcChequeDevuelto", "cxcEstadoCuenta", "cxcConceptos", "cxcRepMovimientos", "cxcRepPorCliente", "cxcRepAnticipos", "cxcRepConsecutivo", "posClientes", "posCatalogoClientes", "posRepAntiguedadSaldosCliente", "autorizaCXC", "autorizaSupervisor", "whaBandeja", "whaConversaciones", "whaConsentimiento"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "CXP",
            .Descripcion = "Pagos a proveedores",
            .PantallaInicio = "MENU",
            .Permisos = {"cxpPago", "cxpCancelarPago", "cxpReprogramar", "cxpCargo", "cxpCancelarCargo", "cxpAnticipo", "cxpBonificacion", "cxpAjusteSaldo", "cxpPagoFuera", "cxpChequeDevuelto", "cxpEstadoCuenta", "cxpRepMovimientos", "cxpRepPagosPorProveedor", "cxpRepAnticipos", "cxpRepConsecutivo", "cxpRepAntiguedadSaldos", "posProveedores", "posCatalogoProveedores", "posCajaPagoProveedores", "sisEnlacesPendientes", "hermanasMovimientos", "autorizaCXP", "autorizaSupervisor"}
        })
        Dim logisticaOficina() As String = {"logEmbarqueAlta", "logEmbarqueConsulta", "logEmbarqueGasto", "logCheckIn", "logOrdenTaller", "logTallerPedido", "logTallerServicioExterno", "logVehiculos", "logChoferes", "logPuntosRevision", "logVencimientos", "logEstatusOrdenTaller", "logTalleresExternos"}
        lista.Add(New PerfilFabrica With {
            .Codigo = "LOGISTICA",
            .Descripcion = "Logistica (embarques y taller)",
            .PantallaInicio = "MENU",
            .Permisos = logisticaOficina
        })
        ' Jefe de logistica: agenda, cancela embarques y ordenes de taller, pide
        ' embarques con agente externo y lleva las remisiones y facturas del grupo.
        lista.Add(New PerfilFabrica With {
            .Codigo = "LOGISTICA_JEFE",
            .Descripcion = "Jefe de logistica",
            .PantallaInicio = "MENU",
            .Permisos = logisticaOficina.Concat(New String() {"logEmbarqueCancelar", "logEmbarqueTercero", "logEmbarqueFacturar", "logOrdenTallerCancelar"}).ToArray()
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "FACTURACION",
            .Descripcion = "Facturacion electronica",
            .PantallaInicio = "MENU",
            .Permisos = {"fisFacturaDirecta", "fisFacturaReferenciada", "fisFacturarCapturados", "fisComplementosPago", "fisConsultaCfdi", "fisEnviarCfdiCorreo", "fisAnexoFiscal", "fisImpuestosPorLinea", "fisDiagnosticoImpuestos", "fisReglasRetencion", "fisCancelarCfdi", "fisFacturaGlobal", "fisAnticipoCfdi", "fisDescargaSat", "fisEfirmaGuardar", "fisTimbres", "posProveedores", "posCatalogoProveedores", "posArticulos", "posDocFactura", "posDocFacturaRef", "posConsultaFacturas", "posClientes", "posCatalogoClientes", "sisCatalogoSat", "whaBandeja", "whaConversaciones", "whaConsentimiento"}
        })
        ' Maquila: el maquilador trabaja desde su sucursal; la oficina arma los
        ' envios y cierra los embarques, que comparten el embarque y el material
        ' (punta a punta).
        Dim maquilaOficina() As String = {"maqEnvio", "maqRecepcion", "maqDevolucion", "maqConsulta", "maqRepSaldos", "maqRepRendimiento"}
        lista.Add(New PerfilFabrica With {
            .Codigo = "MAQUILA",
            .Descripcion = "Maquila (produccion externa)",
            .PantallaInicio = "MENU",
            .Permisos = maquilaOficina
        })
        ' Jefe de maquila: deja los acuerdos con proveedores-maquiladores, cancela
        ' embarques completos y recetas, y captura cuantas piezas quedan buenas de
        ' cada envio (para calcular mermas y rendimientos).
        lista.Add(New PerfilFabrica With {
            .Codigo = "MAQUILA_JEFE",
            .Descripcion = "Jefe de maquila",
            .PantallaInicio = "MENU",
            .Permisos = maquilaOficina.Concat(New String() {"maqMaquiladores", "maqCancelarRecepcion", "maqPrecios", "proRecetas"}).ToArray()
        })

        ' Encargado de almacen: concentra los perfiles de maniobras de bodega (lo
        ' que de otra forma requeria ser inventariador, maquilador y productor a
        ' la vez).
        Dim almacen() As String = lista _
            .Where(Function(p) p.Codigo = "ALMACENISTA" OrElse p.Codigo = "INVENTARIOS" _
                OrElse p.Codigo = "MAQUILA_JEFE" OrElse p.Codigo = "PRODUCCION") _
            .SelectMany(Function(p) p.Permisos) _
            .Concat(New String() {"invCostoSinClave", "cxpConsultaCompras"}).Distinct().ToArray()
        ' almacen holds whatever ALMACENISTA, INVENTARIOS, MAQUILA_JEFE and PRODUCCION carry at
        ' that point, so those four must be added earlier. A missing one raises no error; its
        ' forms are simply absent. The same array is merged into SUPERVISOR_TOUCH further down.
        lista.Add(New PerfilFabrica With {
            .Codigo = "ENCARGADO_ALMACEN",
            .Descripcion = "Encargado de almacen (bodega, inventarios y maquila)",
            .PantallaInicio = "MENU",
            .Permisos = almacen
        })

        ' El perfil de supervision de escritorio ve y mueve todo lo que esta en
        ' bodega o en maquila (computadoras de escritorio dispares): incorpora los
        ' renglones operativos de la bodega y la maquila.
        Dim idxEncargado = lista.FindIndex(Function(p) p.Codigo = "SUPERVISOR_TOUCH")
        ' PerfilFabrica is a Structure, so lista(idxEncargado) returns a copy, and the change on
        ' the next line reaches the list only through the write-back below. FindIndex returns -1
        ' when there is no SUPERVISOR_TOUCH entry, and lista(-1) then throws, so that profile must
        ' be added earlier in this function.
        Dim encargado = lista(idxEncargado)
        encargado.Permisos = encargado.Permisos.Concat(almacen).Distinct().ToArray()
        ' Without this assignment the widened list stays on the local copy, and SUPERVISOR_TOUCH
        ' is seeded with its short list only.
        lista(idxEncargado) = encargado

        ' Recursos humanos y nomina: el jefe de nomina cierra y reabre nominas;
        ' recursos humanos no ve sueldos.
        Dim nomina() As String = {"nomEmpleados", "nomVerSueldos", "nomPrenomina", "nomConceptos", "nomCatalogos", "nomPrestamos", "nomFaltantesCaja", "nomAdelantos", "nomVacacionesPermisos", "nomRecibos", "nomReportes", "rhTiposIncidencia", "rhDocumentoTipos", "rhExpediente", "rhDocumentosPorVencer", "rhMinutas", "rhJornadas", "rhVacacionesLey", "rhCreditos", "rhHistorialLaboral", "rhAutorizaciones", "chkConsulta", "chkDescargar", "chkHomologar", "chkReportes"}
        lista.Add(New PerfilFabrica With {
            .Codigo = "NOMINA",
            .Descripcion = "Recursos humanos y nomina",
            .PantallaInicio = "MENU",
            .Permisos = nomina
        })
        ' nomVerSueldos is the form left out here. Among the definitions only NOMINA, NOMINA_JEFE
        ' and, by inheritance, GERENTE carry it.
        lista.Add(New PerfilFabrica With {
            .Codigo = "RECURSOS_HUMANOS",
            .Descripcion = "Recursos humanos (sin acceso a sueldos)",
            .PantallaInicio = "MENU",
            .Permisos = {"nomEmpleados", "nomCatalogos", "nomVacacionesPermisos", "nomReportes", "rhTiposIncidencia", "rhDocumentoTipos", "rhExpediente", "rhDocumentosPorVencer", "rhMinutas", "rhJornadas", "rhRequisitosPuesto", "rhTurnos", "rhVacacionesLey", "rhAutorizaciones", "rhHistorialLaboral", "rhVacantes", "rhEntrevista", "rhEntrevistadores", "rhBancoPreguntas", "rhPerfilPuesto", "chkConsulta", "chkHomologar", "chkReportes"}
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "NOMINA_JEFE",
            .Descripcion = "Jefe de nomina",
            .PantallaInicio = "MENU",
            .Permisos = nomina.Concat(New String() {"nomCerrarNomina", "nomReabrirNomina", "nomConfigSucursal", "nomFiscal", "rhRequisitosPuesto", "rhTurnos", "autorizaSupervisor"}).ToArray()
        })
        lista.Add(New PerfilFabrica With {
            .Codigo = "CHECADORES",
            .Descripcion = "Checadores (relojes y asistencia)",
            .PantallaInicio = "MENU",
            .Permisos = {"chkRelojes", "chkDescargar", "chkHomologar", "chkConsulta", "chkReportes"}
        })

        ' Perfil administrador: hereda de todos los demas perfiles menos los
        ' exclusivos de cada rol, y suma lo que requiere por sofisticacion
        ' (cancelar movimientos, autorizar, esquema, usuarios, mantenimiento y
        ' auditoria). Las herramientas de consulta (reimprimir, exportar, sumas)
        ' las hereda de los demas perfiles; por eso se omiten aqui.
        Dim misc() As String = {"frmUsuarios", "permisos", "sisPerfiles", "posEmpresas", "configuracionEmpresa", "crudSucursales", "posAlmacenes", "posFolios", "posImpuestos", "posMonedas", "posTiposDocumento", "posCajas", "posFormasPago", "sisCasillasIniciales", "sisPlantillasTicket", "sisHermanas"}
        ' A form listed here stays in GERENTE even if it is removed from every other profile.
        ' Overlaps with inherited forms are removed by Distinct below.
        Dim especialesGerente() As String = {"autorizaSupervisor", "autorizaGerencial", "sisAutorizaciones", "posArticulos", "posCatalogoGeneral", "posCortesCaja", "posCajaMovimientosConsulta", "posCajaGeneral", "posHistorialCancelaciones", "posCorregirCorte", "posReabrirCorte", "posRevisionContingencia", "sisSoporteRemoto", "sisSoporteVerClave", "posArqueoCaja", "posArqueosConsulta", "tesArqueo", "tesArqueoAjuste", "posVentaCancelar", "posCancelarDevolucion", "cxcCancelarCobro", "cxcCambiarFormaPago", "cxpCancelarPago", "cxpCancelarDevolucionCompra", "posGestorDocumentos", "posPromociones", "posVerCosto", "posPrecioMargen", "sisEnlacesEmpresa", "sisEnlacesPendientes", "hermanasMovimientos", "sisEstadoSincronizacion", "posConsultaVentas", "posConsultaTodosMovimientosVenta", "posRepPorCliente", "venHistorialCliente", "venUltimosPreciosArticulo", "posRepVentasPorArticulo", "posRepPendientesVenta", "posRepAntiguedadSaldosCliente", "invConsultaMovimientos", "invKardex", "invRepExistenciaCostoSucursal", "invRepExistenciaCostoAlmacen", "invRepFaltantes", "invRepFisico", "invAjusteExistencia", "invExistenciasGrupo", "invAuditoriaHermanas", "invAuditoriaExistencias", "invAuditoriaRecomponer", "invProcImpuestosFamilia", "invProcNombresCortos", "posAcomodarMatriz", "invProcPuntosReorden", "invProcSinVenta", "invRevisarUnidades", "invAjusteCosto", "invRecalcularCosto", "invCorregirUnidadCompra", "cxcEstadoCuenta", "cxcRepMovimientos", "cxpEstadoCuenta", "cxpRepMovimientos", "cxpRepAntiguedadSaldos", "traRepIncidencias", "traRepTrazabilidad", "maqConsulta", "maqRepSaldos", "maqRepRendimiento", "gtoConsulta", "tesMovimientos", "tesAuditoriaDinero", "sisBitacoraGeneral", "sisAuditoriaCatalogos", "sisProcesosEjecutados", "posReporteFolios", "cxpCancelarCompra", "tesPolizas", "tesComisionesTerminalEditar", "tesReasignarCuentaPago", "tesRepositoriosAjenos", "tesPagosProgramados", "tesPagosDelDia", "tesMetasPago", "respAvisoDiario", "tesProyectos", "nomReportes", "nomRecibos", "chkReportes", "chkConsulta", "whaEventos", "whaBandeja", "whaConversaciones", "whaConsentimiento", "whaPlantillas", "whaCanales", "whaCanalesTodos", "keplerEnviar", "keplerConfig"}
        ' This query is lazy and reads lista when ToArray runs below, before GERENTE is added. A
        ' profile added after GERENTE would never reach it. Only CONTEO is skipped, but its single
        ' form still reaches GERENTE because ALMACEN and INVENTARIOS also list invFisicoConteo.
        Dim delGerente = lista _
            .Where(Function(p) Not PerfilesQueElGerenteNoCubre.Contains(p.Codigo)) _
            .SelectMany(Function(p) p.Permisos)
        ' autorizaCXC and autorizaCXP also arrive through CXC and CXP; naming them here keeps
        ' GERENTE covered if those profiles drop them. The misc forms appear in no other profile.
        lista.Add(New PerfilFabrica With {
            .Codigo = "GERENTE",
            .Descripcion = "Gerente de sucursal",
            .PantallaInicio = "MENU",
            .Permisos = especialesGerente.Concat(delGerente).Concat({"autorizaCXC", "autorizaCXP"}).Concat(misc).Distinct().ToArray()
        })

        Return lista
    End Function

    ''' <summary>
    ''' Runs the seeding first and then the one-time steps in this order. The grant steps copy from
    ''' rows that exist at that moment, including the ones the seeding just added. Each part can run
    ''' again: profiles are looked up before insert, grants use ON CONFLICT DO NOTHING, and each
    ''' migration checks its marker.
    ''' </summary>
    Public Sub Asegurar(ByVal cn As NpgsqlConnection)
        For Each perfil In Definiciones()
            Dim id As Integer = 0
            ' citext compares case-insensitively, so a stored code "cajero" is taken as CAJERO and
            ' no second profile is created.
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_perfiles WHERE codigo=@c::citext LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@c", perfil.Codigo)
                Dim existente = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when no row matches and DBNull for a NULL id. Both
                ' leave id at 0, which the next step treats as "create the profile".
                If existente IsNot Nothing AndAlso Not IsDBNull(existente) Then id = CInt(existente)
            End Using

            If id = 0 Then
                ' New profiles get es_sistema true, which keeps them under the seeding and under
                ' the migrations that filter on es_sistema. All of them get es_administrador
                ' false, GERENTE included.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_perfiles (codigo,descripcion,pantalla_inicio,es_administrador,es_sistema) VALUES (@c, @d, @p, false, true)", cn)
                    cmd.Parameters.AddWithValue("@c", perfil.Codigo)
                    cmd.Parameters.AddWithValue("@d", perfil.Descripcion)
                    cmd.Parameters.AddWithValue("@p", perfil.PantallaInicio)
                    cmd.ExecuteNonQuery()
                    id = CInt(CompatibilidadPg.LastInsertedId(cmd))
                End Using
            Else
                ' Las definiciones de perfiles viven en codigo: la fabrica solo
                ' arma los que el programa trae; se detiene respetando los propios
                ' de la empresa y los que su duenio ya modifico.
                Dim esSistema As Boolean
                Using cmd As New NpgsqlCommand("SELECT es_sistema FROM sis_perfiles WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    esSistema = CBool(cmd.ExecuteScalar())
                End Using
                ' Profiles with es_sistema false get no seeding at all. For existing profiles,
                ' descripcion and pantalla_inicio are never updated; only new profiles take them
                ' from the definition.
                If Not esSistema Then Continue For
            End If

            ' Siembra los permisos base la primera vez; despues respeta todo lo
            ' que el usuario modifico. El perfil CONTEO es temporal: no hereda la
            ' base comun por un solo formulario.
            Dim deBase() As String = If(perfil.Codigo = "CONTEO", perfil.Permisos, perfil.Permisos.Concat(Base).Distinct().ToArray())
            ' ON CONFLICT DO NOTHING leaves existing rows as they are, so a form the user set to
            ' puede_abrir false stays closed. A deleted row is inserted again on the next run,
            ' because this runs on every call for profiles with es_sistema true. Names with no row
            ' in sis_formularios are skipped without error and are picked up on a later run once
            ' the form exists. The citext cast makes the match case-insensitive.
            Using cmdP As New NpgsqlCommand("INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir)
SELECT @p, f.id, true FROM sis_formularios f WHERE f.nombre_formulario = ANY(@n::citext[])
ON CONFLICT DO NOTHING", cn)
                cmdP.Parameters.Add("@p", NpgsqlTypes.NpgsqlDbType.Integer).Value = id
                cmdP.Parameters.AddWithValue("@n", deBase)
                cmdP.ExecuteNonQuery()
            End Using
        Next

        ' Retira de los perfiles sembrados los permisos que salieron de la lista
        ' Base (articulos y catalogo del sistema en general). Solo toca perfiles
        ' de sistema y corre una sola vez: despues el usuario manda por su
        ' cuenta.
        RetirarPermisosQueSalieronDeBase(cn)
        ' Y al cajero le retira lo que ahora concede la caja: el cajero no opera
        ' la caja (saldo inicial, retiros, entregas, pagos de caja), la supervisa.
        RetirarDelCajeroLoQueDaLaCaja(cn)
        ' Herramientas de consulta (reimprimir, exportar, cuadros de suma): las
        ' reciben todos los perfiles menos el capturista temporal, una sola vez.
        ConcederHerramientasDeConsulta(cn)
        ' Comprar del mostrador a precio especial en los perfiles de oficina.
        ConcederListaPrecioAClientesEnOficina(cn)
        ' Y a los supervisores: el cajero no la lleva, el supervisor si.
        ConcederListaPrecioASupervisores(cn)
        ' Reabrir un corte al perfil que ya sabe corregirlo.
        ConcederReabrirCorteAQuienCorrige(cn)
        ' Poder capturar cobros y pagos hechos fuera del sistema, al perfil que
        ' ya cobra o paga en el dia a dia.
        ConcederFueraDelSistemaAQuienCobraOPaga(cn)
    End Sub

    ' ----------------------------------------------------------------------
    ' Permisos de travesteado (migracion en codigo): los cobros y pagos hechos
    ' fuera del sistema (cxcCobroFuera, cxpPagoFuera) se le dan a los perfiles
    ' que ya cobran o pagan en el dia a dia, para que puedan travestearse a
    ' eso; no al jefe de cobranza ni al contador, que revisan pero no se
    ' travestean a cobros ni a pagos.
    ' ----------------------------------------------------------------------
    Private Sub ConcederFueraDelSistemaAQuienCobraOPaga(ByVal cn As NpgsqlConnection)
        Dim renglones As Integer
        Try
            ' Only a row with exitosa=true stops the step; a recorded failure does not. If a
            ' lookup inside the Try fails, the step is skipped for this run with nothing recorded
            ' and is tried again next time. The other migration methods follow the same guard.
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20261118")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
            ' Both forms must exist. With only one, the step returns without a marker and waits
            ' for a later run.
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_formularios WHERE nombre_formulario IN ('cxcCobroFuera','cxpPagoFuera')", cn)
                If CLng(c.ExecuteScalar()) < 2 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        ' Each source form maps to its own target: cxcCobranza gives cxcCobroFuera and cxpPago
        ' gives cxpPagoFuera. Only source rows with puede_abrir true count. No profile code is
        ' filtered, so any profile, system or business-made, holding a source form gets its
        ' target.
        Using c As New NpgsqlCommand("INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir)
SELECT DISTINCT pp.perfil_id, fn.id, true
FROM sis_perfil_permisos pp
JOIN sis_formularios fo ON fo.id = pp.formulario_id
JOIN sis_formularios fn ON (fo.nombre_formulario = 'cxcCobranza' AND fn.nombre_formulario = 'cxcCobroFuera')
                        OR (fo.nombre_formulario = 'cxpPago' AND fn.nombre_formulario = 'cxpPagoFuera')
WHERE pp.puede_abrir
ON CONFLICT DO NOTHING", cn)
            ' ExecuteNonQuery counts only rows actually inserted. With three profiles holding
            ' cxcCobranza, one of which already has cxcCobroFuera, renglones is 2 and the marker
            ' reads "(2 filas)".
            renglones = c.ExecuteNonQuery()
        End Using

        ' The marker is written only after the grant. An exception in the grant is not caught: it
        ' leaves no marker, propagates out of Asegurar and stops the steps after this one, so the
        ' step runs again next time. Running the grant again adds nothing twice because of ON
        ' CONFLICT DO NOTHING.
        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20261118")
            c.Parameters.AddWithValue("@d", "Permisos cxcCobroFuera/cxpPagoFuera a los perfiles que ya cobran o pagan (" & renglones & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    ' Permiso nuevo al ano de salir (migracion en codigo): al perfil que ya
    ' corrige cortes (posCorregirCorte) se le da tambien reabrirlos
    ' (posReabrirCorte), en lugar de tocar los catalogos criticos de la
    ' siembra. Una sola vez, respetando lo que el negocio ya decidio.
    ' ----------------------------------------------------------------------
    Private Sub ConcederReabrirCorteAQuienCorrige(ByVal cn As NpgsqlConnection)
        Dim renglones As Integer
        Try
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20261109")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_formularios WHERE nombre_formulario='posReabrirCorte'", cn)
                If CLng(c.ExecuteScalar()) = 0 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        ' Every profile with posCorregirCorte open gets posReabrirCorte, whether system or
        ' business-made. Among the definitions those are SUPERVISOR_TOUCH and GERENTE, and both
        ' already list posReabrirCorte.
        Using c As New NpgsqlCommand("INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir)
SELECT DISTINCT pp.perfil_id, fn.id, true
FROM sis_perfil_permisos pp
JOIN sis_formularios fo ON fo.id = pp.formulario_id AND fo.nombre_formulario = 'posCorregirCorte'
CROSS JOIN sis_formularios fn
WHERE fn.nombre_formulario='posReabrirCorte' AND pp.puede_abrir
ON CONFLICT DO NOTHING", cn)
            renglones = c.ExecuteNonQuery()
        End Using

        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20261109")
            c.Parameters.AddWithValue("@d", "Permiso posReabrirCorte a los perfiles que ya corrigen cortes (" & renglones & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    ' Permiso nuevo al ano de salir (migracion en codigo): a los supervisores
    ' se les da comprar del mostrador a precio especial. El cajero no lleva,
    ' porque vende la mercancia que no puede regalar; el supervisor si.
    ' ----------------------------------------------------------------------
    Private Sub ConcederListaPrecioASupervisores(ByVal cn As NpgsqlConnection)
        Dim renglones As Integer
        Try
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20261029")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_formularios WHERE nombre_formulario='posClienteListaPrecio'", cn)
                If CLng(c.ExecuteScalar()) = 0 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        ' A profile qualifies only with posClientes or posCatalogoClientes open, plus one of the
        ' two supervisor codes or SUPERVISOR_TOUCH as home screen. SUPERVISOR_CAJA lists neither
        ' source form, so it gains nothing here unless one was added to it; its definition already
        ' carries posClienteListaPrecio.
        Using c As New NpgsqlCommand("INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir)
SELECT DISTINCT pp.perfil_id, fn.id, true
FROM sis_perfil_permisos pp
JOIN sis_formularios fo ON fo.id = pp.formulario_id AND fo.nombre_formulario IN ('posClientes','posCatalogoClientes')
JOIN sis_perfiles pe ON pe.id = pp.perfil_id
CROSS JOIN sis_formularios fn
WHERE fn.nombre_formulario='posClienteListaPrecio' AND pp.puede_abrir
  AND (pe.codigo IN ('SUPERVISOR_TOUCH','SUPERVISOR_CAJA') OR COALESCE(pe.pantalla_inicio,'') = 'SUPERVISOR_TOUCH')
ON CONFLICT DO NOTHING", cn)
            renglones = c.ExecuteNonQuery()
        End Using

        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20261029")
            c.Parameters.AddWithValue("@d", "Permiso posClienteListaPrecio a los perfiles de supervisor (" & renglones & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    ' Permiso nuevo al ano de salir (migracion en codigo): a los perfiles de
    ' oficina que atienden en mostrador se les da comprar a precio especial
    ' (posClienteListaPrecio), para no regalar material; al cajero (que vende
    ' la mercancia no regalable) y al supervisor no se les da.
    ' ----------------------------------------------------------------------
    Private Sub ConcederListaPrecioAClientesEnOficina(ByVal cn As NpgsqlConnection)
        Dim renglones As Integer
        Try
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20261028")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_formularios WHERE nombre_formulario='posClienteListaPrecio'", cn)
                If CLng(c.ExecuteScalar()) = 0 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        ' COALESCE is needed here: NULL NOT IN (...) yields NULL and would drop every profile
        ' without a home screen. SUPERVISOR_CAJA is excluded through its PUNTO_VENTA home screen,
        ' not by code. There is no es_sistema filter.
        Using c As New NpgsqlCommand("INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir)
SELECT DISTINCT pp.perfil_id, fn.id, true
FROM sis_perfil_permisos pp
JOIN sis_formularios fo ON fo.id = pp.formulario_id AND fo.nombre_formulario IN ('posListasPrecios','posClientes','posCatalogoClientes')
JOIN sis_perfiles pe ON pe.id = pp.perfil_id
CROSS JOIN sis_formularios fn
WHERE fn.nombre_formulario='posClienteListaPrecio' AND pp.puede_abrir
  AND pe.codigo NOT IN ('CAJERO','SUPERVISOR_TOUCH','CONTEO')
  AND COALESCE(pe.pantalla_inicio,'') NOT IN ('SUPERVISOR_TOUCH','PUNTO_VENTA')
ON CONFLICT DO NOTHING", cn)
            renglones = c.ExecuteNonQuery()
        End Using

        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20261028")
            c.Parameters.AddWithValue("@d", "Permiso posClienteListaPrecio conservado en perfiles de oficina (" & renglones & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    ' Permiso nuevo al ano de salir (migracion en codigo): las herramientas
    ' de consulta (reimprimir un documento, exportar y los cuadros de suma)
    ' se conceden a todos los perfiles menos el capturista temporal. Se
    ' ejecuta una sola vez, cuando ya estan los tres formularios en la base,
    ' y solo agrega lo que falta: lo demas queda marcado por el usuario.
    ' ----------------------------------------------------------------------
    Private Sub ConcederHerramientasDeConsulta(ByVal cn As NpgsqlConnection)
        Dim renglones As Integer
        Try
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20261021")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        ' This check sits outside the Try, so a failing query propagates to the caller instead of
        ' skipping the step. COUNT(*) counts rows, so the check assumes one row per name. With
        ' fewer than three rows the step returns without a marker and is tried again on the next
        ' run.
        Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_formularios WHERE nombre_formulario = ANY(@n::citext[])", cn)
            c.Parameters.AddWithValue("@n", HerramientasDeConsulta)
            If CLng(c.ExecuteScalar()) < HerramientasDeConsulta.Length Then Return
        End Using

        ' No es_sistema filter: every profile except CONTEO gets the three forms, including those
        ' created by the business. Existing rows, even with puede_abrir false, are kept as they
        ' are.
        Using c As New NpgsqlCommand("INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir)
SELECT pe.id, f.id, true FROM sis_perfiles pe CROSS JOIN sis_formularios f
WHERE pe.codigo <> 'CONTEO' AND f.nombre_formulario = ANY(@n::citext[])
ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@n", HerramientasDeConsulta)
            renglones = c.ExecuteNonQuery()
        End Using

        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20261021")
            c.Parameters.AddWithValue("@d", "Herramientas de consulta (reimprimir, exportar, sumas) concedidas a los perfiles (" & renglones & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    ' Cambio de regla (migracion en codigo): "la caja manda". Lo que afecta el
    ' efectivo (saldo inicial, retiros, entregas y pagos de caja) lo opera la
    ' caja; el cajero no. Se le quitan al perfil CAJERO los permisos que ahora
    ' concede la caja. Corre una sola vez.
    ' ----------------------------------------------------------------------
    Private Sub RetirarDelCajeroLoQueDaLaCaja(ByVal cn As NpgsqlConnection)
        Dim renglones As Integer
        Try
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20260925")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        ' Rows are removed whatever their puede_abrir. The CAJERO definition lists none of these
        ' five forms, so the seeding in Asegurar does not add them back. Listing one there again
        ' would restore it on every later run.
        Using c As New NpgsqlCommand("DELETE FROM sis_perfil_permisos pp
USING sis_perfiles pe, sis_formularios f
WHERE pp.perfil_id = pe.id AND pp.formulario_id = f.id
  AND pe.codigo = 'CAJERO' AND pe.es_sistema = true
  AND f.nombre_formulario = ANY(@n::citext[])", cn)
            c.Parameters.AddWithValue("@n", New String() {"posCajaMovimiento", "posCajaCobros", "posDevoluciones", "posAbrirCajon", "posCajaPagoProveedores"})
            renglones = c.ExecuteNonQuery()
        End Using

        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20260925")
            c.Parameters.AddWithValue("@d", "La caja manda: se retiran del perfil CAJERO los permisos que ahora concede la caja (" & renglones & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    ' Cambio de regla (migracion en codigo): posArticulos y posCatalogoGeneral
    ' salieron de la lista Base comun; se retiran de los perfiles que solo los
    ' traian por la Base, respetando los cambios propios de cada empresa.
    ' Corre una sola vez.
    ' ----------------------------------------------------------------------
    Private Sub RetirarPermisosQueSalieronDeBase(ByVal cn As NpgsqlConnection)
        Dim retirados As Integer
        Try
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
                c.Parameters.AddWithValue("@v", "P20260902")
                If CLng(c.ExecuteScalar()) > 0 Then Return
            End Using
        Catch ex As Exception
            Return
        End Try

        retirados = 0
        For Each perfil In Definiciones()
            ' Keeps only the names the definition does not list itself. FACTURACION lists
            ' posArticulos but not posCatalogoGeneral, so only posCatalogoGeneral is removed from
            ' it. INVENTARIOS lists both and is skipped, and CAJERO lists neither and loses both.
            Dim deBase() As String = (New String() {"posArticulos", "posCatalogoGeneral"}).Where(Function(x) Not perfil.Permisos.Contains(x)).ToArray()
            If deBase.Length = 0 Then Continue For
            ' Only profiles with es_sistema true and a code from Definiciones are touched;
            ' profiles created by the business keep both forms.
            Using c As New NpgsqlCommand("DELETE FROM sis_perfil_permisos pp
USING sis_perfiles pe, sis_formularios f
WHERE pp.perfil_id = pe.id AND pp.formulario_id = f.id
  AND pe.codigo = @c::citext AND pe.es_sistema = true
  AND f.nombre_formulario = ANY(@n::citext[])", cn)
                c.Parameters.AddWithValue("@c", perfil.Codigo)
                c.Parameters.AddWithValue("@n", deBase)
                retirados += c.ExecuteNonQuery()
            End Using
        Next

        Using c As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            c.Parameters.AddWithValue("@v", "P20260902")
            c.Parameters.AddWithValue("@d", "Se retiran posArticulos y posCatalogoGeneral de los perfiles que solo los traian por la lista Base (" & retirados & " filas)")
            c.ExecuteNonQuery()
        End Using
    End Sub

End Module
