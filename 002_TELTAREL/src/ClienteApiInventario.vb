Imports System.Text.Json

''' <summary>Las llamadas de las pantallas de tesoreria, inventarios, traspasos, produccion y maquila que no tenia ninguna pieza de ClienteApi.</summary>
Partial Public Module ClienteApi

#Region "Tesoreria"

    ''' <summary>Catalogo de bancos; con soloActivos quedan fuera los inactivos.</summary>
    Public Function ObtenerBancos(soloActivos As Boolean) As DataTable
        Return ApiTabla($"/api/bancos?soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    ''' <summary>Alta (id 0) o cambio de un banco; devuelve su id.</summary>
    Public Function GuardarBanco(id As Integer, claveSat As String, nombre As String, razonSocial As String, activo As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/bancos", New With {.Id = id, .ClaveSat = claveSat, .Nombre = nombre, .RazonSocial = razonSocial, .Activo = activo})?.Id, 0)
    End Function

    Public Function ObtenerBancosParaSucursal() As DataTable
        Return ApiTabla("/api/sucursales/bancos-para-combo")
    End Function

    ''' <summary>Movimientos con tarjeta del periodo; modo es el indice de BancosTerminalesPos.ModoMovimientosTarjeta y un filtro en Nothing no filtra.</summary>
    Public Function ObtenerMovimientosTarjeta(desde As Date, hasta As Date, modo As Integer, sucursalId As Integer?, cajaId As Integer?,
                                              formaPagoId As Integer?, repositorioId As Integer?) As DataTable
        Dim ruta = $"/api/terminales/movimientos-tarjeta?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&modo={modo}"
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        If cajaId.HasValue Then ruta &= $"&cajaId={cajaId.Value}"
        If formaPagoId.HasValue Then ruta &= $"&formaPagoId={formaPagoId.Value}"
        If repositorioId.HasValue Then ruta &= $"&repositorioId={repositorioId.Value}"
        Return ApiTabla(ruta)
    End Function

    ''' <summary>Pagos con tarjeta del periodo que se pueden mover de cuenta; sucursal o caja 0 no filtran.</summary>
    Public Function ListarPagosParaReasignar(desde As Date, hasta As Date, sucursalId As Integer, cajaId As Integer) As DataTable
        Return ApiTabla($"/api/pagos/reasignar?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&cajaId={cajaId}")
    End Function

    Public Function ObtenerDestinosDePago(pagoId As Long) As List(Of DestinoPagoDTO)
        Return ApiGet(Of List(Of DestinoPagoDTO))($"/api/pagos/{pagoId}/destinos")
    End Function

    Public Sub ReasignarCuentaDePago(pagoId As Long, terminalId As Integer?, repositorioId As Integer, motivo As String)
        ApiPost(Of BooleanResponseDTO)("/api/pagos/reasignar", New With {.PagoId = pagoId, .TerminalId = terminalId, .RepositorioId = repositorioId,
                                                                         .Motivo = motivo, .UsuarioId = Sesion.UsuarioActualID})
    End Sub

    Public Function ObtenerPolizas(desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/contabilidad/polizas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerDetallePoliza(polizaId As Long) As DataTable
        Return ApiTabla($"/api/contabilidad/poliza/{polizaId}/detalle")
    End Function

    ''' <summary>Proyectos; con soloAbiertos, los que aun aceptan gastos.</summary>
    Public Function ObtenerProyectos(soloAbiertos As Boolean) As List(Of ProyectoDTO)
        Return ApiGet(Of List(Of ProyectoDTO))($"/api/proyectos?abiertos={soloAbiertos.ToString().ToLowerInvariant()}")
    End Function

    Public Function ObtenerGastosProyecto(proyectoId As Integer) As List(Of GastoProyectoDTO)
        Return ApiGet(Of List(Of GastoProyectoDTO))($"/api/proyectos/{proyectoId}/gastos")
    End Function

    ''' <summary>Guarda el proyecto a nombre del usuario de la sesion y devuelve su id.</summary>
    Public Function GuardarProyecto(proyecto As ProyectoDTO) As Integer
        proyecto.UsuarioId = Sesion.UsuarioActualID
        Return If(PostearJson(Of ProyectoDTO, IdResponseDTO)("/api/proyectos/guardar", proyecto)?.Id, 0)
    End Function

    ''' <summary>Cobros de terminal sin documento de los ultimos dias.</summary>
    Public Function ObtenerCobrosTerminalHuerfanos(dias As Integer) As List(Of CobroTerminalDTO)
        Return ApiGet(Of List(Of CobroTerminalDTO))($"/api/terminal/huerfanos?dias={dias}")
    End Function

    Public Sub AmarrarCobroTerminal(cobroId As Long, documentoId As Long)
        ApiPost(Of CobroTerminalDTO)("/api/terminal/cobro/amarrar", New With {.CobroId = cobroId, .DocumentoId = documentoId})
    End Sub

    ''' <summary>Recibe el deposito de una empresa hermana; devuelve el id del documento que lo asienta.</summary>
    Public Function ConfirmarBandejaHermana(id As Long, req As ResolverBandejaRequestDTO) As Long
        Return If(PostearJson(Of ResolverBandejaRequestDTO, DocumentoIdResponseDTO)($"/api/hermanas/bandeja/{id}/confirmar", req)?.DocumentoId, 0L)
    End Function

    Public Sub RechazarBandejaHermana(id As Long, motivo As String)
        PostearJson(Of ResolverBandejaRequestDTO, ResultadoSimpleDTO)($"/api/hermanas/bandeja/{id}/rechazar", New ResolverBandejaRequestDTO With {.Motivo = motivo})
    End Sub

    ''' <summary>Recibe un envio de dinero con lo contado, a nombre del usuario de la sesion.</summary>
    Public Function RecibirEnvioDinero(envioId As Long, contado As Decimal, motivo As String) As RecepcionDineroResultadoDTO
        Return ApiPost(Of RecepcionDineroResultadoDTO)($"/api/tesoreria/envios/{envioId}/recibir", New With {.Contado = contado, .Motivo = motivo, .UsuarioId = Sesion.UsuarioActualID})
    End Function

    Public Function ObtenerCuentasContablesParaCombo() As DataTable
        Return ApiTabla("/api/contabilidad/cuentas-para-combo")
    End Function

    Public Function ObtenerCuentasContables() As DataTable
        Return ApiTabla("/api/contabilidad/cuentas")
    End Function

    ''' <summary>Alta (id 0) o cambio de una cuenta contable; devuelve su id.</summary>
    Public Function GuardarCuentaContable(id As Integer, codigo As String, nombre As String, naturaleza As String, tipoCuenta As String,
                                          aceptaMovimientos As Boolean, codigoAgrupadorSat As String, parentId As Integer?, activo As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/contabilidad/cuenta/guardar", New With {.Id = id, .Codigo = codigo, .Nombre = nombre, .Naturaleza = naturaleza,
            .TipoCuenta = tipoCuenta, .AceptaMovimientos = aceptaMovimientos, .CodigoAgrupadorSat = codigoAgrupadorSat, .ParentId = parentId, .Activo = activo})?.Id, 0)
    End Function

    Public Sub EliminarCuentaContable(id As Integer)
        ApiPost(Of Object)("/api/contabilidad/cuenta/eliminar", New With {.Id = id})
    End Sub

    ''' <summary>Familias de gasto; con todas, tambien las inactivas.</summary>
    Public Function ObtenerFamiliasGasto(todas As Boolean) As DataTable
        Return ApiTabla($"/api/gastos/familias?todas={todas.ToString().ToLowerInvariant()}")
    End Function

    Public Function ObtenerConceptosGasto() As DataTable
        Return ApiTabla("/api/gastos/conceptos")
    End Function

    Public Function ObtenerFamiliaGastoDetalle(id As Integer) As DataTable
        Return ApiTabla($"/api/gastos/familia/{id}")
    End Function

    ''' <summary>El codigo que el servidor propone para el siguiente registro del catalogo (familias-gasto, conceptos-gasto).</summary>
    Public Function SiguienteCodigoGasto(catalogo As String) As String
        Dim r = ApiGet(Of JsonElement)("/api/gastos/siguiente-codigo?catalogo=" & Uri.EscapeDataString(catalogo))
        Dim valor As JsonElement
        Return If(r.ValueKind = JsonValueKind.Object AndAlso r.TryGetProperty("valor", valor), valor.ToString(), "")
    End Function

    ''' <summary>Alta (id 0) o cambio de una familia de gasto; devuelve su id.</summary>
    Public Function GuardarFamiliaGasto(id As Integer, codigo As String, nombre As String, cuentaEnUtilidad As Boolean, requiereEmpleado As Boolean,
                                        activo As Boolean, empleadoObligatorio As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/gastos/familia/guardar", New With {.Id = id, .Codigo = codigo, .Nombre = nombre, .CuentaEnUtilidad = cuentaEnUtilidad,
            .RequiereEmpleado = requiereEmpleado, .Activo = activo, .EmpleadoObligatorio = empleadoObligatorio})?.Id, 0)
    End Function

    ''' <summary>Pone familia a los conceptos que no tienen; devuelve el resumen del servidor.</summary>
    Public Function ClasificarConceptosSinFamilia() As String
        Dim r = ApiPost(Of JsonElement)("/api/gastos/familias/clasificar", Nothing)
        Dim resumen As JsonElement
        Return If(r.ValueKind = JsonValueKind.Object AndAlso r.TryGetProperty("resumen", resumen), resumen.ToString(), "")
    End Function

#End Region

#Region "Inventarios y traspasos"

    Public Function ObtenerArticulosMultiUnidad() As DataTable
        Return ApiTabla("/api/reportes-inventario/articulos-multi-unidad")
    End Function

    Public Function ObtenerMercanciaEnTransito() As DataTable
        Return ApiTabla("/api/traspasos/en-transito")
    End Function

    ''' <summary>Traspasa la cantidad de un articulo de un almacen a otro a nombre del usuario de la sesion; devuelve el id del documento.</summary>
    Public Function RegistrarTraspasoAlmacen(articuloId As Integer, almacenOrigenId As Integer, almacenDestinoId As Integer, cantidad As Decimal, concepto As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/inventario/traspaso-almacen", New With {.ArticuloId = articuloId, .AlmacenOrigenId = almacenOrigenId,
            .AlmacenDestinoId = almacenDestinoId, .Cantidad = cantidad, .UsuarioId = Sesion.UsuarioActualID, .Concepto = concepto})?.DocumentoId, 0L)
    End Function

    ''' <summary>Entrada o salida de inventario del tipo de documento dado, a nombre del usuario de la sesion; devuelve el id del documento.</summary>
    Public Function RegistrarMovimientoInventario(tipoDocumentoCodigo As String, sucursalId As Integer, almacenId As Integer,
                                                  lineas As List(Of LineaMovimientoInventarioDTO), observaciones As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/inventario/movimiento", New With {.TipoDocumentoCodigo = tipoDocumentoCodigo, .SucursalId = sucursalId,
            .AlmacenId = almacenId, .UsuarioId = Sesion.UsuarioActualID, .Lineas = lineas, .Observaciones = observaciones, .IntentoId = Guid.NewGuid().ToString()})?.DocumentoId, 0L)
    End Function

    ''' <summary>Articulos activos del almacen para el ajuste de existencia, con su existencia del sistema.</summary>
    Public Function BuscarArticulosParaAjuste(almacenId As Integer, filtro As String) As List(Of AjusteRenglonDTO)
        Return If(ApiGet(Of List(Of AjusteRenglonDTO))($"/api/inventario/ajuste-existencia/articulos?almacenId={almacenId}&filtro={Uri.EscapeDataString(If(filtro, ""))}"), New List(Of AjusteRenglonDTO)())
    End Function

    Public Function ObtenerUnidadesParaAjuste(articuloId As Integer) As List(Of AjusteRenglonDTO)
        Return If(ApiGet(Of List(Of AjusteRenglonDTO))($"/api/inventario/ajuste-existencia/unidades/{articuloId}"), New List(Of AjusteRenglonDTO)())
    End Function

    ''' <summary>Aplica lo contado: solo la diferencia contra el sistema genera entrada o salida.</summary>
    Public Function AplicarAjusteExistencia(almacenId As Integer, renglones As List(Of AjusteRenglonDTO), concepto As String) As List(Of AjusteResultadoDTO)
        Return If(ApiPost(Of List(Of AjusteResultadoDTO))("/api/inventario/ajuste-existencia", New With {.AlmacenId = almacenId, .Renglones = renglones,
            .Concepto = concepto, .UsuarioId = Sesion.UsuarioActualID}), New List(Of AjusteResultadoDTO)())
    End Function

    Public Function ObtenerKardex(articuloId As Integer, almacenId As Integer?, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/inventario/kardex?articuloId={articuloId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" & If(almacenId.HasValue, $"&almacenId={almacenId.Value}", ""))
    End Function

    ''' <summary>Documentos de inventario entre fechas; almacen Nothing y estatus vacio no filtran.</summary>
    Public Function ObtenerDocumentosInventario(almacenId As Integer?, desde As Date, hasta As Date, Optional estatus As String = Nothing) As DataTable
        Dim ruta = $"/api/inventario/documentos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If almacenId.HasValue Then ruta &= $"&almacenId={almacenId.Value}"
        If Not String.IsNullOrEmpty(estatus) Then ruta &= "&estatus=" & Uri.EscapeDataString(estatus)
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerDetalleDocumentoInventario(documentoId As Long) As DataTable
        Return ApiTabla($"/api/inventario/documentos/{documentoId}/detalle")
    End Function

    ''' <summary>Cancela un movimiento aplicado con su contraparte; devuelve el id del documento de cancelacion.</summary>
    Public Function CancelarMovimiento(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/inventario/movimiento/cancelar", New With {.DocumentoId = documentoId, .UsuarioId = usuarioId, .Motivo = motivo})?.DocumentoId, 0L)
    End Function

    ''' <summary>Lo que registro el usuario de la sesion (inventario, compras, produccion) entre fechas.</summary>
    Public Function ObtenerMisMovimientos(desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/inventario/mis-movimientos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerDetalleMiMovimiento(documentoId As Long) As DataTable
        Return ApiTabla($"/api/inventario/mis-movimientos/{documentoId}/detalle")
    End Function

    Public Function CancelarMiMovimiento(documentoId As Long, motivo As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/inventario/mis-movimientos/cancelar", New With {.DocumentoId = documentoId,
            .UsuarioId = Sesion.UsuarioActualID, .Motivo = motivo})?.DocumentoId, 0L)
    End Function

    ''' <summary>Almacenes activos de una sucursal (id, etiqueta "nombre (codigo)").</summary>
    Public Function ObtenerAlmacenesDeSucursalParaCombo(sucursalId As Integer) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each f As DataRow In ObtenerCatalogoGenerico("cat_almacenes", True).Rows
            If Not IsDBNull(f("sucursal_id")) AndAlso Convert.ToInt32(f("sucursal_id")) = sucursalId Then
                dt.Rows.Add(Convert.ToInt32(f("id")), f("nombre").ToString() & " (" & f("codigo").ToString() & ")")
            End If
        Next
        Return dt
    End Function

    ''' <summary>Pide mercancia para el almacen solicitante; rama EA (entre almacenes) o MS (multisucursal). Devuelve el id de la solicitud.</summary>
    Public Function CrearSolicitudTraspaso(almacenSolicitanteId As Integer, sucursalId As Integer, lineas As List(Of LineaSolicitudTraspasoDTO),
                                           observaciones As String, rama As String) As Long
        Return If(PostearJson(Of CrearSolicitudTraspasoRequestDTO, DocumentoIdResponseDTO)("/api/traspasos/solicitud", New CrearSolicitudTraspasoRequestDTO With {
            .AlmacenSolicitanteId = almacenSolicitanteId, .SucursalId = sucursalId, .UsuarioId = Sesion.UsuarioActualID, .Lineas = lineas,
            .Observaciones = observaciones, .Rama = rama})?.DocumentoId, 0L)
    End Function

    Public Function RegistrarSurtidoTraspaso(almacenSurtidorId As Integer, sucursalId As Integer, usuarioId As Integer, solicitudId As Long,
                                             lineas As List(Of LineaSurtidoTraspasoDTO), observaciones As String, rama As String) As Long
        Return If(PostearJson(Of RegistrarSurtidoRequestDTO, DocumentoIdResponseDTO)("/api/traspasos/surtido", New RegistrarSurtidoRequestDTO With {
            .AlmacenSurtidorId = almacenSurtidorId, .SucursalId = sucursalId, .UsuarioId = usuarioId, .SolicitudId = solicitudId, .Lineas = lineas,
            .Observaciones = observaciones, .Rama = rama})?.DocumentoId, 0L)
    End Function

    ''' <summary>Recibe en el almacen receptor lo enviado en un surtido; devuelve el id de la recepcion.</summary>
    Public Function RegistrarRecepcionTraspaso(almacenReceptorId As Integer, sucursalId As Integer, surtidoId As Long,
                                               lineas As List(Of LineaRecepcionTraspasoDTO), observaciones As String, rama As String) As Long
        Return If(PostearJson(Of RegistrarRecepcionRequestDTO, DocumentoIdResponseDTO)("/api/traspasos/recepcion", New RegistrarRecepcionRequestDTO With {
            .AlmacenReceptorId = almacenReceptorId, .SucursalId = sucursalId, .UsuarioId = Sesion.UsuarioActualID, .SurtidoId = surtidoId, .Lineas = lineas,
            .Observaciones = observaciones, .Rama = rama})?.DocumentoId, 0L)
    End Function

    ''' <summary>Devuelve lo recibido en una recepcion; sale del almacen que devuelve. Devuelve el id de la devolucion.</summary>
    Public Function RegistrarDevolucionTraspaso(almacenDevuelveId As Integer, sucursalId As Integer, recepcionId As Long,
                                                lineas As List(Of LineaDevolucionTraspasoDTO), observaciones As String, rama As String) As Long
        Return If(PostearJson(Of RegistrarDevolucionTraspasoRequestDTO, DocumentoIdResponseDTO)("/api/traspasos/devolucion", New RegistrarDevolucionTraspasoRequestDTO With {
            .AlmacenDevuelveId = almacenDevuelveId, .SucursalId = sucursalId, .UsuarioId = Sesion.UsuarioActualID, .RecepcionId = recepcionId, .Lineas = lineas,
            .Observaciones = observaciones, .Rama = rama})?.DocumentoId, 0L)
    End Function

    ''' <summary>Renglones de un documento del ciclo de traspaso con lo que aun les queda pendiente (y la existencia del almacen, si se da).</summary>
    Public Function ObtenerLineasPendientesSurtido(documentoId As Long, Optional almacenId As Integer? = Nothing) As DataTable
        Return ApiTabla($"/api/traspasos/{documentoId}/lineas-pendientes-surtido" & If(almacenId.HasValue, $"?almacenId={almacenId.Value}", ""))
    End Function

    Public Sub CerrarSolicitudTraspaso(solicitudId As Long, usuarioId As Integer, motivo As String)
        PostearJson(Of CerrarSolicitudRequestDTO, Object)("/api/traspasos/solicitud/cerrar", New CerrarSolicitudRequestDTO With {
            .SolicitudId = solicitudId, .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    ''' <summary>Componentes de un paquete, activos e inactivos.</summary>
    Public Function ObtenerComponentesKit(kitArticuloId As Integer) As DataTable
        Return ApiTabla($"/api/kits/{kitArticuloId}/componentes")
    End Function

    ''' <summary>Alta, cambio o reactivacion de un componente del paquete.</summary>
    Public Sub GuardarComponenteKit(kitArticuloId As Integer, componente As ComponenteKitInfo)
        PostearJson(Of GuardarComponenteKitRequestDTO, Object)("/api/kits/componentes/guardar",
            New GuardarComponenteKitRequestDTO With {.KitArticuloId = kitArticuloId, .Componente = componente})
    End Sub

    Public Sub EliminarComponenteKit(id As Long)
        ApiPost(Of Object)($"/api/kits/componentes/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>Familias (lineas) de articulo con su IVA, IEPS, imagen, orden y ambitos.</summary>
    Public Function ObtenerLineasArticuloCatalogo() As DataTable
        Return ApiTabla("/api/lineas-articulo/catalogo")
    End Function

    ''' <summary>Alta (id 0) o cambio de una familia; devuelve su id.</summary>
    Friend Function GuardarLineaArticulo(req As GuardarLineaArticuloRequestDTO) As Integer
        Return If(PostearJson(Of GuardarLineaArticuloRequestDTO, IdResponseDTO)("/api/lineas-articulo/guardar", req)?.Id, 0)
    End Function

    ''' <summary>Sube o baja la familia un lugar en el orden del punto de venta.</summary>
    Public Sub MoverLineaArticulo(id As Integer, arriba As Boolean)
        ApiPost(Of BooleanResponseDTO)($"/api/lineas-articulo/{id}/mover?arriba={arriba.ToString().ToLowerInvariant()}", Nothing)
    End Sub

    ''' <summary>Existencias del articulo en los almacenes del grupo: empresa, sucursal, almacen, existencia, apartado, disponible, nota y propia.</summary>
    Public Function ObtenerExistenciasGrupo(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/inventario/existencias-grupo/{articuloId}")
    End Function

    ''' <summary>Solicitudes de traspaso de la rama (EA o MS) entre fechas; estatus vacio no filtra.</summary>
    Public Function ObtenerSolicitudesTraspaso(rama As String, estatus As String, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/traspasos/solicitudes?rama={Uri.EscapeDataString(If(rama, ""))}&estatus={Uri.EscapeDataString(If(estatus, ""))}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>Los documentos de una solicitud: la solicitud, sus envios, recepciones, regresos y devoluciones.</summary>
    Public Function ObtenerCadenaSolicitud(solicitudId As Long) As DataTable
        Return ApiTabla($"/api/traspasos/solicitud/{solicitudId}/cadena")
    End Function

    Public Function ObtenerPanelTraspasos(dias As Integer) As DataTable
        Return ApiTabla($"/api/traspasos/panel?dias={dias}")
    End Function

    Public Function ObtenerPendientesTraspasoCaja() As PendientesTraspasoCajaDTO
        Return ApiGet(Of PendientesTraspasoCajaDTO)("/api/traspasos/pendientes-caja")
    End Function

    ''' <summary>Cancela un envio (surtido) aun no recibido; devuelve el id del documento de cancelacion.</summary>
    Public Function CancelarEnvioTraspaso(surtidoId As Long, usuarioId As Integer, motivo As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/traspasos/envio/cancelar", New With {.DocumentoId = surtidoId, .UsuarioId = usuarioId, .Motivo = motivo})?.DocumentoId, 0L)
    End Function

    Public Function ObtenerReporteTrazabilidad(desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/traspasos/reporte-trazabilidad?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>Incidencias (faltantes, danados) de los traspasos entre fechas; motivo vacio no filtra.</summary>
    Public Function ObtenerReporteIncidencias(desde As Date, hasta As Date, Optional motivo As String = Nothing) As DataTable
        Return ApiTabla($"/api/traspasos/reporte-incidencias?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
                        If(String.IsNullOrEmpty(motivo), "", "&motivo=" & Uri.EscapeDataString(motivo)))
    End Function

    Public Function ObtenerExistenciaPorAlmacen(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/inventario/existencia-por-almacen/{articuloId}")
    End Function

    Public Function ObtenerLimitesInventario(articuloId As Integer, sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/inventario/limites/{articuloId}?sucursalId={sucursalId}")
    End Function

    ''' <summary>Minimo, punto de reorden y maximo del articulo en cada almacen dado.</summary>
    Public Sub GuardarLimitesInventario(articuloId As Integer, lineas As List(Of LineaLimiteInventarioInfo))
        ApiPost(Of Object)("/api/inventario/limites", New With {.ArticuloId = articuloId, .Lineas = lineas})
    End Sub

    Public Function ObtenerUbicacionesPorSucursal(articuloId As Integer, sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/inventario/ubicaciones/{articuloId}?sucursalId={sucursalId}")
    End Function

    Public Sub GuardarUbicaciones(articuloId As Integer, lineas As List(Of LineaUbicacionInfo))
        ApiPost(Of Object)("/api/inventario/ubicaciones", New With {.ArticuloId = articuloId, .Lineas = lineas})
    End Sub

    Public Function ObtenerPreciosPorSucursal(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/precios/por-sucursal/{articuloId}")
    End Function

    Public Sub GuardarPreciosPorSucursal(articuloId As Integer, lineas As List(Of LineaPrecioSucursalInfo))
        PostearJson(Of GuardarPreciosSucursalRequestDTO, Object)("/api/precios/por-sucursal/guardar",
            New GuardarPreciosSucursalRequestDTO With {.ArticuloId = articuloId, .Lineas = lineas})
    End Sub

    ''' <summary>Costo promedio y ultimo del articulo, como se comparan con el precio de venta.</summary>
    Public Function ObtenerCostosArticulo(articuloId As Integer) As VentaBajoCostoPos.CostosArticuloDTO
        Return ApiGet(Of VentaBajoCostoPos.CostosArticuloDTO)($"/api/precios/costos/{articuloId}")
    End Function

    ''' <summary>Los precios del articulo por lista y rango de cantidad en la sucursal.</summary>
    Public Function ObtenerPreciosRango(articuloId As Integer, sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/precios/rango?articuloId={articuloId}&sucursalId={sucursalId}")
    End Function

    ''' <summary>Guarda los precios por rango; sin permitirBajoCosto el servidor rechaza un precio bajo el costo.</summary>
    Public Sub GuardarPreciosRango(articuloId As Integer, sucursalId As Integer, lineas As List(Of LineaPrecioRangoInfo), permitirBajoCosto As Boolean)
        PostearJson(Of GuardarPreciosRangoRequestDTO, Object)("/api/precios/rango/guardar", New GuardarPreciosRangoRequestDTO With {
            .ArticuloId = articuloId, .SucursalId = sucursalId, .Lineas = lineas, .PermitirBajoCosto = permitirBajoCosto})
    End Sub

    ''' <summary>Las presentaciones del articulo: de que fuentes se surte, con factor, orden, exacto y activo.</summary>
    Public Function ObtenerPaqueteConversion(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/conversiones/consumidor/{articuloId}")
    End Function

    ''' <summary>Los articulos que se surten de este (cuando el articulo es la fuente, el bulto).</summary>
    Public Function ObtenerConsumidoresDeFuente(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/conversiones/fuente/{articuloId}/consumidores")
    End Function

    ''' <summary>Alta o cambio de la presentacion: el consumidor se surte de la fuente a razon del factor.</summary>
    Public Function GuardarConversion(consumidorArticuloId As Integer, fuenteArticuloId As Integer, factorNominal As Decimal, ordenSurtido As Integer,
                                      factorExacto As Boolean, activo As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/conversiones/guardar", New With {.ConsumidorArticuloId = consumidorArticuloId,
            .FuenteArticuloId = fuenteArticuloId, .FactorNominal = factorNominal, .OrdenSurtido = ordenSurtido, .FactorExacto = factorExacto,
            .Activo = activo})?.Id, 0)
    End Function

    Public Sub EliminarConversion(id As Integer)
        ApiPost(Of Object)($"/api/conversiones/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>Avisos sobre las unidades de la presentacion (una fila "aviso" por hallazgo).</summary>
    Public Function ValidarUnidadesPresentacion(consumidorArticuloId As Integer, fuenteArticuloId As Integer) As DataTable
        Return ApiTabla($"/api/conversiones/validar-unidades?consumidorArticuloId={consumidorArticuloId}&fuenteArticuloId={fuenteArticuloId}")
    End Function

    ''' <summary>Calcula los precios de las presentaciones desde el consumidor; devuelve cuantos calculo.</summary>
    Public Function PropagarPreciosAPresentaciones(articuloId As Integer, soloVacias As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)($"/api/conversiones/{articuloId}/propagar-precios?soloVacias={soloVacias.ToString().ToLowerInvariant()}", Nothing)?.Id, 0)
    End Function

    Public Function ValidarCoherenciaFiscalGrupo(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/conversiones/{articuloId}/coherencia-fiscal")
    End Function

    ''' <summary>Copia los datos fiscales del articulo a las presentaciones de su grupo; devuelve cuantas cambio.</summary>
    Public Function PropagarFiscalAlGrupo(articuloId As Integer) As Integer
        Return If(ApiPost(Of IdResponseDTO)($"/api/conversiones/{articuloId}/propagar-fiscal", Nothing)?.Id, 0)
    End Function

    ''' <summary>Las fuentes con existencia en el almacen de las que se puede surtir el consumidor.</summary>
    Public Function ObtenerFuentesConversion(consumidorArticuloId As Integer, almacenId As Integer) As List(Of FuenteConversionInfo)
        Return If(ApiGet(Of List(Of FuenteConversionInfo))($"/api/conversiones/fuentes?consumidorArticuloId={consumidorArticuloId}&almacenId={almacenId}"),
                  New List(Of FuenteConversionInfo)())
    End Function

    ''' <summary>Abre bultos de la fuente en el almacen; devuelve lo que entro del consumidor.</summary>
    Public Function ConvertirPresentacion(fuenteArticuloId As Integer, almacenId As Integer, cantidadBultos As Decimal, usuarioId As Integer, concepto As String) As Decimal
        Return ApiPost(Of Decimal)("/api/conversiones/convertir", New With {.FuenteArticuloId = fuenteArticuloId, .AlmacenId = almacenId,
            .CantidadBultos = cantidadBultos, .UsuarioId = usuarioId, .Concepto = concepto})
    End Function

    ''' <summary>Desde cuando registra la auditoria de existencias (Nothing si nunca).</summary>
    Public Function ObtenerInicioAuditoriaExistencias() As Date?
        Dim r = ApiGet(Of JsonElement)("/api/inventario/auditoria-existencias/inicio")
        Dim fecha As JsonElement
        If r.ValueKind = JsonValueKind.Object AndAlso r.TryGetProperty("fecha", fecha) AndAlso fecha.ValueKind = JsonValueKind.String Then Return fecha.GetDateTime()
        Return Nothing
    End Function

    ''' <summary>Articulos cuya existencia no cuadra con su kardex (almacen Nothing = todos).</summary>
    Public Function ObtenerDescuadresExistencia(almacenId As Integer?, incluirSinKardex As Boolean) As DataTable
        Return ApiTabla($"/api/inventario/auditoria-existencias/descuadres?incluirSinKardex={incluirSinKardex.ToString().ToLowerInvariant()}" &
                        If(almacenId.HasValue, $"&almacenId={almacenId.Value}", ""))
    End Function

    Public Function ObtenerEvidenciaExistencia(articuloId As Integer, almacenId As Integer) As DataTable
        Return ApiTabla($"/api/inventario/auditoria-existencias/evidencia?articuloId={articuloId}&almacenId={almacenId}")
    End Function

    ''' <summary>Recompone la existencia desde el kardex con un documento de ajuste; devuelve lo que hizo.</summary>
    Public Function RecomponerExistencia(articuloId As Integer, almacenId As Integer, usuarioId As Integer, motivo As String) As AuditoriaExistenciasPos.RecomposicionResultadoDTO
        Return ApiPost(Of AuditoriaExistenciasPos.RecomposicionResultadoDTO)("/api/inventario/auditoria-existencias/recomponer",
            New With {.ArticuloId = articuloId, .AlmacenId = almacenId, .UsuarioId = usuarioId, .Motivo = motivo})
    End Function

#End Region

#Region "Produccion y maquila"

    Public Function ObtenerCentrosTrabajo() As DataTable
        Return ApiTabla("/api/produccion/centros-trabajo")
    End Function

    ''' <summary>Alta (id 0) o cambio de un centro de trabajo; devuelve su id.</summary>
    Public Function GuardarCentroTrabajo(id As Integer, codigo As String, nombre As String, tipo As String, costoHora As Decimal,
                                         descripcion As String, activo As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/produccion/centro-trabajo/guardar", New With {.Id = id, .Codigo = codigo, .Nombre = nombre, .Tipo = tipo,
                                                                                                   .CostoHora = costoHora, .Descripcion = descripcion, .Activo = activo})?.Id, 0)
    End Function

    ''' <summary>Ordenes de produccion entre fechas; sucursal Nothing y estatus Nothing no filtran.</summary>
    Public Function ObtenerOrdenesProduccion(sucursalId As Integer?, estatus As String, desde As Date, hasta As Date) As DataTable
        Dim ruta = $"/api/produccion/ordenes?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        If Not String.IsNullOrEmpty(estatus) Then ruta &= "&estatus=" & Uri.EscapeDataString(estatus)
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerDetalleOrdenProduccion(ordenId As Integer) As DataTable
        Return ApiTabla($"/api/produccion/orden/{ordenId}/detalle")
    End Function

    Public Sub TerminarOrden(ordenId As Integer, usuarioId As Integer)
        ApiPost(Of Object)("/api/produccion/orden/terminar", New With {.OrdenId = ordenId, .UsuarioId = usuarioId})
    End Sub

    Public Sub CancelarOrden(ordenId As Integer, usuarioId As Integer, motivo As String)
        ApiPost(Of Object)("/api/produccion/orden/cancelar", New With {.OrdenId = ordenId, .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    Public Function ObtenerMaquiladoresParaCombo() As DataTable
        Return ApiTabla("/api/maquila/maquiladores/para-combo")
    End Function

    ''' <summary>Envia material de un almacen propio al maquilador; devuelve el id del envio.</summary>
    Public Function RegistrarEnvioMaquila(maquiladorId As Integer, almacenOrigenId As Integer, lineas As List(Of LineaMaterialMaquilaDTO),
                                          usuarioId As Integer, observaciones As String, Optional ordenId As Integer? = Nothing) As Integer
        Return If(PostearJson(Of RegistrarEnvioMaquilaRequestDTO, IdResponseDTO)("/api/maquila/envio", New RegistrarEnvioMaquilaRequestDTO With {
            .MaquiladorId = maquiladorId, .AlmacenOrigenId = almacenOrigenId, .Lineas = lineas, .UsuarioId = usuarioId,
            .Observaciones = observaciones, .OrdenId = ordenId})?.Id, 0)
    End Function

    ''' <summary>La receta activa del articulo (id, version, cantidad_rendimiento, unidad_id, notas); vacia si no tiene.</summary>
    Public Function ObtenerRecetaPorArticulo(articuloId As Integer) As DataTable
        Return ApiTabla($"/api/produccion/receta/por-articulo/{articuloId}")
    End Function

    Public Function ObtenerLineasReceta(recetaId As Integer) As DataTable
        Return ApiTabla($"/api/produccion/receta/{recetaId}/lineas")
    End Function

    Public Function ObtenerCentrosTrabajoReceta(recetaId As Integer) As DataTable
        Return ApiTabla($"/api/produccion/receta/{recetaId}/centros-trabajo")
    End Function

    ''' <summary>Guarda la receta del articulo como su version vigente; devuelve el id de la receta.</summary>
    Public Function GuardarReceta(articuloId As Integer, cantidadRendimiento As Decimal, unidadId As Integer, lineas As List(Of LineaRecetaDTO),
                                  centrosTrabajo As List(Of CentroTrabajoRecetaDTO), notas As String) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/produccion/receta", New With {.ArticuloId = articuloId, .CantidadRendimiento = cantidadRendimiento,
            .UnidadId = unidadId, .Lineas = lineas, .CentrosTrabajo = centrosTrabajo, .Notas = notas, .UsuarioId = Sesion.UsuarioActualID})?.Id, 0)
    End Function

    ''' <summary>Borra (o da de baja, si ya se uso) la receta del articulo.</summary>
    Public Sub BorrarReceta(articuloId As Integer)
        ApiPost(Of Object)($"/api/produccion/receta/borrar/{articuloId}", Nothing)
    End Sub

    ''' <summary>Marca el articulo como de fabricacion; False si ya lo era.</summary>
    Public Function MarcarArticuloFabricado(articuloId As Integer) As Boolean
        Return If(ApiPost(Of BooleanResponseDTO)($"/api/produccion/articulo-fabricado/{articuloId}", Nothing)?.Valor, False)
    End Function

    ''' <summary>Los maquiladores con su proveedor, almacen de maquila, costo, unidad de cobro, IVA y tolerancia.</summary>
    Public Function ObtenerMaquiladores(incluirInactivos As Boolean) As DataTable
        Return ApiTabla($"/api/maquila/maquiladores?incluirInactivos={incluirInactivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function ObtenerMaquilador(maquiladorId As Integer) As MaquiladorInfoDTO
        Return ApiGet(Of MaquiladorInfoDTO)($"/api/maquila/maquilador/{maquiladorId}")
    End Function

    Public Function ObtenerAlmacenesMaquilaParaCombo() As DataTable
        Return ApiTabla("/api/maquila/almacenes-maquila")
    End Function

    ''' <summary>Proveedores con el rol dado (MAQUILA, ...) de la empresa.</summary>
    Public Function ObtenerProveedoresPorRolParaCombo(rol As String, empresaId As Integer) As DataTable
        Return ApiTabla($"/api/proveedores/por-rol/para-combo?rol={Uri.EscapeDataString(If(rol, ""))}&empresaId={empresaId}")
    End Function

    ''' <summary>Alta (id 0) o cambio de un maquilador; devuelve su id.</summary>
    Public Function GuardarMaquilador(id As Integer, proveedorId As Integer, almacenId As Integer, sucursalId As Integer, costoMaquilaDefault As Decimal,
                                      unidadCobroId As Integer?, aplicaIva As Boolean, impuestoId As Integer?, toleranciaVariacionPct As Decimal,
                                      observaciones As String, activo As Boolean) As Integer
        Return If(PostearJson(Of GuardarMaquiladorRequestDTO, IdResponseDTO)("/api/maquila/maquilador/guardar", New GuardarMaquiladorRequestDTO With {
            .Id = id, .ProveedorId = proveedorId, .AlmacenId = almacenId, .SucursalId = sucursalId, .CostoMaquilaDefault = costoMaquilaDefault,
            .UnidadCobroId = unidadCobroId, .AplicaIva = aplicaIva, .ImpuestoId = impuestoId, .ToleranciaVariacionPct = toleranciaVariacionPct,
            .Observaciones = observaciones, .Activo = activo})?.Id, 0)
    End Function

    Public Function ListarPreciosMaquila(maquiladorId As Integer, soloActivos As Boolean) As List(Of PrecioMaquilaDTO)
        Return If(ApiGet(Of List(Of PrecioMaquilaDTO))($"/api/maquila/precios?maquiladorId={maquiladorId}&soloActivos={soloActivos.ToString().ToLowerInvariant()}"),
                  New List(Of PrecioMaquilaDTO)())
    End Function

    Public Function ResolverPrecioMaquila(maquiladorId As Integer, articuloId As Integer, presentacion As String) As PrecioMaquilaResueltoDTO
        Return ApiGet(Of PrecioMaquilaResueltoDTO)($"/api/maquila/precio?maquiladorId={maquiladorId}&articuloId={articuloId}&presentacion={Uri.EscapeDataString(If(presentacion, ""))}")
    End Function

    ''' <summary>Guarda la lista de precios del maquilador completa.</summary>
    Public Sub GuardarPreciosMaquila(maquiladorId As Integer, renglones As List(Of PrecioMaquilaDTO))
        PostearJson(Of GuardarPreciosMaquilaRequestDTO, IdResponseDTO)("/api/maquila/precios/guardar",
            New GuardarPreciosMaquilaRequestDTO With {.MaquiladorId = maquiladorId, .Renglones = renglones})
    End Sub

    Public Sub EliminarPrecioMaquila(id As Integer)
        ApiPost(Of Object)("/api/maquila/precios/eliminar", New With {.Id = id})
    End Sub

    ''' <summary>Lo que la receta del producto consumiria del almacen de maquila para la cantidad recibida.</summary>
    Public Function ProponerConsumoMaquila(articuloId As Integer, cantidadRecibida As Decimal, almacenMaquilaId As Integer) As List(Of LineaConsumoMaquilaDTO)
        Return If(ApiGet(Of List(Of LineaConsumoMaquilaDTO))($"/api/maquila/proponer-consumo?articuloId={articuloId}&cantidadRecibida={cantidadRecibida.ToString(Globalization.CultureInfo.InvariantCulture)}&almacenMaquilaId={almacenMaquilaId}"),
                  New List(Of LineaConsumoMaquilaDTO)())
    End Function

    ''' <summary>El consumo propuesto desde lo que se le envio al maquilador para ese producto.</summary>
    Public Function ProponerConsumoMaquilaDeEnvios(maquiladorId As Integer, productoArticuloId As Integer, almacenMaquilaId As Integer) As List(Of LineaConsumoMaquilaDTO)
        Return If(ApiGet(Of List(Of LineaConsumoMaquilaDTO))($"/api/maquila/proponer-consumo-envios?maquiladorId={maquiladorId}&productoArticuloId={productoArticuloId}&almacenMaquilaId={almacenMaquilaId}"),
                  New List(Of LineaConsumoMaquilaDTO)())
    End Function

    Public Function ObtenerEnviosPendientesMaquila(maquiladorId As Integer, almacenMaquilaId As Integer) As List(Of EnvioPendienteMaquilaDTO)
        Return If(ApiGet(Of List(Of EnvioPendienteMaquilaDTO))($"/api/maquila/envios-pendientes?maquiladorId={maquiladorId}&almacenMaquilaId={almacenMaquilaId}"),
                  New List(Of EnvioPendienteMaquilaDTO)())
    End Function

    ''' <summary>Existencia disponible (sin lo apartado) del articulo en el almacen.</summary>
    Public Function ObtenerExistenciaDisponible(articuloId As Integer, almacenId As Integer) As Decimal
        Return ApiGet(Of Decimal)($"/api/inventario/existencia-disponible?articuloId={articuloId}&almacenId={almacenId}")
    End Function

    ''' <summary>Recibe del maquilador varios productos terminados con el consumo total de insumos.</summary>
    Public Function RegistrarRecepcionMaquilaVarios(maquiladorId As Integer, almacenPtId As Integer, productos As List(Of ProductoRecepcionMaquilaDTO),
                                                    consumo As List(Of LineaConsumoMaquilaDTO), usuarioId As Integer, observaciones As String,
                                                    ordenId As Integer?) As ResultadoRecepcionMaquilaDTO
        Return ApiPost(Of ResultadoRecepcionMaquilaDTO)("/api/maquila/recepcion", New With {.MaquiladorId = maquiladorId, .AlmacenPtId = almacenPtId,
            .Productos = productos, .Consumo = consumo, .UsuarioId = usuarioId, .Observaciones = observaciones, .OrdenId = ordenId})
    End Function

    ''' <summary>Recibe del maquilador un solo producto (la recepcion por lista manda uno por renglon).</summary>
    Public Function RegistrarRecepcionMaquila(maquiladorId As Integer, articuloId As Integer, cantidadRecibida As Decimal, almacenPtId As Integer,
                                              costoMaquilaUnitario As Decimal, consumo As List(Of LineaConsumoMaquilaDTO), usuarioId As Integer,
                                              observaciones As String, unidadId As Integer?, ordenId As Integer?, presentacion As String) As ResultadoRecepcionMaquilaDTO
        Return ApiPost(Of ResultadoRecepcionMaquilaDTO)("/api/maquila/recepcion", New RegistrarRecepcionMaquilaRequestDTO With {.MaquiladorId = maquiladorId,
            .ArticuloId = articuloId, .CantidadRecibida = cantidadRecibida, .AlmacenPtId = almacenPtId, .CostoMaquilaUnitario = costoMaquilaUnitario,
            .Consumo = consumo, .UsuarioId = usuarioId, .Observaciones = observaciones, .UnidadId = unidadId, .OrdenId = ordenId, .Presentacion = presentacion})
    End Function

    Public Function PdfRecepcionMaquila(recepcionId As Long) As Byte()
        Return ObtenerPdf($"/api/maquila/recepcion/{recepcionId}/pdf", "No se pudo armar la hoja de la recepcion.")
    End Function

    ''' <summary>Los insumos que pide la receta para la cantidad planeada y lo que falta de cada uno en el almacen de materia prima.</summary>
    Public Function ExplotarMateriales(articuloId As Integer, cantidadPlaneada As Decimal, almacenMateriaPrimaId As Integer) As List(Of FaltanteDTO)
        Return If(ApiPost(Of List(Of FaltanteDTO))("/api/produccion/explotar-materiales", New With {.ArticuloId = articuloId,
            .CantidadPlaneada = cantidadPlaneada, .AlmacenMateriaPrimaId = almacenMateriaPrimaId}), New List(Of FaltanteDTO)())
    End Function

    ''' <summary>Abre una orden de produccion; sus materiales se consumen al terminarla. Devuelve el id de la orden.</summary>
    Public Function CrearOrden(articuloId As Integer, cantidadPlaneada As Decimal, sucursalId As Integer, almacenMateriaPrimaId As Integer,
                               almacenProductoTerminadoId As Integer, usuarioId As Integer, observaciones As String) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/produccion/orden", New With {.ArticuloId = articuloId, .CantidadPlaneada = cantidadPlaneada,
            .SucursalId = sucursalId, .AlmacenMateriaPrimaId = almacenMateriaPrimaId, .AlmacenProductoTerminadoId = almacenProductoTerminadoId,
            .UsuarioId = usuarioId, .Observaciones = observaciones})?.Id, 0)
    End Function

    ''' <summary>El costo con que se propone comprar el articulo (base y neto de impuestos).</summary>
    Public Function ObtenerCostoSugeridoCompra(articuloId As Integer) As CostoSugeridoCompraDTO
        Return ApiGet(Of CostoSugeridoCompraDTO)($"/api/compras/costo-sugerido/{articuloId}")
    End Function

    ''' <summary>Los almacenes activos con sucursal a los que se puede mandar mercancia (0 = todas las sucursales).</summary>
    Public Function ObtenerAlmacenesDestinoTraspaso(Optional sucursalId As Integer = 0) As DataTable
        Return ApiTabla($"/api/inventario/almacenes-destino-traspaso?sucursalId={sucursalId}")
    End Function

    ''' <summary>Los productos con receta que se pueden producir (con existencia de insumos en el almacen, si se da).</summary>
    Public Function ObtenerProducibles(almacenId As Integer?) As DataTable
        Return ApiTabla("/api/produccion/producibles" & If(almacenId.HasValue, $"?almacenId={almacenId.Value}", ""))
    End Function

    Public Function ObtenerInsumoInfo(articuloId As Integer, almacenId As Integer) As FaltanteDTO
        Return ApiGet(Of FaltanteDTO)($"/api/produccion/insumo?articuloId={articuloId}&almacenId={almacenId}")
    End Function

    ''' <summary>Produce en el acto: consume los insumos del almacen de materia prima y da entrada al producto terminado.</summary>
    Public Function ProducirDirecto(articuloId As Integer, cantidad As Decimal, sucursalId As Integer, almacenMateriaPrimaId As Integer,
                                    almacenProductoTerminadoId As Integer, consumos As List(Of ConsumoProduccionDTO), observaciones As String,
                                    mermaKg As Decimal) As ProducirResultadoDTO
        Return ApiPost(Of ProducirResultadoDTO)("/api/produccion/producir", New With {.ArticuloId = articuloId, .Cantidad = cantidad,
            .SucursalId = sucursalId, .AlmacenMateriaPrimaId = almacenMateriaPrimaId, .AlmacenProductoTerminadoId = almacenProductoTerminadoId,
            .Consumos = consumos, .Observaciones = observaciones, .MermaKg = mermaKg})
    End Function

#End Region

End Module
