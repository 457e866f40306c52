/*
 * Registers HTTP routes that record and query cash counts for POS cash sessions and treasury
 * repositories. Every handler first calls PermisosApi.Denegado and returns its result when it is
 * non-null. The three POST routes then require the body's UsuarioId to match
 * Sesion.UsuarioActualID, which is read statically, call ArqueosPos, and turn any exception into a
 * 400 carrying the message. Read routes have no try block and, except the repository list, wrap
 * the ArqueosPos result with DataTableJson.AJson.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

public static class ArqueosEndpoints
{
    /// <summary>
    /// Returns a 400 when no session user is set (ID 0) or when the body names a different user,
    /// and null when the caller may go on; for example, session user 7 with body user 9 is
    /// rejected.
    /// </summary>
    private static IResult? ValidarUsuarioDeLaSesion(int usuarioIdDelBody)
    {
        if (Sesion.UsuarioActualID == 0 || usuarioIdDelBody != Sesion.UsuarioActualID)
            return Results.BadRequest(new ErrorResponseDTO
            {
                Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."
            });

        return null;
    }

    public static void Mapear(WebApplication app)
    {
        // Checks run in order: permission first, then the session user, so a caller without
        // posArqueoCaja gets the permission result even if its user ID is also wrong.
        app.MapPost("/api/arqueos/caja", (ArqueoCajaRequestDTO req) =>
        {
            var chk = PermisosApi.Denegado("posArqueoCaja");
            if (chk != null) return chk;

            var chkUsuario = ValidarUsuarioDeLaSesion(req.UsuarioId);
            if (chkUsuario != null) return chkUsuario;

            // Any exception thrown by ArqueosPos becomes a 400 with only ex.Message, so the caller
            // sees a bad request rather than a server error.
            try
            {
                var resultado = ArqueosPos.RegistrarArqueoCaja(
                    req.CajaSesionId, req.UsuarioId, req.EfectivoContado,
                    req.Observaciones, req.Denominaciones, req.Ficha);
                return Results.Ok(resultado);
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        app.MapPost("/api/arqueos/tesoreria", (ArqueoTesoreriaRequestDTO req) =>
        {
            var chk = PermisosApi.Denegado("tesArqueo");
            if (chk != null) return chk;

            var chkUsuario = ValidarUsuarioDeLaSesion(req.UsuarioId);
            if (chkUsuario != null) return chkUsuario;

            try
            {
                var resultado = ArqueosPos.RegistrarArqueoTesoreria(
                    req.RepositorioId, req.UsuarioId, req.SaldoContado,
                    req.Observaciones, req.Denominaciones, req.Ficha);
                return Results.Ok(resultado);
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Unlike the two count routes, which return the ArqueosPos result as is, this one returns
        // only the document ID wrapped in DocumentoIdResponseDTO.
        app.MapPost("/api/arqueos/tesoreria/ajuste", (AjusteArqueoRequestDTO req) =>
        {
            var chk = PermisosApi.Denegado("tesArqueoAjuste");
            if (chk != null) return chk;

            var chkUsuario = ValidarUsuarioDeLaSesion(req.UsuarioId);
            if (chkUsuario != null) return chkUsuario;

            try
            {
                long docId = ArqueosPos.RegistrarAjusteArqueoTesoreria(
                    req.ArqueoId, req.UsuarioId, req.CuentaContableContraparteId, req.Ficha);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        app.MapGet("/api/arqueos/repositorios-arqueables", () =>
        {
            // This is the only read route that passes tesArqueo as well as posArqueosConsulta, and
            // the only one whose result goes out without DataTableJson.AJson.
            var chk = PermisosApi.Denegado("tesArqueo", "posArqueosConsulta");
            if (chk != null) return chk;

            return Results.Ok(ArqueosPos.ObtenerRepositoriosArqueables());
        });

        // The parameters come from the query string by name, and a missing or unparsable int or
        // DateTime fails binding before the handler runs.
        app.MapGet("/api/arqueos/caja", (int sucursalId, int cajaId, int usuarioId, DateTime desde, DateTime hasta) =>
        {
            var chk = PermisosApi.Denegado("posArqueosConsulta");
            if (chk != null) return chk;

            return Results.Ok(DataTableJson.AJson(
                ArqueosPos.ObtenerArqueosCaja(sucursalId, cajaId, usuarioId, desde, hasta)));
        });

        app.MapGet("/api/arqueos/tesoreria", (int repositorioId, DateTime desde, DateTime hasta) =>
        {
            var chk = PermisosApi.Denegado("posArqueosConsulta");
            if (chk != null) return chk;

            return Results.Ok(DataTableJson.AJson(
                ArqueosPos.ObtenerArqueosTesoreria(repositorioId, desde, hasta)));
        });

        app.MapGet("/api/arqueos/resumen-cajeros", (int sucursalId, DateTime desde, DateTime hasta) =>
        {
            var chk = PermisosApi.Denegado("posArqueosConsulta");
            if (chk != null) return chk;

            return Results.Ok(DataTableJson.AJson(
                ArqueosPos.ObtenerResumenPorCajero(sucursalId, desde, hasta)));
        });

        // The handler does not check tipo, so any route text reaches ObtenerDenominacionesArqueo
        // as is; an arqueoId that is not a long fails binding.
        app.MapGet("/api/arqueos/{tipo}/{arqueoId}/denominaciones", (string tipo, long arqueoId) =>
        {
            var chk = PermisosApi.Denegado("posArqueosConsulta");
            if (chk != null) return chk;

            return Results.Ok(DataTableJson.AJson(
                ArqueosPos.ObtenerDenominacionesArqueo(tipo, arqueoId)));
        });
    }
}
