/*
 * Exposes the scale through BasculaServerPos as HTTP endpoints for status, configuration and
 * weight reading, each returning JSON.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using System;

namespace TELTAREL
{
    public static class BasculaEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/bascula/estado", () => Results.Ok(BasculaServerPos.Estado()));

            app.MapPost("/api/bascula/configurar",
                (BasculaServerPos.ConfiguracionBasculaServidor req) =>
                {
                    // Changing the configuration requires the basculaConfig permission. A non-null
                    // result from PermisosApi.Denegado is returned as is. On success the updated
                    // status is returned.
                    var denegado = PermisosApi.Denegado("basculaConfig");
                    if (denegado != null)
                    {
                        return denegado;
                    }

                    try
                    {
                        BasculaServerPos.GuardarConfiguracion(req);
                        return Results.Ok(BasculaServerPos.Estado());
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO
                        {
                            Mensaje = ex.Message
                        });
                    }
                });

            // A missing cajaId is passed as 0. Read failures map to 409 Conflict with the
            // exception message, unlike the 400 used for configuration errors.
            app.MapGet("/api/bascula/peso", (int? cajaId) =>
            {
                try
                {
                    return Results.Ok(BasculaServerPos.LeerPeso(cajaId ?? 0));
                }
                catch (Exception ex)
                {
                    return Results.Conflict(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                }
            });
        }
    }
}
