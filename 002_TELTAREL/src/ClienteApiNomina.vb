''' <summary>
''' Las llamadas de las pantallas de logistica, nomina, recursos humanos y checadores que no tenia
''' ninguna pieza de ClienteApi. El usuario que pasan las pantallas lo pone el servidor con la sesion.
''' </summary>
Partial Public Module ClienteApi

#Region "Logistica: vehiculos y choferes"

    ''' <summary>
    ''' Every DataTable reader here goes through ApiTabla, which GETs the route with ObtenerJson and
    ''' hands the DataTableJsonDTO to DataTableJson.DeJson. A non-2xx reply throws from
    ''' AsegurarExito before any table is built. A reply read from the server is mirrored with
    ''' Espejar, and the local copy can answer when the server can't be reached.
    ''' </summary>
    Public Function ObtenerVehiculos() As DataTable
        Return ApiTabla("/api/logistica/vehiculos")
    End Function

    ''' <summary>
    ''' The id goes in the path with no check, so 0 or a negative id is sent as it stands and the
    ''' server decides what to return.
    ''' </summary>
    Public Function ObtenerVehiculoDetalle(id As Integer) As DataTable
        Return ApiTabla($"/api/logistica/vehiculo/{id}")
    End Function

    ''' <summary>
    ''' Polizas are read separately from ObtenerVehiculoDetalle, so a screen that needs both makes
    ''' two GETs.
    ''' </summary>
    Public Function ObtenerPolizasVehiculo(id As Integer) As DataTable
        Return ApiTabla($"/api/logistica/vehiculo/{id}/polizas")
    End Function

    ''' <summary>Guarda la unidad (id 0 = nueva) y devuelve su id.</summary>
    Public Function GuardarVehiculo(id As Integer, placa As String, numeroEconomico As String, marca As String, modelo As String,
                                    anio As Integer?, sucursalId As Integer?, aseguradora As String, numeroPoliza As String,
                                    polizaDesde As Date, polizaHasta As Date, verificacionHasta As Date, kilometraje As Decimal,
                                    activo As Boolean, configVehicularClave As String, permisoSctTipo As String,
                                    permisoSctNumero As String, pesoBrutoVehicular As Decimal, aplicaCartaPorte As Boolean,
                                    numeroSerie As String, uso As String, propietario As String, sinPlaca As Boolean) As Integer
        ' Every argument is copied one to one into the request DTO. The three dates are not
        ' nullable, so they are always serialized, while Anio and SucursalId go out as JSON null
        ' when they are Nothing.
        Dim req As New GuardarVehiculoRequestDTO With {.Id = id, .Placa = placa, .NumeroEconomico = numeroEconomico,
            .Marca = marca, .Modelo = modelo, .Anio = anio, .SucursalId = sucursalId, .Aseguradora = aseguradora,
            .NumeroPoliza = numeroPoliza, .PolizaDesde = polizaDesde, .PolizaHasta = polizaHasta,
            .VerificacionHasta = verificacionHasta, .Kilometraje = kilometraje, .Activo = activo,
            .ConfigVehicularClave = configVehicularClave, .PermisoSctTipo = permisoSctTipo,
            .PermisoSctNumero = permisoSctNumero, .PesoBrutoVehicular = pesoBrutoVehicular,
            .AplicaCartaPorte = aplicaCartaPorte, .NumeroSerie = numeroSerie, .Uso = uso,
            .Propietario = propietario, .SinPlaca = sinPlaca}
        ' PostConMemoria gives each call a fresh X-TELTAREL-Intento id, so calling this twice
        ' after a timeout sends two separate attempts. An empty reply body makes PostearJson
        ' return Nothing, so ?.Id is Nothing and the function returns 0, the same number the
        ' caller passes for a new unit.
        Return If(PostearJson(Of GuardarVehiculoRequestDTO, IdResponseDTO)("/api/logistica/vehiculo/guardar", req)?.Id, 0)
    End Function

    Public Function ObtenerChoferesCatalogo() As DataTable
        ' Returns the whole driver catalog with no filter; for the availability view, use
        ' ObtenerChoferesConDisponibilidad instead.
        Return ApiTabla("/api/logistica/choferes")
    End Function

    Public Function ObtenerTiposFiguraTransporte() As DataTable
        ' This is the lookup the tipoFiguraClave passed to GuardarChofer is picked from.
        Return ApiTabla("/api/logistica/tipos-figura-transporte")
    End Function

    Public Function ObtenerChoferDetalle(id As Integer) As DataTable
        ' Like ObtenerVehiculoDetalle, this is a single-row read keyed by the id in the path.
        Return ApiTabla($"/api/logistica/chofer/{id}")
    End Function

    ''' <summary>Guarda el chofer (id 0 = nuevo) y devuelve su id.</summary>
    Public Function GuardarChofer(id As Integer, codigo As String, nombre As String, telefono As String, licenciaNumero As String,
                                  licenciaVigencia As Date, activo As Boolean, rfc As String, tipoFiguraClave As String) As Integer
        ' rfc and tipoFiguraClave travel with the rest of the driver data in one request, so a
        ' save always overwrites them together.
        Dim req As New GuardarChoferRequestDTO With {.Id = id, .Codigo = codigo, .Nombre = nombre, .Telefono = telefono,
            .LicenciaNumero = licenciaNumero, .LicenciaVigencia = licenciaVigencia, .Activo = activo, .Rfc = rfc,
            .TipoFiguraClave = tipoFiguraClave}
        ' Same contract as GuardarVehiculo: the new or existing id, or 0 when the reply has no
        ' body.
        Return If(PostearJson(Of GuardarChoferRequestDTO, IdResponseDTO)("/api/logistica/chofer/guardar", req)?.Id, 0)
    End Function

    Public Function ObtenerVehiculosConVencimientosProximos(diasUmbral As Integer) As DataTable
        ' diasUmbral is written into the query as a plain integer; the window itself is applied by
        ' the server. For example, 15 produces "?diasUmbral=15".
        Return ApiTabla($"/api/logistica/vehiculos-vencimientos-proximos?diasUmbral={diasUmbral}")
    End Function

    Public Function ObtenerChoferesConLicenciaProxima(diasUmbral As Integer) As DataTable
        ' Same threshold parameter as the vehicle query, applied by the server to licence expiry.
        Return ApiTabla($"/api/logistica/choferes-licencia-proxima?diasUmbral={diasUmbral}")
    End Function

