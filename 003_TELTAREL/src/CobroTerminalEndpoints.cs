/*
 * Maps the card-terminal charge routes and the terminal setup routes onto the application. Every
 * handler first calls PermisosApi.Denegado and returns its result as the response when it is
 * non-null; only a null result lets the handler go on. Charging, lookup, cancelling, linking and
 * resolving a terminal check posVentaContado. Provider listing, configuration and credentials
 * check tesBancos, and the orphan list passes both. Handlers that call CobroTerminalPos inside try
 * turn any exception into a 400 whose ErrorResponseDTO carries the exception message.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    public static class CobroTerminalEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            app.MapPost("/api/terminal/cobrar",
                IResult (CobrarTerminalRequestDTO dto) =>
                {
                    var den = PermisosApi.Denegado("posVentaContado");
                    if (den != null) return den;
                    // A UsuarioId of 0 means the client sent no operator and is accepted. Any
                    // other value must equal the session user, or the request ends with 403 before
                    // any charge is attempted.
                    if (dto.UsuarioId != 0 && dto.UsuarioId != Sesion.UsuarioActualID)
                    {
                        return Results.Json(new ErrorResponseDTO { Mensaje = "El usuario del cobro no es el de la sesion." }, statusCode: 403);
                    }
                    try
                    {
                        // The operator is always taken from the session, not from the request. So
                        // a request with UsuarioId 0 is still charged under the logged-in user.
                        return Results.Ok(CobroTerminalPos.Cobrar(new CobroTerminalSolicitudDTO
                        {
                            TerminalId = dto.TerminalId, Importe = dto.Importe, Propina = dto.Propina,
                            Referencia = dto.Referencia, CajaSesionId = dto.CajaSesionId,
                            UsuarioId = Sesion.UsuarioActualID
                        }));
                    }
                    catch (Exception ex)
                    {
                        // A failure inside Cobrar reaches the client as a 400 with the exception
                        // text, not as a server error.
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            app.MapGet("/api/terminal/cobro/{id}",
                IResult (long id) =>
                {
                    var den = PermisosApi.Denegado("posVentaContado");
                    if (den != null) return den;
                    var c = CobroTerminalPos.Consultar(id);
                    // Consultar returning null is the only case that yields 404.
                    if (c == null) return Results.NotFound();
                    return Results.Ok(c);
                });

            app.MapPost("/api/terminal/cobro/{id}/cancelar",
                IResult (long id) =>
                {
                    var den = PermisosApi.Denegado("posVentaContado");
                    if (den != null) return den;
                    try
                    {
                        CobroTerminalPos.Cancelar(id);
                        // After cancelling, the response is the record as read again through
                        // Obtener, so the client sees its state after the change.
                        return Results.Ok(CobroTerminalPos.Obtener(id));
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            app.MapPost("/api/terminal/cobro/amarrar",
                IResult (AmarrarCobroRequestDTO dto) =>
                {
                    var den = PermisosApi.Denegado("posVentaContado");
                    if (den != null) return den;
                    try
                    {
                        CobroTerminalPos.AmarrarDocumento(dto.CobroId, dto.DocumentoId);
                        // The same pattern applies here: link first, then return the charge
                        // re-read by CobroId.
                        return Results.Ok(CobroTerminalPos.Obtener(dto.CobroId));
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            app.MapGet("/api/terminal/huerfanos",
                IResult (int? dias) =>
                {
                    var den = PermisosApi.Denegado(new[] { "tesBancos", "posVentaContado" });
                    if (den != null) return den;
                    // The look-back window is 7 days only when dias is omitted. A value that is
                    // sent, including 0 or a negative number, is passed on unchanged.
                    return Results.Ok(CobroTerminalPos.ObtenerHuerfanos(dias ?? 7));
                });

            app.MapGet("/api/terminal/para-cobro",
                IResult (int formaPagoId, int sucursalId, int? cajaId) =>
                {
                    var den = PermisosApi.Denegado("posVentaContado");
                    if (den != null) return den;
                    try
                    {
                        // A missing, zero or negative caja is normalised to null before resolving.
                        // For example, cajaId=0 or cajaId=-3 both become null, while cajaId=5 is
                        // passed as 5.
                        return Results.Ok(CobroTerminalPos.ResolverParaCobro(
                            cajaId.HasValue && cajaId.Value > 0 ? cajaId : (int?)null, formaPagoId, sucursalId));
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // Adquirentes/proveedores POS disponibles.
            app.MapGet("/api/terminal/adquirentes",
                IResult () =>
                {
                    var den = PermisosApi.Denegado("tesBancos");
                    if (den != null) return den;
                    return Results.Ok(CobroTerminalPos.ProveedoresDisponibles());
                });

            app.MapPost("/api/terminal/configurar",
                IResult (ConfigurarTerminalRequestDTO dto) =>
                {
                    var den = PermisosApi.Denegado("tesBancos");
                    if (den != null) return den;
                    try
                    {
                        // Proveedor and SerialPos arrive as sent, and the request DTO supplies
                        // MANUAL when the body has no Proveedor.
                        CobroTerminalPos.ConfigurarTerminal(dto.TerminalId, dto.Proveedor, dto.SerialPos);
                        return Results.Ok();
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // Credenciales por proveedor.
            app.MapGet("/api/terminal/credenciales",
                IResult () =>
                {
                    var den = PermisosApi.Denegado("tesBancos");
                    if (den != null) return den;
                    // The route itself does no filtering, so it returns whatever
                    // ObtenerCredenciales builds.
                    return Results.Ok(CobroTerminalPos.ObtenerCredenciales());
                });

            app.MapPost("/api/terminal/credenciales",
                IResult (CredencialesTerminalDTO dto) =>
                {
                    var den = PermisosApi.Denegado("tesBancos");
                    if (den != null) return den;
                    try
                    {
                        // Token, WebhookUrl and Activo are stored per Proveedor. Any rejection
                        // from the service becomes a 400 with its message.
                        CobroTerminalPos.GuardarCredenciales(dto.Proveedor, dto.Token, dto.WebhookUrl, dto.Activo);
                        return Results.Ok();
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
        }
    }
}
