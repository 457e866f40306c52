/*
 * Exposes HTTP endpoints for the supervisor authorization flow. A requester creates a request and
 * polls its state. A user holding the "autorizaSupervisor" permission approves it, which returns a
 * generated key, or rejects it. The requester then consumes the resolution when running the real
 * operation. Handlers read the current user from the shared Sesion state, and the business rules
 * live in SolicitudesAutorizacionPos; this class only maps results and exceptions to HTTP
 * responses.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.RateLimiting;
using TELTAREL;

namespace TELTAREL;

/// <summary>
/// Endpoints de Solicitudes de Autorización (SupervisorID).
/// </summary>
public static class SolicitudesAutorizacionEndpoints
{
    /// <summary>
    /// Registra los endpoints de solicitudes de autorización en la app.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // Crear solicitud (el solicitante la envía)
        app.MapPost("/api/solicitudes-autorizacion/crear", (CrearSolicitudRequestDTO req) =>
        {
            // A current user ID of zero is treated as no session, so the request is refused before
            // any work is done.
            if (Sesion.UsuarioActualID == 0)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });

            try
            {
                var id = SolicitudesAutorizacionPos.CrearSolicitud(
                    Sesion.UsuarioActualID, req.SucursalId, req.TipoOperacionCodigo,
                    req.Motivo, req.Entidad, req.EntidadId,
                    req.ValorOriginal, req.ValorNuevo, req.Detalle);
                // The checked cast throws OverflowException if the new ID exceeds the int range;
                // the generic catch below turns that into a 400 carrying the exception message.
                return Results.Ok(new IdResponseDTO { Id = checked((int)id) });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Polling del estado (el solicitante espera aprobacion)
        app.MapGet("/api/solicitudes-autorizacion/{id}/estado", (long id) =>
        {
            var estado = SolicitudesAutorizacionPos.ObtenerEstadoSolicitud(id);
            // A null state means no request matched the ID. Unlike the other routes, polling does
            // not check the session.
            if (estado is null) return Results.NotFound();
            return Results.Ok(estado);
        });

        // Lista de pendientes visibles para el usuario actual (supervisor)
        app.MapGet("/api/solicitudes-autorizacion/pendientes", () =>
        {
            if (Sesion.UsuarioActualID == 0)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });

            var lista = SolicitudesAutorizacionPos.ObtenerSolicitudesPendientesVisibles(Sesion.UsuarioActualID);
            return Results.Ok(lista);
        });

        // Aprobar y generar clave
        app.MapPost("/api/solicitudes-autorizacion/{id}/aprobar", (long id) =>
        {
            if (Sesion.UsuarioActualID == 0)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
            // Denegado returns a ready-made response when the permission is missing and null
            // otherwise; that response is passed back unchanged.
            var deny = PermisosApi.Denegado("autorizaSupervisor");
            if (deny != null) return deny;

            try
            {
                // Only InvalidOperationException becomes a 400 here; any other exception
                // propagates out of the handler.
                var clave = SolicitudesAutorizacionPos.AprobarSolicitud(id, Sesion.UsuarioActualID);
                return Results.Ok(new ClaveGeneradaDTO { Clave = clave });
            }
            catch (InvalidOperationException ioex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ioex.Message });
            }
        });

        // Rechazar con motivo
        app.MapPost("/api/solicitudes-autorizacion/{id}/rechazar", (long id, RechazarSolicitudRequestDTO req) =>
        {
            if (Sesion.UsuarioActualID == 0)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
            var deny = PermisosApi.Denegado("autorizaSupervisor");
            if (deny != null) return deny;

            try
            {
                // The body may be null, in which case a null rejection reason is passed on.
                SolicitudesAutorizacionPos.RechazarSolicitud(id, Sesion.UsuarioActualID, req?.MotivoRechazo);
                return Results.Ok();
            }
            catch (InvalidOperationException ioex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ioex.Message });
            }
        });

        // Consumir la clave al ejecutar la operacion real
        app.MapPost("/api/solicitudes-autorizacion/{id}/consumir", (long id) =>
        {
            if (Sesion.UsuarioActualID == 0)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
            // Solo el solicitante puede consumir la resolución
            if (SolicitanteDe(id) != Sesion.UsuarioActualID)
                return Results.Ok(new ConsumoSolicitudDTO { Valor = false });

            // Reached only by the original requester. Anyone else gets a 200 with Valor = false
            // rather than an error.
            var resultado = SolicitudesAutorizacionPos.ConsumirSolicitud(id);
            return Results.Ok(resultado);
        }).RequireRateLimiting("auth");
    }

    private static int SolicitanteDe(long id)
    {
        using var cn = Conexion.ObtenerConexion();
        cn.Open();
        using var cmd = new Npgsql.NpgsqlCommand("SELECT usuario_solicito_id FROM sis_solicitudes_autorizacion WHERE id=@id", cn);
        cmd.Parameters.AddWithValue("@id", id);
        var r = cmd.ExecuteScalar();
        // A missing row or a NULL column yields 0. Because a session ID of 0 is rejected earlier,
        // a nonexistent request ID never matches the current user.
        return r is null || r is DBNull ? 0 : Convert.ToInt32(r);
    }
}