#End Region

#Region "Logistica: check-in y taller"

    ''' <summary>Abre el check-in de la unidad; el servidor arma las lineas del checklist. Devuelve su id.</summary>
    Public Function IniciarCheckin(vehiculoId As Integer, choferId As Integer, sucursalId As Integer, kilometraje As Decimal,
                                   observaciones As String, usuarioId As Integer) As Integer
        ' ApiPost routes through PostearJson(Of Object, T), and System.Text.Json serializes an
        ' Object-typed value by its runtime type, so every property of the request DTO is sent.
        ' The returned id is the check-in header that the later CapturarPuntoCheckin and
        ' CerrarCheckin calls need; 0 means the reply carried no body.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/checkin", New IniciarCheckinRequestDTO With {
            .VehiculoId = vehiculoId, .ChoferId = choferId, .SucursalId = sucursalId, .Kilometraje = kilometraje,
            .Observaciones = observaciones, .UsuarioId = usuarioId})?.Id, 0)
    End Function

    Public Sub CapturarPuntoCheckin(detalleId As Integer, resultado As String, observaciones As String, usuarioId As Integer)
        ' detalleId is the id of one checklist line the server built in IniciarCheckin, not the
        ' check-in id. The reply is discarded, but a rejected capture still throws from
        ' AsegurarExito.
        ApiPost(Of Object)("/api/logistica/checkin/punto", New CapturarPuntoCheckinRequestDTO With {
            .DetalleId = detalleId, .Resultado = resultado, .Observaciones = observaciones, .UsuarioId = usuarioId})
    End Sub

    Public Sub CerrarCheckin(checkinId As Integer, usuarioId As Integer)
        ' Closing is a separate call, so the points captured before it are what the server has
        ' when it closes.
        ApiPost(Of Object)("/api/logistica/checkin/cerrar", New CerrarCheckinRequestDTO With {.CheckinId = checkinId, .UsuarioId = usuarioId})
    End Sub

    Public Function ObtenerCheckins(vehiculoId As Integer?, desde As Date, hasta As Date) As DataTable
        ' Only the day part of each date is sent; the time of day is dropped by the yyyy-MM-dd
        ' format. desde and hasta are always present in the query.
        Dim ruta = $"/api/logistica/checkins?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        ' With no vehicle the parameter is left out entirely, so the query covers every unit in
        ' the date range.
        If vehiculoId.HasValue Then ruta &= $"&vehiculoId={vehiculoId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerDetalleCheckin(checkinId As Integer) As DataTable
        ' The lines returned here carry the detalleId values that CapturarPuntoCheckin expects.
        Return ApiTabla($"/api/logistica/checkin/{checkinId}/detalle")
    End Function

    ''' <summary>Registra la orden de taller (refacciones del almacen y/o servicio externo) y devuelve su id.</summary>
    Friend Function RegistrarOrdenTaller(req As RegistrarOrdenTallerRequestDTO) As Integer
        ' The caller builds the whole DTO; it is posted unchanged and only the new order id is
        ' read back, or 0 on an empty reply.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/orden-taller", req)?.Id, 0)
    End Function

    Public Function ObtenerOrdenesTaller(vehiculoId As Integer?, estatus As String, desde As Date, hasta As Date) As DataTable
        ' Same date handling as ObtenerCheckins: both bounds always go, as day-only values.
        Dim ruta = $"/api/logistica/ordenes-taller?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If vehiculoId.HasValue Then ruta &= $"&vehiculoId={vehiculoId.Value}"
        ' An empty or Nothing status leaves the filter out, and any other value is
        ' percent-escaped. For example, "En taller" becomes "En%20taller", so spaces and
        ' ampersands cannot break the query.
        If Not String.IsNullOrEmpty(estatus) Then ruta &= "&estatus=" & Uri.EscapeDataString(estatus)
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerDetalleOrdenTaller(ordenId As Integer) As DataTable
        ' The detail rows of one order, keyed by the order id in the path.
        Return ApiTabla($"/api/logistica/orden-taller/{ordenId}/detalle")
    End Function

    Public Sub CambiarEstatusOrdenTaller(ordenId As Integer, nuevoEstatus As String, usuarioId As Integer, motivo As String)
        ' The body is an anonymous object rather than a DTO, so its property names (OrdenId,
        ' NuevoEstatus, UsuarioId, Motivo) are the JSON names the server reads; renaming one
        ' changes the request.
        ApiPost(Of Object)("/api/logistica/orden-taller/estatus",
                           New With {.OrdenId = ordenId, .NuevoEstatus = nuevoEstatus, .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    ''' <summary>Aplica al kardex una orden guardada sin aplicar; devuelve el asiento.</summary>
    Public Function AplicarOrdenTaller(ordenId As Integer, usuarioId As Integer) As Integer
        ' The number returned is the inventory entry the server wrote when applying the order, not
        ' the order id; 0 comes back when the reply has no body.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/orden-taller/aplicar", New With {.OrdenId = ordenId, .UsuarioId = usuarioId})?.Id, 0)
    End Function

    ''' <summary>Cancela la orden (si ya estaba aplicada, el servidor devuelve las piezas); devuelve el asiento de reversa.</summary>
    Public Function CancelarOrdenTaller(ordenId As Integer, usuarioId As Integer, motivo As String) As Integer
        ' As with AplicarOrdenTaller, the Id read back is the reversal entry, and motivo travels
        ' in the same anonymous body.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/orden-taller/cancelar",
                                            New With {.OrdenId = ordenId, .UsuarioId = usuarioId, .Motivo = motivo})?.Id, 0)
    End Function

    Public Function ObtenerEstatusOrdenTaller(soloActivos As Boolean) As DataTable
        ' Booleans are spelled out in lowercase, because Boolean.ToString would give "True" or
        ' "False".
        Return ApiTabla("/api/logistica/estatus-orden-taller?soloActivos=" & If(soloActivos, "true", "false"))
    End Function

    Public Function GuardarEstatusOrdenTaller(id As Integer, codigo As String, nombre As String, orden As Integer,
                                              estatusPrecedenteId As Integer?, activo As Boolean) As Integer
        ' The Id that is sent selects which status row is saved. estatusPrecedenteId Nothing is
        ' serialized as JSON null, since the shared serializer options don't skip nulls.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/estatus-orden-taller/guardar", New With {.Id = id, .Codigo = codigo,
            .Nombre = nombre, .Orden = orden, .EstatusPrecedenteId = estatusPrecedenteId, .Activo = activo})?.Id, 0)
    End Function

    Public Sub EliminarEstatusOrdenTaller(id As Integer)
        ' There is no body; PostearJson turns a Nothing body into "{}", and the id travels only in
        ' the path.
        ApiPost(Of Object)($"/api/logistica/estatus-orden-taller/eliminar/{id}", Nothing)
    End Sub

    Public Function ObtenerTalleresExternos(filtro As String, soloActivos As Boolean, soloCarretera As Boolean) As DataTable
        ' If(filtro, "") matters because Uri.EscapeDataString throws on Nothing. The filter key is
        ' therefore always present, sent empty when there is no text.
        Return ApiTabla("/api/logistica/talleres-externos?filtro=" & Uri.EscapeDataString(If(filtro, "")) &
                        "&soloActivos=" & If(soloActivos, "true", "false") & "&soloCarretera=" & If(soloCarretera, "true", "false"))
    End Function

    Public Function GuardarTallerExterno(id As Integer, codigo As String, nombre As String, proveedorId As Integer?, telefono As String,
                                         contacto As String, direccion As String, ciudad As String, estado As String, carreteraKm As String,
                                         especialidad As String, atiendeEnCarretera As Boolean, horario As String, observaciones As String,
                                         activo As Boolean) As Integer
        ' A long anonymous body; proveedorId may go out as null, and each other argument becomes a
        ' same-named JSON property.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/taller-externo/guardar", New With {.Id = id, .Codigo = codigo,
            .Nombre = nombre, .ProveedorId = proveedorId, .Telefono = telefono, .Contacto = contacto, .Direccion = direccion,
            .Ciudad = ciudad, .Estado = estado, .CarreteraKm = carreteraKm, .Especialidad = especialidad,
            .AtiendeEnCarretera = atiendeEnCarretera, .Horario = horario, .Observaciones = observaciones, .Activo = activo})?.Id, 0)
    End Function

    Public Function ObtenerArticulosRefaccion(filtro As String, almacenId As Integer) As DataTable
        ' The filter is escaped the same way as for external workshops; almacenId is always sent,
        ' even when it is 0.
        Return ApiTabla("/api/logistica/articulos-refaccion?filtro=" & Uri.EscapeDataString(If(filtro, "")) & $"&almacenId={almacenId}")
    End Function

    Public Function ObtenerAlmacenesRefacciones(sucursalId As Integer) As DataTable
        ' sucursalId goes in the path, not the query string.
        Return ApiTabla($"/api/logistica/almacenes-refacciones/{sucursalId}")
    End Function

    Public Function ObtenerAlmacenRefaccionesPorDefecto(sucursalId As Integer) As Integer
        ' Reads a single id via ApiGet; 0 when the server replies with an empty body.
        Return If(ApiGet(Of IdResponseDTO)($"/api/logistica/almacen-refacciones-default/{sucursalId}")?.Id, 0)
    End Function

    Public Function ObtenerRefaccionesParaPedido(almacenId As Integer, soloBajoMinimo As Boolean) As DataTable
        ' soloBajoMinimo is spelled out as a lowercase literal, as elsewhere in this module.
        Return ApiTabla($"/api/logistica/refacciones-para-pedido?almacenId={almacenId}&soloBajoMinimo=" & If(soloBajoMinimo, "true", "false"))
    End Function

    ''' <summary>Genera la orden de compra de refacciones al proveedor; devuelve su id.</summary>
    Public Function GenerarPedidoRefacciones(sucursalId As Integer, almacenRefaccionesId As Integer, proveedorId As Integer,
                                             lineas As List(Of LineaCompraDTO), observaciones As String, usuarioId As Integer,
                                             ordenTallerId As Integer?) As Integer
        ' lineas is passed as the same list instance, and ordenTallerId Nothing is sent as null.
        ' The new purchase order id is returned, or 0 on an empty reply.
        Return If(ApiPost(Of IdResponseDTO)("/api/logistica/pedido-refacciones", New PedidoRefaccionesRequestDTO With {
            .SucursalId = sucursalId, .AlmacenRefaccionesId = almacenRefaccionesId, .ProveedorId = proveedorId,
            .Lineas = lineas, .Observaciones = observaciones, .OrdenTallerId = ordenTallerId})?.Id, 0)
    End Function

#End Region

#Region "Checadores: importacion de la base del checador"

    Public Function ObtenerConexionChecador() As ConexionChecadorDTO
        ' ApiGet returns Nothing when the server answers with an empty body, so callers should
        ' expect a null DTO as well as a filled one.
        Return ApiGet(Of ConexionChecadorDTO)("/api/importaciones/checador/conexion")
    End Function

    Public Sub GuardarConexionChecador(conexion As ConexionChecadorDTO)
        ' The save reply is read as Object and discarded; only a failure, raised by AsegurarExito,
        ' reaches the caller.
        PostearJson(Of ConexionChecadorDTO, Object)("/api/importaciones/checador/conexion/guardar", conexion)
    End Sub

    ''' <summary>Prueba la conexion capturada, aunque no este guardada.</summary>
    Public Function ProbarConexionChecador(conexion As ConexionChecadorDTO) As ResultadoConexionChecadorDTO
        ' Posts to a different route than GuardarConexionChecador with the same DTO, so the test
        ' sees exactly what is on screen without changing the stored connection.
        Return PostearJson(Of ConexionChecadorDTO, ResultadoConexionChecadorDTO)("/api/importaciones/checador/probar-conexion", conexion)
    End Function

    Public Function AnalizarChecador() As AnalisisChecadorDTO
        ' A plain GET with no parameters; the analysis runs against whatever connection the server
        ' has saved.
        Return ApiGet(Of AnalisisChecadorDTO)("/api/importaciones/checador/analizar")
    End Function

    ''' <summary>Importa (o con Simular, solo cuenta) las tablas del checador.</summary>
    Public Function ImportarChecador(opciones As OpcionesImportacionChecadorDTO) As ResultadoImportacionChecadorDTO
        ' No client is passed to PostearJson, so the import runs on the shared client with its
        ' 100-second timeout, not on _httpImportacionLarga.
        Return PostearJson(Of OpcionesImportacionChecadorDTO, ResultadoImportacionChecadorDTO)("/api/importaciones/checador/importar", opciones)
    End Function

#End Region

#Region "Nomina: faltantes de caja"

    ''' <summary>Los faltantes de los cortes del periodo, con su estado de descuento.</summary>
    Public Function ObtenerFaltantesCaja(desde As Date, hasta As Date, soloSinAsignar As Boolean) As List(Of FaltanteCajaDTO)
        ' Both dates are sent day-only, and the flag as a lowercase literal. An empty body yields
        ' Nothing rather than an empty list.
        Return ApiGet(Of List(Of FaltanteCajaDTO))($"/api/nomina/faltantes-caja?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&soloSinAsignar=" &
                                                   If(soloSinAsignar, "true", "false"))
    End Function

    Public Function ObtenerEmpleadosFaltantes(filtro As String) As List(Of EmpleadoCajaDTO)
        ' This reads employees from the nomina route, whereas ObtenerEmpleadosParaCaja uses the
        ' caja route; the two lists are served separately.
        Return ApiGet(Of List(Of EmpleadoCajaDTO))("/api/nomina/faltantes-caja/empleados?filtro=" & Uri.EscapeDataString(If(filtro, "")))
    End Function

    ''' <summary>Los empleados activos que la caja puede elegir (vacia mientras nomina no este enlazada).</summary>
    Public Function ObtenerEmpleadosParaCaja(filtro As String) As List(Of EmpleadoCajaDTO)
        ' The filter is escaped and always present, as in the other searches here.
        Return ApiGet(Of List(Of EmpleadoCajaDTO))("/api/caja/empleados?filtro=" & Uri.EscapeDataString(If(filtro, "")))
    End Function

    Public Function ObtenerConceptosDescuento() As List(Of ConceptoDescuentoDTO)
        ' A plain GET of the discount concepts, deserialized to a list; Nothing on an empty body.
        Return ApiGet(Of List(Of ConceptoDescuentoDTO))("/api/nomina/conceptos-descuento")
    End Function

    Public Function ObtenerPoliticaCaja() As PoliticaCajaDTO
        ' The policy is read from the caja route as a single DTO, or Nothing on an empty body.
        Return ApiGet(Of PoliticaCajaDTO)("/api/caja/politica")
    End Function

    ''' <summary>Lo que falta para enlazar caja con nomina; vacio si ya estan enlazadas.</summary>
    Public Function FaltaParaEnlazarModulos() As String
        ' The reply is expected as a JSON object of strings. The shared case-insensitive option
        ' applies to properties, not dictionary keys, so the lookup below needs the key "valor"
        ' spelled exactly.
        Dim r = ApiGet(Of Dictionary(Of String, String))("/api/caja/enlace-falta")
        Dim valor As String = Nothing
        ' A null dictionary, a missing key or a null value all leave valor as Nothing, and the
        ' next line turns any of them into "".
        If r IsNot Nothing Then r.TryGetValue("valor", valor)
        Return If(valor, "")
    End Function

    ''' <summary>Descuenta el faltante al empleado (prestamo por periodos); devuelve el id del prestamo.</summary>
    Public Function AsignarFaltanteCaja(req As AsignarFaltanteRequestDTO) As Integer
        ' The returned id is the loan the server created for the discount, or 0 when the reply
        ' carries no body.
        Return If(PostearJson(Of AsignarFaltanteRequestDTO, IdResponseDTO)("/api/nomina/faltantes-caja/asignar", req)?.Id, 0)
    End Function

    ''' <summary>Deja el faltante sin descuento, con su motivo.</summary>
    Public Sub QuitarFaltanteCaja(cajaSesionId As Long, motivo As String)
        ' The assignment DTO is reused with only CajaSesionId and Motivo set, so its other
        ' properties go out at their defaults. The ResultadoSimpleDTO reply is not inspected; only
        ' a non-2xx status stops the caller.
        PostearJson(Of AsignarFaltanteRequestDTO, ResultadoSimpleDTO)("/api/nomina/faltantes-caja/quitar",
                                                                       New AsignarFaltanteRequestDTO With {.CajaSesionId = cajaSesionId, .Motivo = motivo})
    End Sub

