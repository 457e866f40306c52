/*
 * Maps the routes that manage company links and their pending items. Every handler first calls
 * PermisosApi.Denegado with one or more permission keys. If that call returns a result, the
 * handler returns it unchanged; otherwise it delegates to EnlacesEmpresaPos. The generar and
 * descartar routes also require the body's UsuarioId to equal a nonzero Sesion.UsuarioActualID.
 * Save, delete and discard turn exceptions into a 400 with the message, while the remaining routes
 * let exceptions propagate.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic.CompilerServices;

namespace TELTAREL
{

    /// <summary>
    /// Body shared by the generar and descartar routes; PendienteId picks the pending item, and
    /// UsuarioId must equal the session user or the request is refused.
    /// </summary>
    public class GenerarEnlaceRequestDTO
    {
        public long PendienteId { get; set; }
        public int UsuarioId { get; set; }
    }
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule]
    public sealed class EnlacesEmpresaEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/enlaces-empresa", (bool? soloActivos) =>
            {
                {
                    // A non-null result from Denegado ends the request and is returned as the
                    // response; null lets the handler go on. Each route below repeats this guard.
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                // An absent soloActivos becomes false: GET /api/enlaces-empresa passes false, and
                // ?soloActivos=true passes true.
                return Results.Ok(EnlacesEmpresaPos.ObtenerEnlaces(soloActivos ?? false));
            });

            app.MapGet("/api/enlaces-empresa/opciones/empresas", () =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                return Results.Ok(EnlacesEmpresaPos.ObtenerEmpresasParaEnlace());
            });

            app.MapGet("/api/enlaces-empresa/opciones/tipos", () =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                return Results.Ok(EnlacesEmpresaPos.ObtenerTiposDocumentoParaEnlace());
            });

            app.MapGet("/api/enlaces-empresa/opciones/contrapartes", (int empresaId, bool? esCliente) =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                // Unlike soloActivos, an omitted esCliente defaults to true. empresaId is a
                // non-nullable query value, so the framework rejects a request that leaves it out.
                return Results.Ok(EnlacesEmpresaPos.ObtenerContrapartes(empresaId, esCliente ?? true));
            });

            app.MapGet("/api/enlaces-empresa/opciones/almacenes", (int empresaId) =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                // Returns the almacenes of the given company, behind the same permission guard as
                // the other option lists.
                return Results.Ok(EnlacesEmpresaPos.ObtenerAlmacenesDeEmpresa(empresaId));
            });

            app.MapPost("/api/enlaces-empresa/guardar", (EnlaceEmpresaDTO dto) =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                try
                {
                    // The id returned by GuardarEnlace is wrapped in the same response type the
                    // simple catalog saves use.
                    return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = EnlacesEmpresaPos.GuardarEnlace(dto) });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    var result = Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });

            app.MapPost("/api/enlaces-empresa/{id}/eliminar", (int id) =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                try
                {
                    // The id comes from the route; if EliminarEnlace throws, the client gets a 400
                    // with the exception message instead of an empty 200.
                    EnlacesEmpresaPos.EliminarEnlace(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    var result = Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });

            app.MapGet("/api/enlaces-empresa/pendientes", (string? estado, int? empresaDestinoId) =>
            {
                {
                    // The listing passes two permission keys, while generar and descartar pass
                    // only sisEnlacesPendientes.
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesPendientes", "sisEnlacesEmpresa" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                // Missing filters are passed on as an empty string and 0 rather than null.
                return Results.Ok(EnlacesEmpresaPos.ObtenerPendientes(estado ?? "", empresaDestinoId ?? 0));
            });

            app.MapPost("/api/enlaces-empresa/generar", (GenerarEnlaceRequestDTO req) =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesPendientes" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                // Rejects the request when no user is in session (id 0) or when the body names
                // another user. For example, session user 7 with UsuarioId 9 gets a 400 with
                // "Sesion invalida.".
                if (Sesion.UsuarioActualID == 0 || req.UsuarioId != Sesion.UsuarioActualID)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
                }
                // There is no try here, so an exception from GenerarDestino is not turned into a
                // 400 as it is in descartar.
                return Results.Ok(EnlacesEmpresaPos.GenerarDestino(req.PendienteId, req.UsuarioId));
            });

            app.MapPost("/api/enlaces-empresa/descartar", (GenerarEnlaceRequestDTO req) =>
            {
                {
                    var ex = PermisosApi.Denegado(new[] { "sisEnlacesPendientes" });
                    if (ex is not null)
                    {
                        return ex;
                    }
                }
                // The same session check as generar runs before any work, so a mismatched user
                // never reaches DescartarPendiente.
                if (Sesion.UsuarioActualID == 0 || req.UsuarioId != Sesion.UsuarioActualID)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
                }
                try
                {
                    // Discarding runs inside the try, so its failures reach the client as a 400
                    // carrying the exception message.
                    EnlacesEmpresaPos.DescartarPendiente(req.PendienteId, req.UsuarioId);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    var result = Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
        }
    }
}
