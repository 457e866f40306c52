using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

/// <summary>Rutas del historial de ventas y precios.</summary>
public static class HistorialVentasEndpoints
{
    public static void Mapear(WebApplication app)
    {
        // CLIENTE: historial entre fechas para un cliente, con tope configurable (default 200).
        app.MapGet("/api/historial-ventas/cliente/{clienteId:int}",
                   (int clienteId, DateTime? desde, DateTime? hasta, int? tope) =>
        {
            try
            {
                return Results.Ok(DataTableJson.AJson(HistorialVentasPos.ObtenerDocumentosDeCliente(
                    clienteId, desde, hasta, tope ?? 200)));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // DOCUMENTO -> PARTIDAS: partidas de un documento del historial; el id va en la ruta.
        app.MapGet("/api/historial-ventas/documento/{documentoId:long}/partidas", (long documentoId) =>
        {
            try
            {
                return Results.Ok(DataTableJson.AJson(HistorialVentasPos.ObtenerPartidasDeDocumento(documentoId)));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // ARTICULO ULTIMOS PRECIOS: "¿a qué precio le vendí este artículo a cada cliente?" (tope default 200).
        app.MapGet("/api/historial-ventas/articulo/{articuloId:int}/ultimos-precios",
                   (int articuloId, int? tope) =>
        {
            try
            {
                return Results.Ok(DataTableJson.AJson(
                    HistorialVentasPos.ObtenerUltimosPreciosPorCliente(articuloId, tope ?? 200)));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
    }
}
