/*
 * Maps HTTP routes for returns of sale tickets and of purchases onto DevolucionesPos and
 * DevolucionesComprasPos. Every GET route fetches a DataTable by id, folio or date range and
 * answers 200 with it converted by DataTableJson.AJson. The two POST routes bind a JSON body, run
 * PermisosApi checks that stop the request by returning their non-null result, and then register
 * the return. An exception inside the try becomes a 400 with its message in
 * ErrorResponseDTO.Mensaje.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using TELTAREL;

namespace TELTAREL;

/// <summary>
/// Body of POST /api/devoluciones; DocumentoOriginalId names the original ticket and also selects
/// the branch used in the permission check.
/// </summary>
public class RegistrarDevolucionRequestDTO
{
    public long DocumentoOriginalId { get; set; }
    public List<LineaDevolucionDTO> Lineas { get; set; }
    public int UsuarioId { get; set; }
    public long? CajaSesionId { get; set; }
    public string Motivo { get; set; }
}

/// <summary>
/// Body of POST /api/devoluciones-compras; unlike the sale version it carries no cash session id.
/// </summary>
public class RegistrarDevolucionCompraRequestDTO
{
    public long DocumentoOriginalId { get; set; }
    public List<LineaDevolucionCompraDTO> Lineas { get; set; }
    public int UsuarioId { get; set; }
    public string Motivo { get; set; }
}

public static class DevolucionesEndpoints
{
    public static void Mapear(WebApplication app)
    {
        // documentoId is bound from the route as a long, and the table is returned as JSON without
        // further checks.
        app.MapGet("/api/devoluciones/ticket/{documentoId}", (long documentoId) =>
        {
            var dt = DevolucionesPos.ObtenerTicketParaDevolucion(documentoId);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        app.MapPost("/api/devoluciones", (RegistrarDevolucionRequestDTO req) =>
        {
            // The user-match check runs before the try, so its response is returned as is and
            // never turned into a 400.
            var noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId);
            if (noCoincide != null) return noCoincide;
            try
            {
                // This check sits inside the try, so an exception while resolving the ticket's
                // branch is also answered as 400 with its message.
                var guard = PermisosApi.DenegadoSalvoCaja(DevolucionesPos.SucursalDelTicket(req.DocumentoOriginalId), req.CajaSesionId, "DEVOLUCIONES", "posDevoluciones", "posDevoluciones");
                if (guard != null) return guard;
                var resultado = DevolucionesPos.RegistrarDevolucion(
                    req.DocumentoOriginalId, req.Lineas, req.UsuarioId, req.CajaSesionId, req.Motivo);
                return Results.Ok(resultado);
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Compras: busqueda de la compra original y registro de devolucion
        app.MapGet("/api/devoluciones-compras/compra/{documentoId}", (long documentoId) =>
        {
            var dt = DevolucionesComprasPos.ObtenerCompraParaDevolucion(documentoId);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        app.MapPost("/api/devoluciones-compras", (RegistrarDevolucionCompraRequestDTO req) =>
        {
            // Here the permission check comes first and the user check second, both outside the
            // try.
            var perm = PermisosApi.Denegado("cxpDevoluciones");
            if (perm != null) return perm;
            var noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId);
            if (noCoincide != null) return noCoincide;
            try
            {
                var resultado = DevolucionesComprasPos.RegistrarDevolucionCompra(
                    req.DocumentoOriginalId, req.Lineas, req.UsuarioId, req.Motivo);
                return Results.Ok(resultado);
            }
            catch (Exception ex)
            {
                // Any exception from RegistrarDevolucionCompra becomes a 400 that carries only its
                // message.
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        app.MapGet("/api/devoluciones/ticket-por-folio/{folio}", (long folio) =>
        {
            var dt = DevolucionesPos.BuscarTicketPorFolio(folio);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        app.MapGet("/api/devoluciones/tickets-por-fecha", (int sucursalId, DateTime desde, DateTime hasta) =>
        {
            var dt = DevolucionesPos.BuscarTicketsPorFecha(sucursalId, desde, hasta);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        app.MapGet("/api/devoluciones-compras/compras-por-folio/{folio}", (long folio) =>
        {
            var dt = DevolucionesComprasPos.ObtenerComprasPorFolio(folio);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // sucursalId is nullable here, so the query may omit it, whereas tickets-por-fecha
        // requires it.
        app.MapGet("/api/devoluciones-compras/compras-por-fecha", (int? sucursalId, DateTime desde, DateTime hasta) =>
        {
            var dt = DevolucionesComprasPos.ObtenerComprasPorFecha(sucursalId, desde, hasta);
            return Results.Ok(DataTableJson.AJson(dt));
        });
    }
}
