using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

/// <summary>Rutas del catálogo de series de folios.</summary>
public static class FoliosEndpoints
{
    public static void Mapear(WebApplication app)
    {
        // GRID: rejilla filtrable por texto global. Recibe el filtro como string plano en el query string.
        app.MapGet("/api/folios/grid", (string? filtroTexto) =>
            Results.Ok(DataTableJson.AJson(FoliosPos.ObtenerGrid(filtroTexto))));

        // REPORTE: todos los filtros son opcionales; si no llega soloActivas se toma como false.
        app.MapGet("/api/folios/reporte", (int? empresaId, int? sucursalId, string? moduloCodigo,
                                            int? tipoDocumentoId, bool? soloActivas) =>
            Results.Ok(DataTableJson.AJson(FoliosPos.ObtenerReporte(empresaId, sucursalId, moduloCodigo,
                                                                     tipoDocumentoId, soloActivas ?? false))));

        // SERIE-EXISTENTE: avisa de posibles duplicados al teclear el nombre de una serie. Siempre
        // devuelve un FolioSerieExistenteDTO en lugar de responder 404.
        app.MapGet("/api/folios/serie-existente", (int sucursalId, int tipoDocumentoId, string? serie) =>
            Results.Ok(FoliosPos.BuscarSerieExistente(sucursalId, tipoDocumentoId, serie)));

        // GUARDAR: alta y edición comparten endpoint. Las excepciones no se capturan aquí.
        app.MapPost("/api/folios/guardar", (SerieFolioGuardarDTO dto) =>
        {
            var denegado = PermisosApi.Denegado("posFolios");
            if (denegado != null) return denegado;
            return Results.Ok(new GuardarCatalogoSimpleResponseDTO
            {
                Id = FoliosPos.GuardarSerieFolio(dto)
            });
        });

        // MARCAR-ACTIVA: sin posFolios responde 403; cualquier error se responde como 400 con su mensaje.
        app.MapPost("/api/folios/{id}/marcar-activa", (int id) =>
        {
            var denegado = PermisosApi.Denegado("posFolios");
            if (denegado != null) return denegado;
            try
            {
                FoliosPos.MarcarSerieActiva(id);
                return Results.Ok();
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
    }
}