#End Region

#Region "Logistica: embarques y fletes"

    Public Function ObtenerVehiculosConDisponibilidad(soloDisponibles As Boolean, sucursalId As Integer?) As DataTable
        ' Unlike the logistics date queries, this one starts with the flag, so the optional
        ' sucursal filter is appended with "&".
        Dim ruta = "/api/logistica/vehiculos-disponibilidad?soloDisponibles=" & If(soloDisponibles, "true", "false")
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerChoferesConDisponibilidad(soloDisponibles As Boolean) As DataTable
        ' The same lowercase boolean flag as the vehicle availability query, but without a branch
        ' filter.
        Return ApiTabla("/api/logistica/choferes-disponibilidad?soloDisponibles=" & If(soloDisponibles, "true", "false"))
    End Function

    Public Function ObtenerDocumentosDisponiblesParaEmbarque(filtro As String, soloEnvioDomicilio As Boolean) As DataTable
        ' Both the escaped filter and the flag are always present in the query.
        Return ApiTabla("/api/logistica/documentos-disponibles-embarque?filtro=" & Uri.EscapeDataString(If(filtro, "")) &
                        "&soloEnvioDomicilio=" & If(soloEnvioDomicilio, "true", "false"))
    End Function

    Public Function ObtenerSucursalesParaEmbarque() As DataTable
        ' No parameters; the server decides which branches are offered.
        Return ApiTabla("/api/logistica/sucursales-para-embarque")
    End Function

    Public Function ObtenerClientesParaEmbarque() As DataTable
        ' No parameters; the server decides which clients are offered.
        Return ApiTabla("/api/logistica/clientes-para-embarque")
    End Function

    Public Function ObtenerRfcEmpresaActiva() As String
        ' Returns Nothing when the reply body is empty, unlike FaltaParaEnlazarModulos, which
        ' coerces to "".
        Return ApiGet(Of StringResponseDTO)("/api/logistica/rfc-empresa-activa")?.Valor
    End Function

    ''' <summary>Registra el embarque con sus documentos, ubicaciones y gastos; devuelve su folio.</summary>
    Public Function RegistrarEmbarque(sucursalId As Integer, vehiculoId As Integer, choferId As Integer, fecha As Date,
                                      documentoIds As List(Of Long), observaciones As String, usuarioId As Integer,
                                      ubicaciones As List(Of UbicacionEmbarqueDTO), tipoViaje As String, transportistaTipo As String,
                                      proveedorId As Integer?, costoFleteTercero As Decimal, gastos As List(Of GastoEmbarqueDTO)) As Integer
        ' All three lists (documentoIds, ubicaciones, gastos) go in one request, so the shipment,
        ' its documents, its locations and its expenses are sent together. costoFleteTercero is
        ' always sent, even when it is 0.
        Dim req As New RegistrarEmbarqueRequestDTO With {.SucursalId = sucursalId, .VehiculoId = vehiculoId, .ChoferId = choferId,
            .Fecha = fecha, .DocumentoIds = documentoIds, .Observaciones = observaciones, .UsuarioId = usuarioId,
            .Ubicaciones = ubicaciones, .TipoViaje = tipoViaje, .TransportistaTipo = transportistaTipo, .ProveedorId = proveedorId,
            .CostoFleteTercero = costoFleteTercero, .Gastos = gastos}
        ' The Id of the reply is returned as the folio; 0 when the reply is empty.
        Return If(PostearJson(Of RegistrarEmbarqueRequestDTO, IdResponseDTO)("/api/logistica/embarque", req)?.Id, 0)
    End Function

    Public Function ObtenerEmbarques(estatus As String, desde As Date, hasta As Date) As DataTable
        ' Same shape as ObtenerOrdenesTaller without the vehicle filter: both day-only dates, plus
        ' the escaped status only when it is non-empty.
        Dim ruta = $"/api/logistica/embarques?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If Not String.IsNullOrEmpty(estatus) Then ruta &= "&estatus=" & Uri.EscapeDataString(estatus)
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerDocumentosEmbarque(embarqueId As Integer) As DataTable
        ' The documents already attached to the shipment, keyed by embarqueId in the path.
        Return ApiTabla($"/api/logistica/embarque/{embarqueId}/documentos")
    End Function

    Public Function ObtenerGastosEmbarque(embarqueId As Integer) As DataTable
        ' The expenses recorded against the shipment, keyed the same way.
        Return ApiTabla($"/api/logistica/embarque/{embarqueId}/gastos")
    End Function

    Public Function ObtenerEstadoCartaPorteEmbarque(embarqueId As Integer) As DataTable
        ' The carta porte status of the shipment, keyed by embarqueId in the path.
        Return ApiTabla($"/api/logistica/embarque/{embarqueId}/carta-porte/estado")
    End Function

    Public Function ObtenerDocumentosCartaPorte(embarqueId As Integer) As DataTable
        ' The documents that make up the carta porte of the shipment, keyed by embarqueId.
        Return ApiTabla($"/api/logistica/embarque/{embarqueId}/carta-porte/documentos")
    End Function

    Public Sub ActualizarEstatusEmbarque(embarqueId As Integer, nuevoEstatus As String, usuarioId As Integer, motivo As String)
        ' Any answer is discarded; a rejected status change surfaces as InvalidOperationException
        ' with the server's message.
        PostearJson(Of ActualizarEstatusEmbarqueRequestDTO, Object)("/api/logistica/embarque/estatus", New ActualizarEstatusEmbarqueRequestDTO With {
            .EmbarqueId = embarqueId, .NuevoEstatus = nuevoEstatus, .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    Public Sub AgregarDocumentoEmbarque(embarqueId As Integer, documentoId As Long, usuarioId As Integer)
        ' Adding and removing a document use the same DTO and differ only in the route.
        PostearJson(Of EmbarqueDocumentoRequestDTO, Object)("/api/logistica/embarque/documento/agregar", New EmbarqueDocumentoRequestDTO With {
            .EmbarqueId = embarqueId, .DocumentoId = documentoId, .UsuarioId = usuarioId})
    End Sub

    Public Sub QuitarDocumentoEmbarque(embarqueId As Integer, documentoId As Long, usuarioId As Integer)
        ' Mirrors AgregarDocumentoEmbarque with the "quitar" route.
        PostearJson(Of EmbarqueDocumentoRequestDTO, Object)("/api/logistica/embarque/documento/quitar", New EmbarqueDocumentoRequestDTO With {
            .EmbarqueId = embarqueId, .DocumentoId = documentoId, .UsuarioId = usuarioId})
    End Sub

    Public Function AgregarGastoEmbarque(embarqueId As Integer, concepto As String, proveedorId As Integer?, importe As Decimal,
                                         observaciones As String, usuarioId As Integer) As Integer
        ' Returns the new expense id, which is the gastoId that CancelarGastoEmbarque takes.
        Return If(PostearJson(Of GastoEmbarqueRequestDTO, IdResponseDTO)("/api/logistica/embarque/gasto", New GastoEmbarqueRequestDTO With {
            .EmbarqueId = embarqueId, .Concepto = concepto, .ProveedorId = proveedorId, .Importe = importe,
            .Observaciones = observaciones, .UsuarioId = usuarioId})?.Id, 0)
    End Function

    Public Sub CancelarGastoEmbarque(gastoId As Integer, usuarioId As Integer, motivo As String)
        ' Cancels by expense id alone; the shipment is not sent.
        PostearJson(Of CancelarGastoEmbarqueRequestDTO, Object)("/api/logistica/embarque/gasto/cancelar", New CancelarGastoEmbarqueRequestDTO With {
            .GastoId = gastoId, .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    Public Function ObtenerTiposDocumentoParaFlete() As DataTable
        ' The document types offered when invoicing a freight; tipoDocumentoCodigo in
        ' FacturarFleteEmbarque comes from this list.
        Return ApiTabla("/api/logistica/tipos-documento-flete")
    End Function

    Public Function ObtenerArticulosServicio(filtro As String) As DataTable
        ' The service articles offered for the freight line; the filter is escaped and always
        ' present.
        Return ApiTabla("/api/logistica/articulos-servicio?filtro=" & Uri.EscapeDataString(If(filtro, "")))
    End Function

    ''' <summary>Genera el documento de venta del flete del embarque; devuelve su id.</summary>
    Public Function FacturarFleteEmbarque(embarqueId As Integer, tipoDocumentoCodigo As String, clienteId As Integer, articuloServicioId As Integer,
                                          importe As Decimal, observaciones As String, usuarioId As Integer) As Long
        ' The function is declared Long, so the Id read from IdResponseDTO is returned as Long; 0
        ' when the reply has no body.
        Return If(PostearJson(Of FacturarFleteRequestDTO, IdResponseDTO)("/api/logistica/embarque/facturar-flete", New FacturarFleteRequestDTO With {
            .EmbarqueId = embarqueId, .TipoDocumentoCodigo = tipoDocumentoCodigo, .ClienteId = clienteId,
            .ArticuloServicioId = articuloServicioId, .Importe = importe, .Observaciones = observaciones, .UsuarioId = usuarioId})?.Id, 0)
    End Function

    Public Function ObtenerClienteDetalle(clienteId As Integer) As DataTable
        ' The only call in this module under /api/clientes; it returns the client's detail as a
        ' table.
        Return ApiTabla($"/api/clientes/{clienteId}/detalle")
    End Function

