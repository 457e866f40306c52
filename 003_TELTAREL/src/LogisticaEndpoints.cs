/*
 * Registers the logistics HTTP API on an ASP.NET Core minimal-API app. It covers vehicle
 * check-ins, workshop orders and their parts, the workshop-order status catalogue, external
 * workshops, parts orders, shipments with their documents and expenses, freight invoicing and
 * carta porte data, driver and vehicle catalogues, and expiry alerts. Every handler first asks
 * PermisosApi.Denegado about one or more permission keys and returns that result unchanged when it
 * is not null, so a denied caller never reaches LogisticaPos. All real work is delegated to
 * LogisticaPos. Query results go through DataTableJson.AJson, and writes answer with an
 * IdResponseDTO or an empty 200.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    /// <summary>
    /// Static holder for the route table; it keeps no state of its own, so handlers share nothing
    /// here beyond what LogisticaPos and PermisosApi keep.
    /// </summary>
    public static class LogisticaEndpoints
    {
        /// <summary>
        /// Only registers routes; nothing runs against the data when this is called. Each lambda
        /// runs per request, and each call of this method adds every route again, so it belongs
        /// once in startup.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // The explicit IResult return type lets one lambda body return both the permission
            // result and the Results.Ok or BadRequest values without the compiler having to infer
            // a common type.
            app.MapPost("/api/logistica/checkin", IResult (IniciarCheckinRequestDTO req) =>
            {
                // The gate runs before the try block, so a denial is returned as PermisosApi
                // builds it and is never turned into a BadRequest.
                var denegado = PermisosApi.Denegado("logCheckIn");
                if (denegado != null) return denegado;
                // Any exception from LogisticaPos, whether a business rule or a data failure,
                // becomes a 400 whose ErrorResponseDTO carries ex.Message. Callers therefore see
                // the raw message text, and no 500 reaches the client from this step.
                try
                {
                    // Arguments are positional, so the order must match IniciarCheckin's parameter
                    // list exactly; swapping two ints such as VehiculoId and ChoferId would still
                    // compile.
                    var id = LogisticaPos.IniciarCheckin(req.VehiculoId, req.ChoferId, req.SucursalId, req.Kilometraje, req.Observaciones, req.UsuarioId);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Records the result of one checklist line, identified by its DetalleId, within a
            // check-in opened by the route above.
            app.MapPost("/api/logistica/checkin/punto", IResult (CapturarPuntoCheckinRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logCheckIn");
                if (denegado != null) return denegado;
                try
                {
                    // Nothing is returned on success, so the handler answers with an empty 200
                    // rather than an IdResponseDTO.
                    LogisticaPos.CapturarPuntoCheckin(req.DetalleId, req.Resultado, req.Observaciones, req.UsuarioId);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Closes a check-in by id; the check-in id comes from the IdResponseDTO returned when
            // it was started.
            app.MapPost("/api/logistica/checkin/cerrar", IResult (CerrarCheckinRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logCheckIn");
                if (denegado != null) return denegado;
                try
                {
                    LogisticaPos.CerrarCheckin(req.CheckinId, req.UsuarioId);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // desde and hasta are non-nullable DateTime query parameters, so a request missing
            // either fails binding with a 400 before the permission check runs. vehiculoId is
            // nullable and may be left out.
            app.MapGet("/api/logistica/checkins", IResult (int? vehiculoId, DateTime desde, DateTime hasta) =>
            {
                var denegado = PermisosApi.Denegado("logCheckIn");
                if (denegado != null) return denegado;
                // Read routes like this one have no try block, so an exception from the query or
                // the JSON conversion propagates out of the handler instead of becoming a
                // BadRequest.
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerCheckins(vehiculoId, desde, hasta)));
            });

            // checkinId is bound from the route as int; a non-numeric segment fails binding before
            // the handler body runs.
            app.MapGet("/api/logistica/checkin/{checkinId}/detalle", IResult (int checkinId) =>
            {
                var denegado = PermisosApi.Denegado("logCheckIn");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerDetalleCheckin(checkinId)));
            });

            // Creating a workshop order uses the same logOrdenTaller key as editing, applying and
            // all reads. Only cancellation has its own key.
            app.MapPost("/api/logistica/orden-taller", IResult (RegistrarOrdenTallerRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                try
                {
                    // Fourteen positional arguments, including the external-provider fields,
                    // AplicarInmediato and EmbarqueId. A new field needs the DTO, this call and
                    // the LogisticaPos signature changed in the same order.
                    var id = LogisticaPos.RegistrarOrdenTaller(req.VehiculoId, req.ChoferId, req.SucursalId, req.AlmacenRefaccionesId, req.Kilometraje, req.DescripcionServicio, req.Lineas, req.Observaciones, req.UsuarioId, req.ProveedorId, req.CostoServicioExterno, req.AplicarInmediato, req.TallerExternoId, req.EmbarqueId);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/logistica/orden-taller/cancelar", IResult (CancelarOrdenTallerRequestDTO req) =>
            {
                // Cancelling is gated by logOrdenTallerCancelar alone, so a caller holding only
                // logOrdenTaller can create and apply orders but not cancel them.
                var denegado = PermisosApi.Denegado("logOrdenTallerCancelar");
                if (denegado != null) return denegado;
                try
                {
                    var idCancelacion = LogisticaPos.CancelarOrdenTaller(req.OrdenId, req.UsuarioId, req.Motivo);
                    // The checked cast throws OverflowException when the returned id is outside
                    // the int range. Because it sits inside the try, that case reaches the client
                    // as a 400 with the overflow message rather than a wrapped-around id.
                    return Results.Ok(new IdResponseDTO { Id = checked((int)idCancelacion) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/logistica/orden-taller/estatus", IResult (EstatusOrdenTallerRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                try
                {
                    // The requested status and motivo are passed through as sent; any rule about
                    // which transitions are allowed is enforced inside CambiarEstatusOrdenTaller,
                    // and its failures surface as 400.
                    LogisticaPos.CambiarEstatusOrdenTaller(req.OrdenId, req.NuevoEstatus, req.UsuarioId, req.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Applying an order binds the cancellation request type but reads only OrdenId and
            // UsuarioId from it; a Motivo sent by the client is ignored here.
            app.MapPost("/api/logistica/orden-taller/aplicar", IResult (CancelarOrdenTallerRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                try
                {
                    var idSalida = LogisticaPos.AplicarOrdenTaller(req.OrdenId, req.UsuarioId);
                    // Same checked narrowing as cancellation. For example, a returned id of
                    // 3000000000 exceeds int.MaxValue (2147483647) and yields a 400 instead of a
                    // negative Id.
                    return Results.Ok(new IdResponseDTO { Id = checked((int)idSalida) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Combines optional vehiculoId, a status filter and a required date range; the string
            // estatus is handed to LogisticaPos as received.
            app.MapGet("/api/logistica/ordenes-taller", IResult (int? vehiculoId, string estatus, DateTime desde, DateTime hasta) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerOrdenesTaller(vehiculoId, estatus, desde, hasta)));
            });

            app.MapGet("/api/logistica/orden-taller/{ordenId}/detalle", IResult (int ordenId) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerDetalleOrdenTaller(ordenId)));
            });

            app.MapGet("/api/logistica/almacen-refacciones-default/{sucursalId}", IResult (int sucursalId) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                // Returns a single id wrapped in IdResponseDTO instead of a table. There is no
                // try, so a lookup failure is not mapped to 400.
                return Results.Ok(new IdResponseDTO { Id = LogisticaPos.ObtenerAlmacenRefaccionesPorDefecto(sucursalId) });
            });

            app.MapGet("/api/logistica/almacenes-refacciones/{sucursalId}", IResult (int sucursalId) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerAlmacenesRefacciones(sucursalId)));
            });

            // Both filtro and almacenId come from the query string; almacenId is required as int,
            // which ties the part search to one warehouse.
            app.MapGet("/api/logistica/articulos-refaccion", IResult (string filtro, int almacenId) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerArticulosRefaccion(filtro, almacenId)));
            });

            app.MapGet("/api/logistica/estatus-orden-taller", IResult (bool? soloActivos) =>
            {
                // Two keys are given here so that both the order screens and the status-catalogue
                // screen can read the list; how several keys combine is decided by
                // PermisosApi.Denegado.
                var denegado = PermisosApi.Denegado("logOrdenTaller", "logEstatusOrdenTaller");
                if (denegado != null) return denegado;
                // A missing soloActivos is treated as true. For example, ?soloActivos=false lists
                // inactive statuses too, while no parameter lists only active ones.
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerEstatusOrdenTaller(soloActivos.GetValueOrDefault(true))));
            });

            app.MapPost("/api/logistica/estatus-orden-taller/guardar", IResult (GuardarEstatusOrdenTallerRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEstatusOrdenTaller");
                if (denegado != null) return denegado;
                try
                {
                    // One route serves both insert and update, keyed by req.Id.
                    // EstatusPrecedenteId and Orden are passed through for LogisticaPos to
                    // validate.
                    var id = LogisticaPos.GuardarEstatusOrdenTaller(req.Id, req.Codigo, req.Nombre, req.Orden, req.EstatusPrecedenteId, req.Activo);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Deletion is a POST with the id in the path rather than an HTTP DELETE, so clients
            // must post to this URL with no body.
            app.MapPost("/api/logistica/estatus-orden-taller/eliminar/{id}", IResult (int id) =>
            {
                var denegado = PermisosApi.Denegado("logEstatusOrdenTaller");
                if (denegado != null) return denegado;
                try
                {
                    LogisticaPos.EliminarEstatusOrdenTaller(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/talleres-externos", IResult (string filtro, bool? soloActivos, bool? soloCarretera) =>
            {
                var denegado = PermisosApi.Denegado("logTalleresExternos", "logOrdenTaller");
                if (denegado != null) return denegado;
                // soloActivos defaults to true and soloCarretera to false, so a bare request
                // returns active workshops whether or not they serve on the road.
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerTalleresExternos(filtro, soloActivos.GetValueOrDefault(true), soloCarretera.GetValueOrDefault(false))));
            });

            app.MapPost("/api/logistica/taller-externo/guardar", IResult (GuardarTallerExternoRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logTalleresExternos");
                if (denegado != null) return denegado;
                try
                {
                    // Fifteen positional arguments mirror GuardarTallerExterno; as with the other
                    // save routes, the returned id is handed back to the client.
                    var id = LogisticaPos.GuardarTallerExterno(req.Id, req.Codigo, req.Nombre, req.ProveedorId, req.Telefono, req.Contacto, req.Direccion, req.Ciudad, req.Estado, req.CarreteraKm, req.Especialidad, req.AtiendeEnCarretera, req.Horario, req.Observaciones, req.Activo);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/orden-taller/{ordenId}/documentos", IResult (int ordenId) =>
            {
                var denegado = PermisosApi.Denegado("logOrdenTaller");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerDocumentosOrdenTaller(ordenId)));
            });

            // Parts ordering has its own key, logTallerPedido, separate from the workshop-order
            // keys used above.
            app.MapGet("/api/logistica/refacciones-para-pedido", IResult (int almacenId, bool? soloBajoMinimo) =>
            {
                var denegado = PermisosApi.Denegado("logTallerPedido");
                if (denegado != null) return denegado;
                // soloBajoMinimo defaults to true, so without the parameter only parts the query
                // counts as below minimum are listed.
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerRefaccionesParaPedido(almacenId, soloBajoMinimo.GetValueOrDefault(true))));
            });

            app.MapPost("/api/logistica/pedido-refacciones", IResult (PedidoRefaccionesRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logTallerPedido");
                if (denegado != null) return denegado;
                try
                {
                    // OrdenTallerId is passed so a parts order can be linked to a workshop order.
                    // The id is narrowed with checked below, under the same overflow rule as
                    // cancellation.
                    var id = LogisticaPos.GenerarPedidoRefacciones(req.SucursalId, req.AlmacenRefaccionesId, req.ProveedorId, req.Lineas, req.Observaciones, req.UsuarioId, req.OrdenTallerId);
                    return Results.Ok(new IdResponseDTO { Id = checked((int)id) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/vehiculos-disponibilidad", IResult (bool? soloDisponibles, int? sucursalId) =>
            {
                // Listed under three keys so that shipment entry, shipment lookup and the vehicle
                // catalogue can all use it.
                var denegado = PermisosApi.Denegado("logEmbarqueAlta", "logEmbarqueConsulta", "logVehiculos");
                if (denegado != null) return denegado;
                // GetValueOrDefault() on bool? yields false, so unlike the workshop filters,
                // omitting soloDisponibles returns all vehicles, not just the available ones.
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerVehiculosConDisponibilidad(soloDisponibles.GetValueOrDefault(), sucursalId)));
            });

            app.MapGet("/api/logistica/choferes-disponibilidad", IResult (bool? soloDisponibles) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta", "logEmbarqueConsulta", "logChoferes");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerChoferesConDisponibilidad(soloDisponibles.GetValueOrDefault())));
            });

            app.MapGet("/api/logistica/documentos-disponibles-embarque", IResult (string filtro, bool? soloEnvioDomicilio) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta");
                if (denegado != null) return denegado;
                // The ?? true here has the same effect as GetValueOrDefault(true) elsewhere: a
                // missing soloEnvioDomicilio restricts results to home-delivery documents.
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerDocumentosDisponiblesParaEmbarque(filtro, soloEnvioDomicilio ?? true)));
            });

            app.MapPost("/api/logistica/embarque", IResult (RegistrarEmbarqueRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta");
                if (denegado != null) return denegado;
                try
                {
                    // Thirteen positional arguments. The document ids, locations and expenses are
                    // collections passed through from the request for LogisticaPos to store with
                    // the shipment.
                    var id = LogisticaPos.RegistrarEmbarque(req.SucursalId, req.VehiculoId, req.ChoferId, req.Fecha, req.DocumentoIds, req.Observaciones, req.UsuarioId, req.Ubicaciones, req.TipoViaje, req.TransportistaTipo, req.ProveedorId, req.CostoFleteTercero, req.Gastos);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Lookup is allowed under either the consultation key or the creation key, so users
            // who create shipments can also list them.
            app.MapGet("/api/logistica/embarques", IResult (string estatus, DateTime desde, DateTime hasta) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueConsulta", "logEmbarqueAlta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerEmbarques(estatus, desde, hasta)));
            });

            app.MapGet("/api/logistica/embarque/{embarqueId}/documentos", IResult (int embarqueId) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueConsulta", "logEmbarqueAlta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerDocumentosEmbarque(embarqueId)));
            });

            app.MapPost("/api/logistica/embarque/estatus", IResult (ActualizarEstatusEmbarqueRequestDTO req) =>
            {
                // The required permission depends on the body. A NuevoEstatus equal to CANCELADO
                // in any letter case needs logEmbarqueCancelar; any other value, null included,
                // needs logEmbarqueAlta. The body is therefore bound before the gate runs.
                var permisoEmbarque = string.Equals(req.NuevoEstatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) ? "logEmbarqueCancelar" : "logEmbarqueAlta";
                var denegado = PermisosApi.Denegado(permisoEmbarque);
                if (denegado != null) return denegado;
                try
                {
                    // The same string that chose the permission is passed on, so the status
                    // LogisticaPos applies is always the one that was authorized.
                    LogisticaPos.ActualizarEstatusEmbarque(req.EmbarqueId, req.NuevoEstatus, req.UsuarioId, req.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/logistica/embarque/documento/agregar", IResult (EmbarqueDocumentoRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta");
                if (denegado != null) return denegado;
                try
                {
                    // Adding and removing documents share the logEmbarqueAlta key and the same
                    // request shape; the pair only changes which LogisticaPos method runs.
                    LogisticaPos.AgregarDocumentoEmbarque(req.EmbarqueId, req.DocumentoId, req.UsuarioId);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/logistica/embarque/documento/quitar", IResult (EmbarqueDocumentoRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta");
                if (denegado != null) return denegado;
                try
                {
                    LogisticaPos.QuitarDocumentoEmbarque(req.EmbarqueId, req.DocumentoId, req.UsuarioId);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/logistica/embarque/gasto", IResult (GastoEmbarqueRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueGasto");
                if (denegado != null) return denegado;
                try
                {
                    // The flat request fields are copied into the nested
                    // LogisticaPos.GastoEmbarqueDTO; EmbarqueId and UsuarioId travel as separate
                    // arguments rather than inside the expense.
                    var gasto = new LogisticaPos.GastoEmbarqueDTO { Concepto = req.Concepto, ProveedorId = req.ProveedorId, Importe = req.Importe, Observaciones = req.Observaciones };
                    var id = LogisticaPos.AgregarGastoEmbarque(req.EmbarqueId, gasto, req.UsuarioId);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/logistica/embarque/gasto/cancelar", IResult (CancelarGastoEmbarqueRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueGasto");
                if (denegado != null) return denegado;
                try
                {
                    // Cancels a single expense by GastoId, with a motivo, rather than by shipment.
                    LogisticaPos.CancelarGastoEmbarque(req.GastoId, req.UsuarioId, req.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/embarque/{embarqueId}/gastos", IResult (int embarqueId) =>
            {
                // Reading expenses accepts the expense key or either shipment key, while adding or
                // cancelling expenses needs logEmbarqueGasto itself.
                var denegado = PermisosApi.Denegado("logEmbarqueGasto", "logEmbarqueConsulta", "logEmbarqueAlta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerGastosEmbarque(embarqueId)));
            });

            app.MapPost("/api/logistica/embarque/facturar-flete", IResult (FacturarFleteRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueFacturar");
                if (denegado != null) return denegado;
                try
                {
                    // Invoicing freight creates a sale whose id is returned; the checked cast
                    // narrows it to int under the same overflow rule as the other long-running
                    // ids.
                    var ventaId = LogisticaPos.FacturarFleteEmbarque(req.EmbarqueId, req.TipoDocumentoCodigo, req.ClienteId, req.ArticuloServicioId, req.Importe, req.Observaciones, req.UsuarioId);
                    return Results.Ok(new IdResponseDTO { Id = checked((int)ventaId) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // The document-type and service-article lists below feed the freight invoice form, so
            // they share its logEmbarqueFacturar key.
            app.MapGet("/api/logistica/tipos-documento-flete", IResult () =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueFacturar");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerTiposDocumentoParaFlete()));
            });

            app.MapGet("/api/logistica/articulos-servicio", IResult (string filtro) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueFacturar");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerArticulosServicio(filtro)));
            });

            app.MapGet("/api/logistica/embarque/{embarqueId}/carta-porte/estado", IResult (int embarqueId) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta", "logEmbarqueConsulta");
                if (denegado != null) return denegado;
                // This is the one read route wrapped in try, so a failure while building the carta
                // porte status becomes a 400 with its message instead of propagating.
                try
                {
                    return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerEstadoCartaPorteEmbarque(embarqueId)));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/embarque/{embarqueId}/carta-porte/documentos", IResult (int embarqueId) =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta", "logEmbarqueConsulta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerDocumentosCartaPorte(embarqueId)));
            });

            // diasUmbral is a required int query parameter giving the look-ahead window in days;
            // its meaning is applied inside LogisticaPos.
            app.MapGet("/api/logistica/vehiculos-vencimientos-proximos", IResult (int diasUmbral) =>
            {
                var denegado = PermisosApi.Denegado("logVencimientos");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerVehiculosConVencimientosProximos(diasUmbral)));
            });

            app.MapGet("/api/logistica/choferes-licencia-proxima", IResult (int diasUmbral) =>
            {
                var denegado = PermisosApi.Denegado("logVencimientos");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerChoferesConLicenciaProxima(diasUmbral)));
            });

            app.MapGet("/api/logistica/choferes", IResult () =>
            {
                // The driver list is open to four keys because the check-in, workshop and shipment
                // screens all pick drivers from it.
                var denegado = PermisosApi.Denegado("logChoferes", "logCheckIn", "logOrdenTaller", "logEmbarqueAlta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerChoferes()));
            });

            app.MapGet("/api/logistica/tipos-figura-transporte", IResult () =>
            {
                var denegado = PermisosApi.Denegado("logChoferes");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerTiposFiguraTransporte()));
            });

            // Single-driver detail and saving stay under logChoferes alone, unlike the broader
            // list route.
            app.MapGet("/api/logistica/chofer/{id}", IResult (int id) =>
            {
                var denegado = PermisosApi.Denegado("logChoferes");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerChoferDetalle(id)));
            });

            app.MapPost("/api/logistica/chofer/guardar", IResult (GuardarChoferRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logChoferes");
                if (denegado != null) return denegado;
                try
                {
                    // Rfc and TipoFiguraClave are passed with the other driver fields; the figure
                    // types offered to the user come from the tipos-figura-transporte route.
                    var id = LogisticaPos.GuardarChofer(req.Id, req.Codigo, req.Nombre, req.Telefono, req.LicenciaNumero, req.LicenciaVigencia, req.Activo, req.Rfc, req.TipoFiguraClave);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/vehiculos", IResult () =>
            {
                // The vehicle list is shared by the same screens as the driver list, hence the
                // four keys.
                var denegado = PermisosApi.Denegado("logVehiculos", "logCheckIn", "logOrdenTaller", "logEmbarqueAlta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerVehiculos()));
            });

            app.MapGet("/api/logistica/vehiculo/{id}", IResult (int id) =>
            {
                var denegado = PermisosApi.Denegado("logVehiculos");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerVehiculoDetalle(id)));
            });

            app.MapPost("/api/logistica/vehiculo/guardar", IResult (GuardarVehiculoRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("logVehiculos");
                if (denegado != null) return denegado;
                try
                {
                    // Nineteen positional arguments, including the insurance, permit and carta
                    // porte fields. Their order must match GuardarVehiculo exactly, since adjacent
                    // dates or strings can be swapped without a compile error.
                    var id = LogisticaPos.GuardarVehiculo(req.Id, req.Placa, req.NumeroEconomico, req.Marca, req.Modelo, req.Anio, req.SucursalId, req.Aseguradora, req.NumeroPoliza, req.PolizaDesde, req.PolizaHasta, req.VerificacionHasta, req.Kilometraje, req.Activo, req.ConfigVehicularClave, req.PermisoSctTipo, req.PermisoSctNumero, req.PesoBrutoVehicular, req.AplicaCartaPorte);
                    return Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/logistica/sucursales-para-embarque", IResult () =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerSucursalesParaEmbarque()));
            });

            app.MapGet("/api/logistica/clientes-para-embarque", IResult () =>
            {
                // Clients are readable for both shipment entry and freight invoicing.
                var denegado = PermisosApi.Denegado("logEmbarqueAlta", "logEmbarqueFacturar");
                if (denegado != null) return denegado;
                return Results.Ok(DataTableJson.AJson(LogisticaPos.ObtenerClientesParaEmbarque()));
            });

            app.MapGet("/api/logistica/rfc-empresa-activa", IResult () =>
            {
                var denegado = PermisosApi.Denegado("logEmbarqueAlta");
                if (denegado != null) return denegado;
                // The company RFC is a single value, so it goes out wrapped in StringResponseDTO
                // instead of a table. This route has no try, so a failure propagates.
                return Results.Ok(new StringResponseDTO { Valor = LogisticaPos.ObtenerRfcEmpresaActiva() });
            });
        }
    }
}
