' Exposes the logistics operations of LogisticaPos as minimal-API routes. These cover check-ins,
' workshop orders and their status catalog, external workshops, spare-part orders, shipments with
' their documents, expenses and freight invoicing, expiry dashboards, drivers and vehicles. Every
' handler first asks PermisosApi.Denegado and returns any non-Nothing result unchanged, so no data
' call runs for a denied user. Otherwise the LogisticaPos call gets its arguments from the request
' plus Sesion.UsuarioActualID. Writes wrap that call in Try and turn any exception into a 400
' carrying only ex.Message, while most reads return DataTableJson.AJson output without such
' wrapping.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Registra los endpoints de logistica bajo /api/logistica/... Replica la logica y los
''' permisos que tenia el WebForm L_CheckIn.aspx (checklist de salida), pero expuestos
''' como API JSON para la SPA Vue.
''' </summary>
Public Module LogisticaEndpoints

    ''' <summary>
    ''' Only registers routes on app; no handler body runs until a matching request arrives, so this
    ''' must be called during startup before the application starts serving. ASP.NET Core binds each
    ''' lambda's parameters: DTO types on MapPost come from the JSON body, segments such as
    ''' {checkinId} from the route by matching name, and simple types from the query string.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' ============================================================
        ' POST /api/logistica/checkin  -> crea registro (inicia check-in)
        ' El servidor genera las lineas de checklist a partir del catalogo activo
        ' y deja CapturarResultado=Nothing ("Nada / sin capturar").
        ' Permiso: logCheckIn
        ' ============================================================
        app.MapPost("/api/logistica/checkin",
            Function(req As IniciarCheckinRequestDTO) As IResult
                ' The guard sits before the Try so a denial never goes through the BadRequest
                ' path; the same guard-then-return pair opens every handler below and has to stay
                ' first so no LogisticaPos call runs for a user without access.
                Dim denegado = PermisosApi.Denegado({"logCheckIn"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The acting user is taken from Sesion.UsuarioActualID, not from any field of
                    ' the request body, so the record is attributed to the session that made the
                    ' call. The five request values are forwarded positionally in the order
                    ' IniciarCheckin declares them.
                    Dim nuevoId = LogisticaPos.IniciarCheckin(req.VehiculoId, req.ChoferId, req.SucursalId,
                                                              req.Kilometraje, req.Observaciones,
                                                              Sesion.UsuarioActualID)
                    ' The new check-in id goes back inside IdResponseDTO; later calls to
                    ' /checkin/punto work on its detail lines by DetalleId and /checkin/cerrar
                    ' uses it as CheckinId.
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    ' Any exception becomes a 400 whose body holds only ex.Message; the exception
                    ' type and stack are not sent, so what the client sees is exactly the message
                    ' text thrown by the data layer.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Captura resultado de UNA linea (pre-salida del chofer o retorno del supervisor).
        app.MapPost("/api/logistica/checkin/punto",
            Function(req As CapturarPuntoCheckinRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logCheckIn"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' DetalleId identifies a single checklist line, so capturing a whole checklist
                    ' takes one request per line, each checked against logCheckIn on its own.
                    ' Success is an empty 200.
                    LogisticaPos.CapturarPuntoCheckin(req.DetalleId, req.Resultado, req.Observaciones,
                                                      Sesion.UsuarioActualID)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cierra el check-in (regreso).
        app.MapPost("/api/logistica/checkin/cerrar",
            Function(req As CerrarCheckinRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logCheckIn"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Closing needs only the check-in id and the session user; any refusal thrown
                    ' by CerrarCheckin reaches the client as a 400 with its message, and the empty
                    ' 200 means the close went through.
                    LogisticaPos.CerrarCheckin(req.CheckinId, Sesion.UsuarioActualID)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Listado de check-ins con rango de fechas (vehiculoId nullable = todos).
        app.MapGet("/api/logistica/checkins",
            Function(vehiculoId As Integer?, desde As Date, hasta As Date) As IResult
                ' desde and hasta are non-nullable Date parameters, so ASP.NET Core treats them as
                ' required query values and answers 400 before this lambda runs when either is
                ' missing or unparsable. vehiculoId is Integer?, so omitting it passes Nothing to
                ' ObtenerCheckins. There is no Try here, so a query failure is not turned into a
                ' BadRequest.
                Dim denegado = PermisosApi.Denegado({"logCheckIn"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerCheckins(vehiculoId, desde, hasta)))
            End Function)

        ' Detalle de un check-in (las lineas del checklist).
        app.MapGet("/api/logistica/checkin/{checkinId}/detalle",
            Function(checkinId As Integer) As IResult
                ' checkinId is bound from the route segment; a non-numeric segment fails binding
                ' and the handler is not reached. The DataTable result goes through
                ' DataTableJson.AJson like every other listing in this module.
                Dim denegado = PermisosApi.Denegado({"logCheckIn"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerDetalleCheckin(checkinId)))
            End Function)

        ' ============================================================
        ' Ordenes de taller (por ticket) — POST /api/logistica/orden-taller
        ' Permiso: logOrdenTaller. Diferente del check-in (no genera lineas de
        ' checklist; es una orden operativa con KM + descripcion).
        ' ============================================================
        app.MapPost("/api/logistica/orden-taller",
            Function(req As RegistrarOrdenTallerRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Fourteen values are forwarded in one positional call, with the session user
                    ' ninth. The order must match RegistrarOrdenTaller's parameter list exactly:
                    ' there are many id arguments (vehicle, driver, branch, warehouse, supplier,
                    ' external workshop, shipment), and a swap between same-typed ones would still
                    ' compile and store wrong references.
                    Dim nuevoId = LogisticaPos.RegistrarOrdenTaller(req.VehiculoId, req.ChoferId, req.SucursalId,
                                                                    req.AlmacenRefaccionesId,
                                                                    req.Kilometraje, req.DescripcionServicio,
                                                                    req.Lineas, req.Observaciones,
                                                                    Sesion.UsuarioActualID,
                                                                    req.ProveedorId, req.CostoServicioExterno,
                                                                    req.AplicarInmediato,
                                                                    req.TallerExternoId, req.EmbarqueId)
                    ' The new order id is returned the same way as the check-in id, so the SPA
                    ' handles both creations with one response shape.
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Cancelar orden de taller — POST /api/logistica/orden-taller/cancelar
        ' Cuando la orden ya se aplico al kardex, devuelve las piezas al almacen
        ' (asiento de reversa) antes de marcarla como cancelada.
        ' Permiso: logOrdenTallerCancelar.
        ' ============================================================
        app.MapPost("/api/logistica/orden-taller/cancelar",
            Function(req As CancelarOrdenTallerRequestDTO) As IResult
                ' Cancelar es operacion del grupo Administracion => logOrdenTallerCancelar
                ' se concede solo a Admin (logOrdenTaller no aplica aqui).
                Dim denegado = PermisosApi.Denegado({"logOrdenTallerCancelar"})
                ' This route accepts only logOrdenTallerCancelar; holding logOrdenTaller alone is
                ' not enough here, unlike the status and apply routes that follow.
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim asientoReversa = LogisticaPos.CancelarOrdenTaller(req.OrdenId,
                                                                          Sesion.UsuarioActualID,
                                                                          req.Motivo)
                    ' CancelarOrdenTaller returns the reversal entry id, which CInt narrows into
                    ' IdResponseDTO.Id. If that value is of a wider type and exceeds the Integer
                    ' range, CInt throws inside the Try. The client then receives a 400 even
                    ' though the cancellation call has already returned.
                    Return Results.Ok(New IdResponseDTO With {.Id = CInt(asientoReversa)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Cambio de estatus de una orden de taller (kanban). Otorga las 3 reglas:
        ' a) mover a ENTREGADA marca automaticamente la unidad como disponible;
        ' b) mover a TALLER si la unidad esta libre la marca como en taller;
        ' c) rechaza el cambio si la orden destino esta MENOS AVANZADA que la actual.
        ' Permiso: logOrdenTaller (operacional, no admin).
        ' ============================================================
        app.MapPost("/api/logistica/orden-taller/estatus",
            Function(req As EstatusOrdenTallerRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Moves the order to NuevoEstatus with the session user and Motivo; a
                    ' transition rejected by CambiarEstatusOrdenTaller comes back as a 400 with
                    ' its message, and the empty 200 means the change was accepted.
                    LogisticaPos.CambiarEstatusOrdenTaller(req.OrdenId, req.NuevoEstatus,
                                                           Sesion.UsuarioActualID, req.Motivo)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Aplicar una orden ya guardada — POST /api/logistica/orden-taller/aplicar
        ' (solo cuando AplicarInmediato=False al capturar). Permiso: logOrdenTaller.
        ' ============================================================
        app.MapPost("/api/logistica/orden-taller/aplicar",
            Function(req As CancelarOrdenTallerRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Reuses CancelarOrdenTallerRequestDTO as its body type but reads only
                    ' OrdenId, so any Motivo the client sends has no effect here. The returned
                    ' entry id goes through the same CInt narrowing as the cancel route, with the
                    ' same 400-after-success case on overflow.
                    Dim asiento = LogisticaPos.AplicarOrdenTaller(req.OrdenId, Sesion.UsuarioActualID)
                    Return Results.Ok(New IdResponseDTO With {.Id = CInt(asiento)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Listado de ordenes de taller — GET /api/logistica/ordenes-taller
        ' ============================================================
        app.MapGet("/api/logistica/ordenes-taller",
            Function(vehiculoId As Integer?, estatus As String, desde As Date, hasta As Date) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller"})
                ' estatus is a plain String query value forwarded unchanged, so its accepted
                ' values and matching rules are whatever ObtenerOrdenesTaller applies; desde and
                ' hasta are required exactly as in the check-in listing, and vehiculoId is
                ' optional.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerOrdenesTaller(vehiculoId, estatus, desde, hasta)))
            End Function)

        ' Detalle (linea) de una orden de taller.
        app.MapGet("/api/logistica/orden-taller/{ordenId}/detalle",
            Function(ordenId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller"})
                ' Detail rows for one order are returned without a Try, so a failure in
                ' ObtenerDetalleOrdenTaller is not reported as a 400.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerDetalleOrdenTaller(ordenId)))
            End Function)

        ' Listados de apoyo para los combos de sucursal y almacen (catalogo).
        ' Permisos liberados a cualquiera que ya capture ordenes (logOrdenTaller)
        ' o pida piezas para compra (logTallerPedido).

        app.MapGet("/api/logistica/almacen-refacciones-default/{sucursalId}",
            Function(sucursalId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller", "logTallerPedido"})
                ' Two permission names are passed here; how the list is evaluated is decided
                ' inside PermisosApi.Denegado. The default warehouse id comes back in
                ' IdResponseDTO rather than as a table, so the client reads a single Id field.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(New IdResponseDTO With {
                    .Id = LogisticaPos.ObtenerAlmacenRefaccionesPorDefecto(sucursalId)})
            End Function)

        app.MapGet("/api/logistica/almacenes-refacciones/{sucursalId}",
            Function(sucursalId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller", "logTallerPedido"})
                ' Same guard as the default-warehouse route, but returns every refacciones
                ' warehouse for the branch as a table, letting the client pre-select the default
                ' from the route above.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerAlmacenesRefacciones(sucursalId)))
            End Function)

        ' Catalogo de articulos refaccion para los pickers del lado servidor
        ' (cap 1.11). Acepta filtro vacio para listar todo el catalogo.
        ' Liberado a quien ya captura ordenes o pida piezas (logOrdenTaller / logTallerPedido).
        app.MapGet("/api/logistica/articulos-refaccion",
            Function(filtro As String, almacenId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller", "logTallerPedido"})
                ' almacenId is a non-nullable Integer and therefore required in the query string;
                ' filtro is handed to ObtenerArticulosRefaccion unchanged, with no trimming or
                ' null substitution done here.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerArticulosRefaccion(filtro, almacenId)))
            End Function)

        ' ============================================================
        ' Estatus de orden de taller — mantenimiento CRUD (admin)
        ' (cap 1.7). El catalogo lo consumen los pickers de estatus de orden.
        ' ============================================================
        app.MapGet("/api/logistica/estatus-orden-taller",
            Function(soloActivos As Boolean?) As IResult
                ' Lectura liberada a quien ya captura ordenes (el picker la usa);
                ' la edicion del catalogo va por /guardar con el permiso admin.
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller", "logEstatusOrdenTaller"})
                ' soloActivos.GetValueOrDefault(True) makes an absent flag mean active-only. With
                ' no query value it passes True, and with ?soloActivos=false it passes False, so
                ' inactive statuses appear only when explicitly requested.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerEstatusOrdenTaller(soloActivos.GetValueOrDefault(True))))
            End Function)

        app.MapPost("/api/logistica/estatus-orden-taller/guardar",
            Function(req As GuardarEstatusOrdenTallerRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEstatusOrdenTaller"})
                ' Writes to the status catalog accept only logEstatusOrdenTaller, a narrower list
                ' than the read above. Id, Codigo, Nombre, Orden, EstatusPrecedenteId and Activo
                ' are forwarded as received, and the id returned by GuardarEstatusOrdenTaller goes
                ' back to the client.
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim nuevoId = LogisticaPos.GuardarEstatusOrdenTaller(req.Id, req.Codigo, req.Nombre,
                                                                         req.Orden, req.EstatusPrecedenteId,
                                                                         req.Activo)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/logistica/estatus-orden-taller/eliminar/{id}",
            Function(id As Integer) As IResult
                ' Deletion is a POST with the id in the route rather than in a body; a non-numeric
                ' id fails route binding before this permission check runs. Any refusal from
                ' EliminarEstatusOrdenTaller, such as a status still in use, is reported as a 400.
                Dim denegado = PermisosApi.Denegado({"logEstatusOrdenTaller"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    LogisticaPos.EliminarEstatusOrdenTaller(id)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Talleres externos — catalogo (cap 2.5)
        ' Lectura liberada a quien ya captura ordenes o mantiene el catalogo.
        ' ============================================================
        app.MapGet("/api/logistica/talleres-externos",
            Function(filtro As String, soloActivos As Boolean?, soloCarretera As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado({"logTalleresExternos", "logOrdenTaller"})
                ' The two optional flags fall back differently: soloActivos to True, soloCarretera
                ' to False via GetValueOrDefault(). A bare request therefore passes (filtro, True,
                ' False), and ?soloCarretera=true changes only the third argument.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerTalleresExternos(filtro, soloActivos.GetValueOrDefault(True),
                                                         soloCarretera.GetValueOrDefault())))
            End Function)

        app.MapPost("/api/logistica/taller-externo/guardar",
            Function(req As GuardarTallerExternoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logTalleresExternos"})
                ' Saving requires logTalleresExternos alone, while the listing above also admits
                ' logOrdenTaller.
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Fifteen fields are passed positionally, many of them adjacent descriptive
                    ' values (phone, contact, address, city, state, schedule, notes). If
                    ' GuardarTallerExterno's parameters are reordered without updating this call,
                    ' same-typed arguments would compile and land in the wrong columns.
                    Dim nuevoId = LogisticaPos.GuardarTallerExterno(req.Id, req.Codigo, req.Nombre,
                                                                    req.ProveedorId, req.Telefono, req.Contacto,
                                                                    req.Direccion, req.Ciudad, req.Estado,
                                                                    req.CarreteraKm, req.Especialidad,
                                                                    req.AtiendeEnCarretera, req.Horario,
                                                                    req.Observaciones, req.Activo)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Documentos asociados a una orden de taller (poliza de
        ' seguro en siniestros, cotizacion/factura del proveedor en servicios
        ' externos). Acceso para quien captura o consulta ordenes.
        app.MapGet("/api/logistica/orden-taller/{ordenId}/documentos",
            Function(ordenId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logOrdenTaller"})
                ' Read-only and guarded by logOrdenTaller alone; the response is the table of
                ' document rows ObtenerDocumentosOrdenTaller returns for ordenId.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerDocumentosOrdenTaller(ordenId)))
            End Function)

        ' ============================================================
        ' Pedidos de refacciones a almacen (kardex) — cap 2.11
        ' Lista de refacciones para preseleccionar el pedido y alta del
        ' pedido con cabecera + detalles.
        ' ============================================================
        app.MapGet("/api/logistica/refacciones-para-pedido",
            Function(almacenId As Integer, soloBajoMinimo As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado({"logTallerPedido"})
                ' soloBajoMinimo defaults to True when omitted, so the preselection list passes
                ' True unless the client sends false; almacenId is a required query value.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerRefaccionesParaPedido(almacenId, soloBajoMinimo.GetValueOrDefault(True))))
            End Function)

        app.MapPost("/api/logistica/pedido-refacciones",
            Function(req As PedidoRefaccionesRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logTallerPedido"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' OrdenTallerId is the last argument, after the session user, and lets a
                    ' purchase order reference a workshop order. The result is narrowed with CInt
                    ' before being returned, so an id outside the Integer range becomes a 400
                    ' after the order has been generated.
                    Dim nuevoId = LogisticaPos.GenerarPedidoRefacciones(
                        req.SucursalId, req.AlmacenRefaccionesId, req.ProveedorId,
                        req.Lineas, req.Observaciones, Sesion.UsuarioActualID,
                        req.OrdenTallerId)
                    Return Results.Ok(New IdResponseDTO With {.Id = CInt(nuevoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Embarques (cap 1.29) - salida de unidad vs. mercancia.
        ' MapGet lista embarques por rango de fechas + estatus.
        ' MapPost crea un embarque asociando documentos disponibles.
        ' ============================================================
        app.MapGet("/api/logistica/vehiculos-disponibilidad",
            Function(soloDisponibles As Boolean?, sucursalId As Integer?) As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueAlta", "logEmbarqueConsulta", "logVehiculos"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerVehiculosConDisponibilidad(
                        soloDisponibles.GetValueOrDefault(), sucursalId)))
            End Function)
        app.MapGet("/api/logistica/choferes-disponibilidad",
            Function(soloDisponibles As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueAlta", "logEmbarqueConsulta", "logChoferes"})
                ' Same shape as the vehicle availability route but without a branch parameter;
                ' soloDisponibles again falls back to False when omitted.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerChoferesConDisponibilidad(soloDisponibles.GetValueOrDefault())))
            End Function)

        app.MapGet("/api/logistica/documentos-disponibles-embarque",
            Function(filtro As String, soloEnvioDomicilio As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                ' If(soloEnvioDomicilio, True) is the two-argument If. It yields the flag's value
                ' when one was sent and True when it is Nothing, matching the
                ' GetValueOrDefault(True) used on other routes.
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerDocumentosDisponiblesParaEmbarque(
                        filtro, If(soloEnvioDomicilio, True))))
            End Function)

        app.MapPost("/api/logistica/embarque",
            Function(req As RegistrarEmbarqueRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Thirteen values are forwarded positionally with the session user seventh, in
                    ' the middle rather than at the end. A new parameter on RegistrarEmbarque must
                    ' be inserted here at the matching position, or every value after it shifts by
                    ' one.
                    Dim nuevoId = LogisticaPos.RegistrarEmbarque(
                        req.SucursalId, req.VehiculoId, req.ChoferId, req.Fecha,
                        req.DocumentoIds, req.Observaciones, Sesion.UsuarioActualID,
                        req.Ubicaciones, req.TipoViaje, req.TransportistaTipo,
                        req.ProveedorId, req.CostoFleteTercero, req.Gastos)
                    ' The new shipment id is returned; documents can later be added or removed one
                    ' at a time through the /embarque/documento routes.
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/logistica/embarques",
            Function(estatus As String, desde As Date, hasta As Date) As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueConsulta", "logEmbarqueAlta"})
                ' Listing admits both shipment permission names; estatus is forwarded as a raw
                ' string and the date range is required, as in the other range listings.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerEmbarques(estatus, desde, hasta)))
            End Function)

        app.MapGet("/api/logistica/embarque/{embarqueId}/documentos",
            Function(embarqueId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueConsulta", "logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                ' Returns the documents linked to embarqueId under the same two-name guard as the
                ' listing.
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerDocumentosEmbarque(embarqueId)))
            End Function)

        app.MapPost("/api/logistica/embarque/estatus",
            Function(req As ActualizarEstatusEmbarqueRequestDTO) As IResult
                ' Cancelar (operacion delicada) -> logEmbarqueCancelar; resto
                ' (cerrar, etc.) -> logEmbarqueAlta.
                Dim permiso = If(String.Equals(req.NuevoEstatus, "CANCELADO", StringComparison.OrdinalIgnoreCase),
                                 "logEmbarqueCancelar", "logEmbarqueAlta")
                ' The permission is chosen from the requested status before any check.
                ' String.Equals with OrdinalIgnoreCase maps "CANCELADO", "cancelado" or
                ' "Cancelado" to logEmbarqueCancelar. "CERRADO", or a NuevoEstatus of Nothing,
                ' which compares unequal, falls to logEmbarqueAlta.
                Dim denegado = PermisosApi.Denegado({permiso})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Only the guard differs between cancel and other changes; both go through the
                    ' same ActualizarEstatusEmbarque call with Motivo and the session user.
                    LogisticaPos.ActualizarEstatusEmbarque(
                        req.EmbarqueId, req.NuevoEstatus, Sesion.UsuarioActualID, req.Motivo)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/logistica/embarque/documento/agregar",
            Function(req As EmbarqueDocumentoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Each call attaches a single DocumentoId to the shipment; a refusal thrown by
                    ' AgregarDocumentoEmbarque is returned as a 400.
                    LogisticaPos.AgregarDocumentoEmbarque(req.EmbarqueId, req.DocumentoId, Sesion.UsuarioActualID)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/logistica/embarque/documento/quitar",
            Function(req As EmbarqueDocumentoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Mirror of the add route with the same body type and guard; it removes one
                    ' DocumentoId from the shipment.
                    LogisticaPos.QuitarDocumentoEmbarque(req.EmbarqueId, req.DocumentoId, Sesion.UsuarioActualID)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Gastos del embarque (cap 1.29): cargos adicionales (casetas,
        ' maniobras, estancia) y gastos por comprobar.
        app.MapPost("/api/logistica/embarque/gasto",
            Function(req As GastoEmbarqueRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueGasto"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The body is copied field by field into LogisticaPos.GastoEmbarqueDTO,
                    ' leaving EmbarqueId and the session user as separate arguments. A new field
                    ' on GastoEmbarqueRequestDTO reaches AgregarGastoEmbarque only if it is also
                    ' added to this initializer.
                    Dim nuevoId = LogisticaPos.AgregarGastoEmbarque(
                        req.EmbarqueId,
                        New LogisticaPos.GastoEmbarqueDTO With {
                            .Concepto = req.Concepto,
                            .ProveedorId = req.ProveedorId,
                            .Importe = req.Importe,
                            .Observaciones = req.Observaciones},
                        Sesion.UsuarioActualID)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/logistica/embarque/gasto/cancelar",
            Function(req As CancelarGastoEmbarqueRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueGasto"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Cancels by GastoId alone; the shipment is not part of the request, and
                    ' Motivo is forwarded together with the session user.
                    LogisticaPos.CancelarGastoEmbarque(req.GastoId, Sesion.UsuarioActualID, req.Motivo)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/logistica/embarque/{embarqueId}/gastos",
            Function(embarqueId As Integer) As IResult
                ' Reading expenses lists three permission names, a wider list than the two write
                ' routes above, which pass logEmbarqueGasto alone.
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueGasto", "logEmbarqueConsulta", "logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerGastosEmbarque(embarqueId)))
            End Function)

        ' Cap 1.29.3 - facturar el flete del embarque.
        ' Permiso dedicado logEmbarqueFacturar.
        app.MapPost("/api/logistica/embarque/facturar-flete",
            Function(req As FacturarFleteRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueFacturar"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' FacturarFleteEmbarque returns the new document's id, which is narrowed with
                    ' CInt before being returned. The two lookup routes below share the same
                    ' logEmbarqueFacturar guard.
                    Dim nuevoDocumentoId = LogisticaPos.FacturarFleteEmbarque(
                        req.EmbarqueId, req.TipoDocumentoCodigo, req.ClienteId,
                        req.ArticuloServicioId, req.Importe, req.Observaciones,
                        Sesion.UsuarioActualID)
                    Return Results.Ok(New IdResponseDTO With {.Id = CInt(nuevoDocumentoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/logistica/tipos-documento-flete",
            Function() As IResult
                ' Takes no parameters; the list is entirely what ObtenerTiposDocumentoParaFlete
                ' returns.
                Dim denegado = PermisosApi.Denegado({"logEmbarqueFacturar"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerTiposDocumentoParaFlete()))
            End Function)

        app.MapGet("/api/logistica/articulos-servicio",
            Function(filtro As String) As IResult
                ' filtro is passed unchanged to ObtenerArticulosServicio.
                Dim denegado = PermisosApi.Denegado({"logEmbarqueFacturar"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerArticulosServicio(filtro)))
            End Function)

        app.MapGet("/api/logistica/embarque/{embarqueId}/carta-porte/estado",
            Function(embarqueId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueAlta", "logEmbarqueConsulta"})
                If denegado IsNot Nothing Then Return denegado
                ' Unlike the neighbouring reads, this lookup sits inside a Try, so a failure in
                ' ObtenerEstadoCartaPorteEmbarque comes back as a 400 with its message rather than
                ' escaping the handler.
                Try
                    Return Results.Ok(DataTableJson.AJson(
                        LogisticaPos.ObtenerEstadoCartaPorteEmbarque(embarqueId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/logistica/embarque/{embarqueId}/carta-porte/documentos",
            Function(embarqueId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueAlta", "logEmbarqueConsulta"})
                If denegado IsNot Nothing Then Return denegado
                ' The documents counterpart of the state route has no Try, so its failures
                ' propagate instead of becoming a 400.
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerDocumentosCartaPorte(embarqueId)))
            End Function)

        ' ============================================================
        ' Dashboard de vencimientos (cap 1.39) — SPA /logistica/vencimientos
        ' Vehiculos con alguna vigencia vencida o proxima a vencer y choferes
        ' con licencia proxima a vencer.
        ' ============================================================
        app.MapGet("/api/logistica/vehiculos-vencimientos-proximos",
            Function(diasUmbral As Integer) As IResult
                ' diasUmbral is a required Integer query value forwarded without any range check,
                ' so ?diasUmbral=30 passes 30, and zero or negative values reach
                ' ObtenerVehiculosConVencimientosProximos unchanged.
                Dim denegado = PermisosApi.Denegado({"logVencimientos"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerVehiculosConVencimientosProximos(diasUmbral)))
            End Function)
        app.MapGet("/api/logistica/choferes-licencia-proxima",
            Function(diasUmbral As Integer) As IResult
                ' Same required diasUmbral and guard as the vehicle dashboard, applied to driver
                ' licences.
                Dim denegado = PermisosApi.Denegado({"logVencimientos"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(
                    LogisticaPos.ObtenerChoferesConLicenciaProxima(diasUmbral)))
            End Function)

        ' ============================================================
        ' Choferes (cap 1.43) — SPA /logistica/choferes (listado, detalle
        ' y formulario de captura).
        ' Permiso: logChoferes.
        ' ============================================================
        app.MapGet("/api/logistica/choferes",
            Function() As IResult
                ' Lo consumen tambien los pickers de chofer de formularios
                ' operacionales (check-in, ordenes de taller, embarques).
                Dim denegado = PermisosApi.Denegado(
                    {"logChoferes", "logCheckIn", "logOrdenTaller", "logEmbarqueAlta"})
                ' The list is opened to the operational permission names as well, while the detail
                ' and save routes below accept logChoferes only.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerChoferes()))
            End Function)
        app.MapGet("/api/logistica/tipos-figura-transporte",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado({"logChoferes"})
                If denegado IsNot Nothing Then Return denegado
                ' Returns the tipos de figura catalog under the logChoferes guard; TipoFiguraClave
                ' in the save request is the field that refers to this catalog.
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerTiposFiguraTransporte()))
            End Function)
        app.MapGet("/api/logistica/chofer/{id}",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logChoferes"})
                If denegado IsNot Nothing Then Return denegado
                ' The single-driver detail is serialized through DataTableJson.AJson like the
                ' list, not as a separate DTO.
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerChoferDetalle(id)))
            End Function)
        app.MapPost("/api/logistica/chofer/guardar",
            Function(req As GuardarChoferRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logChoferes"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Nine values are forwarded positionally, with Rfc and TipoFiguraClave last;
                    ' the id returned by GuardarChofer is sent back in IdResponseDTO.
                    Dim nuevoId = LogisticaPos.GuardarChofer(req.Id, req.Codigo, req.Nombre,
                        req.Telefono, req.LicenciaNumero, req.LicenciaVigencia, req.Activo,
                        req.Rfc, req.TipoFiguraClave)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ============================================================
        ' Vehiculos (cap 1.41) — SPA /logistica/vehiculos.
        ' Permiso: logVehiculos.
        ' ============================================================
        app.MapGet("/api/logistica/vehiculos",
            Function() As IResult
                ' Lo consumen tambien los pickers de unidad de formularios
                ' operacionales (check-in, ordenes de taller, embarques).
                Dim denegado = PermisosApi.Denegado(
                    {"logVehiculos", "logCheckIn", "logOrdenTaller", "logEmbarqueAlta"})
                ' As with drivers, the vehicle list accepts the operational permission names,
                ' while detail, policies and save require logVehiculos.
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerVehiculos()))
            End Function)
        app.MapGet("/api/logistica/vehiculo/{id}",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logVehiculos"})
                If denegado IsNot Nothing Then Return denegado
                ' Vehicle detail uses the same DataTable serializer as the list.
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerVehiculoDetalle(id)))
            End Function)
        app.MapGet("/api/logistica/vehiculo/{id}/polizas",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado({"logVehiculos"})
                If denegado IsNot Nothing Then Return denegado
                ' Policies are a separate table for the vehicle id, apart from the single
                ' Aseguradora and NumeroPoliza fields sent on save.
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerPolizasVehiculo(id)))
            End Function)
        app.MapPost("/api/logistica/vehiculo/guardar",
            Function(req As GuardarVehiculoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado({"logVehiculos"})
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Twenty-three values are forwarded positionally, including several
                    ' consecutive dates (PolizaDesde, PolizaHasta, VerificacionHasta) and flags
                    ' (Activo, AplicaCartaPorte, SinPlaca). The argument order must track
                    ' GuardarVehiculo's parameter list exactly, or same-typed values would be
                    ' saved in the wrong fields.
                    Dim nuevoId = LogisticaPos.GuardarVehiculo(req.Id, req.Placa, req.NumeroEconomico,
                        req.Marca, req.Modelo, req.Anio, req.SucursalId,
                        req.Aseguradora, req.NumeroPoliza, req.PolizaDesde, req.PolizaHasta,
                        req.VerificacionHasta, req.Kilometraje, req.Activo,
                        req.ConfigVehicularClave, req.PermisoSctTipo, req.PermisoSctNumero,
                        req.PesoBrutoVehicular, req.AplicaCartaPorte, req.NumeroSerie,
                        req.Uso, req.Propietario, req.SinPlaca)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Sucursales consumidas por el modal "Nuevo embarque".
        ' Permiso: el mismo del alta del embarque -> cualquiera que pueda embarcar
        ' puede elegir destino.
        app.MapGet("/api/logistica/sucursales-para-embarque",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                ' Returns the branch list with the logEmbarqueAlta guard.
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerSucursalesParaEmbarque()))
            End Function)

        ' Clientes para el embarque.
        ' Para Cap 1.29.3 (facturar flete) lo liberamos para logEmbarqueFacturar
        ' o logEmbarqueAlta.
        app.MapGet("/api/logistica/clientes-para-embarque",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado(
                    {"logEmbarqueAlta", "logEmbarqueFacturar"})
                If denegado IsNot Nothing Then Return denegado
                ' Two permission names are listed so the freight invoicing screen can load
                ' customers without holding logEmbarqueAlta.
                Return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerClientesParaEmbarque()))
            End Function)

        ' RFC emisor de la empresa activa para pre-llenar el filtro del modal en el cliente.
        app.MapGet("/api/logistica/rfc-empresa-activa",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado({"logEmbarqueAlta"})
                If denegado IsNot Nothing Then Return denegado
                ' Returns a single string wrapped in StringResponseDTO.Valor rather than a table,
                ' so the client reads one field.
                Return Results.Ok(New StringResponseDTO With {.Valor = LogisticaPos.ObtenerRfcEmpresaActiva()})
            End Function)
    End Sub

End Module
End Namespace