#End Region

#Region "Inventario: faltantes por punto de reorden"

    ''' <summary>Articulos en o bajo su punto de reorden (o minimo/maximo) por almacen; sin sucursal, todas.</summary>
    Public Function ObtenerFaltantesPorSucursal(sucursalId As Integer?) As DataTable
        ' Without a branch the whole query string is omitted, so the route ends at
        ' "faltantes-sucursal"; with 7 it becomes "faltantes-sucursal?sucursalId=7".
        Return ApiTabla("/api/reportes-inventario/faltantes-sucursal" & If(sucursalId.HasValue, $"?sucursalId={sucursalId.Value}", ""))
    End Function

#End Region

#Region "Logistica: carta porte (ficha, catalogos y configuracion)"

    Public Function CartaPorteConfiguracion() As ConfiguracionCartaPorteDTO
        ' Calls ObtenerJson directly, which does the same as ApiGet.
        Return ObtenerJson(Of ConfiguracionCartaPorteDTO)("/api/logistica/carta-porte/configuracion")
    End Function

    Public Sub CartaPorteGuardarConfiguracion(dto As ConfiguracionCartaPorteDTO)
        ' Posts to the same route that CartaPorteConfiguracion reads with GET; only the HTTP
        ' method tells them apart.
        PostearJson(Of ConfiguracionCartaPorteDTO, Object)("/api/logistica/carta-porte/configuracion", dto)
    End Sub

    Public Function CartaPorteTimbrar(id As Long) As CartaPorteDTO
        ' Stamping takes only the carta porte id and returns the updated DTO, or Nothing on an
        ' empty reply.
        Return PostearJson(Of CartaPorteIdRequestDTO, CartaPorteDTO)("/api/logistica/carta-porte/timbrar", New CartaPorteIdRequestDTO With {.Id = id})
    End Function

    Public Function CartaPorteSustituir(id As Long) As CartaPorteDTO
        ' Same request and reply shapes as CartaPorteTimbrar; only the route differs.
        Return PostearJson(Of CartaPorteIdRequestDTO, CartaPorteDTO)("/api/logistica/carta-porte/sustituir", New CartaPorteIdRequestDTO With {.Id = id})
    End Function

    ''' <summary>Manda la carta porte timbrada por correo; devuelve el aviso del servidor.</summary>
    Public Function CartaPorteEnviarCorreo(id As Long, para As String) As String
        ' para Nothing is sent as "". The server's notice is returned as it came, so it may be
        ' Nothing if the reply had no body or no Mensaje.
        Return PostearJson(Of CartaPorteCorreoRequestDTO, CorreoSalidaPos.ResultadoCorreoDTO)("/api/logistica/carta-porte/enviar-correo",
            New CartaPorteCorreoRequestDTO With {.Id = id, .Para = If(para, "")})?.Mensaje
    End Function

    ''' <summary>El XML o el PDF timbrado ("xml" | "pdf"); Nothing si la carta no esta timbrada.
    ''' Con imprimir, el servidor cuenta la impresion.</summary>
    Public Function CartaPorteArchivo(id As Long, tipo As String, imprimir As Boolean) As Byte()
        ' tipo is lowercased into the path. For example, id 42, "PDF" and imprimir True give
        ' "/api/logistica/carta-porte/42/pdf?accion=imprimir". A Nothing tipo leaves the path
        ' ending in "/".
        Dim ruta = $"/api/logistica/carta-porte/{id}/{If(tipo, "").ToLowerInvariant()}" & If(imprimir, "?accion=imprimir", "")
        ' The GET goes through GetConMemoria, so it can be answered by the local contingency copy.
        ' Using releases the response on every exit, including the early Return Nothing.
        Using resp = GetConMemoria(ruta)
            ' 404 is checked before BytesDe so that a carta with no file yields Nothing instead of
            ' an exception.
            If resp.StatusCode = System.Net.HttpStatusCode.NotFound Then Return Nothing
            ' BytesDe raises SesionExpiradaException on a 401 while a session is open. Any other
            ' failure raises InvalidOperationException with the server's Mensaje, or with this
            ' text built from tipo as received.
            Return BytesDe(resp, "No se pudo bajar el " & tipo & " de la carta porte.")
        End Using
    End Function

    ''' <summary>Una ubicacion del catalogo lista para la carta, con la llegada propuesta desde el origen.</summary>
    Public Function CartaPorteUbicacionDe(id As Integer, origenId As Integer, salida As Date?) As UbicacionCartaPorteDTO
        ' origenId is always sent. salida, when present, is formatted with date and time down to
        ' the second and appended with "&"; without it the query ends after origenId.
        Return ObtenerJson(Of UbicacionCartaPorteDTO)($"/api/logistica/carta-porte/ubicacion-de/{id}?origenId={origenId}" &
                                                      If(salida.HasValue, $"&salida={salida.Value:yyyy-MM-ddTHH:mm:ss}", ""))
    End Function

    Public Function CartaPorteRemisionesDisponibles(filtro As String, dias As Integer, soloPorEnviar As Boolean) As DataTable
        ' soloPorEnviar.ToString().ToLowerInvariant() gives the same "true"/"false" spelling as
        ' the If(...) literals used elsewhere; dias is sent as a raw integer.
        Return ApiTabla($"/api/logistica/carta-porte/remisiones-disponibles?filtro={Uri.EscapeDataString(If(filtro, ""))}&dias={dias}&soloPorEnviar={soloPorEnviar.ToString().ToLowerInvariant()}")
    End Function

    Public Function CartaPorteGuardarUbicacion(u As UbicacionCartaPorteDTO) As Integer
        ' Returns the id the server assigns to the saved location, or 0 on an empty reply.
        Return If(PostearJson(Of UbicacionCartaPorteDTO, IdResponseDTO)("/api/logistica/carta-porte/ubicacion", u)?.Id, 0)
    End Function

    Public Function CartaPorteGuardarMercancia(m As MercanciaCatalogoCartaPorteDTO) As Integer
        ' Same contract as CartaPorteGuardarUbicacion, for a catalog goods line.
        Return If(PostearJson(Of MercanciaCatalogoCartaPorteDTO, IdResponseDTO)("/api/logistica/carta-porte/mercancia", m)?.Id, 0)
    End Function

    Public Sub CartaPorteGuardarReceptor(r As ReceptorCartaPorteDTO)
        ' The reply is ignored; only a failure status reaches the caller.
        PostearJson(Of ReceptorCartaPorteDTO, Object)("/api/logistica/carta-porte/receptor", r)
    End Sub

    Public Sub CartaPorteGuardarRemolque(placa As String, subtipo As String, id As Integer)
        ' placa and subtipo are coerced from Nothing to "" before sending; id is sent as given.
        PostearJson(Of CartaPorteRemolqueRequestDTO, Object)("/api/logistica/carta-porte/remolque",
            New CartaPorteRemolqueRequestDTO With {.Id = id, .Placa = If(placa, ""), .Subtipo = If(subtipo, "")})
    End Sub

#End Region

#Region "RH: minutas"

    ''' <summary>El papel para firma de una minuta tal como esta capturada (guardada o no).</summary>
    Public Function PdfMinuta(minuta As RhMinutaDTO) As Byte()
        ' PostearArchivo serializes the minuta by its runtime type and returns the PDF bytes. It
        ' is not recorded in ConfirmacionGuardado, so nothing counts it as a save, and an unsaved
        ' minuta prints the same way.
        Return PostearArchivo("/api/rh/minutas/pdf", minuta, "No se pudo armar la minuta.")
    End Function

#End Region

End Module
