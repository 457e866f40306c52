/*
 * Registers the HTTP API for stock transfers. POST routes create each document in a chain: a
 * request, a fill that answers a request, a receipt or return of filled goods tied to a fill, and
 * a return tied to a receipt. Another POST route closes a request, and GET routes return query
 * results as JSON. Every route first asks PermisosApi for a denial result and returns it unchanged
 * when it is non-null. Only after that does the route call TraspasosPos, which does the actual
 * work.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using System;

namespace TELTAREL
{
    public static class TraspasosEndpoints
    {
        /// <summary>
        /// Must be called on the app before it starts serving so the routes exist. For POST routes
        /// the DTO parameter is bound from the JSON body; for GET routes the simple parameters come
        /// from the route or the query string.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            app.MapPost("/api/traspasos/solicitud", (CrearSolicitudTraspasoRequestDTO req) =>
            {
                // The permission key is built from the branch sent in the body plus the action
                // name. The check sits before the try, so an exception thrown while checking is
                // not turned into a 400 by the catch below.
                var deny = PermisosApi.Denegado(PermisosApi.PermisoTraspaso(req.Rama, "Solicitud")); if (deny is not null) return deny;
                try
                {
                    long id = TraspasosPos.CrearSolicitud(req.AlmacenSolicitanteId, req.SucursalId, req.UsuarioId, req.Lineas, req.Observaciones, req.Rama);
                    // On success the client gets the id of the newly created document, which later
                    // steps of the chain reference.
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex)
                {
                    // Any exception from TraspasosPos reaches the client as a 400 carrying only
                    // the exception message.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/traspasos/surtido", (RegistrarSurtidoRequestDTO req) =>
            {
                var deny = PermisosApi.Denegado(PermisosApi.PermisoTraspaso(req.Rama, "Surtir")); if (deny is not null) return deny;
                try
                {
                    // The fill is linked to the request it answers through SolicitudId.
                    long id = TraspasosPos.RegistrarSurtido(
                        req.AlmacenSurtidorId, req.SucursalId, req.UsuarioId, req.SolicitudId, req.Lineas, req.Observaciones, req.Rama);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/traspasos/recepcion", (RegistrarRecepcionRequestDTO req) =>
            {
                var deny = PermisosApi.Denegado(PermisosApi.PermisoTraspaso(req.Rama, "Recepcion")); if (deny is not null) return deny;
                try
                {
                    // The receipt references the fill (SurtidoId), not the original request.
                    long id = TraspasosPos.RegistrarRecepcion(
                        req.AlmacenReceptorId, req.SucursalId, req.UsuarioId, req.SurtidoId, req.Lineas, req.Observaciones, req.Rama);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/traspasos/regreso", (RegistrarRegresoRequestDTO req) =>
            {
                // Returning filled goods is gated by the same Surtir permission as registering the
                // fill. Unlike the other documents, it records an incident reason and takes no
                // warehouse id.
                var deny = PermisosApi.Denegado(PermisosApi.PermisoTraspaso(req.Rama, "Surtir")); if (deny is not null) return deny;
                try
                {
                    long id = TraspasosPos.RegistrarRegreso(
                        req.SucursalId, req.UsuarioId, req.SurtidoId, req.Lineas, req.MotivoIncidencia, req.Observaciones, req.Rama);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/traspasos/devolucion", (RegistrarDevolucionTraspasoRequestDTO req) =>
            {
                var deny = PermisosApi.Denegado(PermisosApi.PermisoTraspaso(req.Rama, "Devolucion")); if (deny is not null) return deny;
                try
                {
                    // The return after receipt is linked to the receipt through RecepcionId.
                    long id = TraspasosPos.RegistrarDevolucion(
                        req.AlmacenDevuelveId, req.SucursalId, req.UsuarioId, req.RecepcionId, req.Lineas, req.Observaciones, req.Rama);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/traspasos/solicitud/cerrar", (CerrarSolicitudRequestDTO req) =>
            {
                // The body carries no branch, so the branch is read from the stored request before
                // the permission key is built. This lookup also runs outside the try.
                var deny = PermisosApi.Denegado(PermisosApi.PermisoTraspaso(TraspasosPos.ObtenerRamaDocumento(req.SolicitudId), "Solicitud")); if (deny is not null) return deny;
                try
                {
                    TraspasosPos.CerrarSolicitud(req.SolicitudId, req.UsuarioId, req.Motivo);
                    // Success yields an empty 200, since closing a request creates no new
                    // document.
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // desde and hasta are non-nullable DateTime parameters, so the framework's binding
            // rejects a request that lacks them before the handler runs.
            app.MapGet("/api/traspasos/solicitudes", (
                string rama, string estatus, DateTime desde, DateTime hasta) =>
            {
                // Read routes call DenegadoSalvoTurno with the area name TRASPASOS and several
                // permission keys, mixing branch-derived keys with fixed ones. The DataTable
                // result is converted to JSON by DataTableJson.AJson.
                var deny = PermisosApi.DenegadoSalvoTurno("TRASPASOS", PermisosApi.PermisoTraspaso(rama, "Solicitud"), PermisosApi.PermisoTraspaso(rama, "Surtir"), "traMsConsulta", "traEaConsulta"); if (deny is not null) return deny;
                return Results.Ok(DataTableJson.AJson(TraspasosPos.ObtenerSolicitudes(rama, estatus, desde, hasta)));
            });

            app.MapGet("/api/traspasos/solicitud/{solicitudId}/cadena", (long solicitudId) =>
            {
                var deny = PermisosApi.DenegadoSalvoTurno("TRASPASOS", "traMsConsulta", "traEaConsulta", "traRepTrazabilidad"); if (deny is not null) return deny;
                return Results.Ok(DataTableJson.AJson(TraspasosPos.ObtenerCadenaSolicitud(solicitudId)));
            });

            app.MapGet("/api/traspasos/en-transito", () =>
            {
                var deny = PermisosApi.DenegadoSalvoTurno("TRASPASOS", "traMsRecepcion", "traTransito", "traEaRecepcion"); if (deny is not null) return deny;
                return Results.Ok(DataTableJson.AJson(TraspasosPos.ObtenerMercanciaEnTransito()));
            });

            app.MapGet("/api/traspasos/reporte-trazabilidad", (
                DateTime desde, DateTime hasta) =>
            {
                // The reports use plain Denegado with a single fixed key, unlike the other read
                // routes.
                var deny = PermisosApi.Denegado("traRepTrazabilidad"); if (deny is not null) return deny;
                return Results.Ok(DataTableJson.AJson(TraspasosPos.ObtenerReporteTrazabilidad(desde, hasta)));
            });

            app.MapGet("/api/traspasos/reporte-incidencias", (
                DateTime desde, DateTime hasta, string motivo) =>
            {
                var deny = PermisosApi.Denegado("traRepIncidencias"); if (deny is not null) return deny;
                return Results.Ok(DataTableJson.AJson(TraspasosPos.ObtenerReporteIncidencias(desde, hasta, motivo)));
            });

            app.MapGet("/api/traspasos/{documentoId}/lineas-pendientes-surtido", (long documentoId) =>
            {
                // The branch is taken from the stored document, so the documentoId is looked up
                // before any permission check.
                string rama = TraspasosPos.ObtenerRamaDocumento(documentoId);
                var deny = PermisosApi.DenegadoSalvoTurno("TRASPASOS", PermisosApi.PermisoTraspaso(rama, "Surtir"), PermisosApi.PermisoTraspaso(rama, "Recepcion"), PermisosApi.PermisoTraspaso(rama, "Devolucion")); if (deny is not null) return deny;
                return Results.Ok(DataTableJson.AJson(TraspasosPos.ObtenerLineasPendientesSurtido(documentoId)));
            });
        }
    }
}
