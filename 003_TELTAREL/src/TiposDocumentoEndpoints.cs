/*
 * Registers the HTTP routes for administering document types, each handing its work to a static
 * TiposDocumentoPos method and wrapping the result in Results.Ok. Read routes return tables
 * through DataTableJson.AJson or small response DTOs and make no permission check. Every POST
 * route first asks PermisosApi.Denegado about the posTiposDocumento permission and returns that
 * result unchanged when it is not null. Only the key suggestion route turns exceptions into a 400
 * response.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using TELTAREL;

namespace TELTAREL;

public static class TiposDocumentoEndpoints
{
    /// <summary>
    /// Must be called on the built WebApplication before it runs; handler parameters not named in a
    /// route template bind from the query string.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        app.MapGet("/api/tipos-documento-admin/por-proceso/{procesoNegocio}", (string procesoNegocio) =>
            Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerTiposPorProcesoNegocio(procesoNegocio))));

        app.MapGet("/api/tipos-documento-admin/generos", () =>
            Results.Ok(new GenerosResponseDTO { Generos = TiposDocumentoPos.ObtenerGenerosDistintos() }));

        app.MapGet("/api/tipos-documento-admin/procesos", () =>
            Results.Ok(new ProcesosResponseDTO { Procesos = TiposDocumentoPos.ObtenerProcesosNegocioDistintos() }));

        // All three query values are non-nullable strings, so minimal API binding rejects a
        // request missing any of them with 400 before the handler runs.
        app.MapGet("/api/tipos-documento-admin/sugerir-clave", (string letraModulo, string direccion, string procesoNegocio) =>
        {
            // Only this route catches exceptions: a failure from SugerirClave becomes 400 with the
            // exception message in ErrorResponseDTO, while the other routes let exceptions
            // propagate.
            try
            {
                return Results.Ok(TiposDocumentoPos.SugerirClave(letraModulo, direccion, procesoNegocio));
            }
            catch (System.Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        app.MapGet("/api/tipos-documento-admin/modulos", () =>
            Results.Ok(new ModulosResponseDTO { Modulos = TiposDocumentoPos.ObtenerModulosDistintos() }));

        // Every filter is a required query value, so callers must send all three parameters even
        // when they do not want to filter by one.
        app.MapGet("/api/tipos-documento-admin/grid", (string filtroGenero, string filtroModulo, string filtroTexto) =>
            Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerGrid(filtroGenero, filtroModulo, filtroTexto))));

        // The id binds as int, so a non-numeric path segment fails binding and yields 400.
        app.MapGet("/api/tipos-documento-admin/{tipoDocumentoId}/detalle", (int tipoDocumentoId) =>
            Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerPorId(tipoDocumentoId))));

        app.MapGet("/api/tipos-documento-admin/{tipoDocumentoId}/plantilla-poliza", (int tipoDocumentoId) =>
            Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerPlantillaPoliza(tipoDocumentoId))));

        app.MapPost("/api/tipos-documento-admin/plantilla-poliza/agregar", (LineaPolizaGuardarDTO dto) =>
        {
            // A non-null result is an already built denial response and goes back as is, so
            // AgregarLineaPoliza never runs without the permission.
            var denegado = PermisosApi.Denegado("posTiposDocumento");
            if (denegado != null) return denegado;
            return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = TiposDocumentoPos.AgregarLineaPoliza(dto) });
        });

        app.MapPost("/api/tipos-documento-admin/plantilla-poliza/{id}/quitar", (int id) =>
        {
            var denegado = PermisosApi.Denegado("posTiposDocumento");
            if (denegado != null) return denegado;
            // Calls DesactivarLineaPoliza and then answers 200 with no body; the caller gets no
            // confirmation data.
            TiposDocumentoPos.DesactivarLineaPoliza(id);
            return Results.Ok();
        });

        app.MapGet("/api/tipos-documento-admin/{tipoDocumentoId}/folios", (int tipoDocumentoId) =>
            Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerFoliosPorTipo(tipoDocumentoId))));

        app.MapPost("/api/tipos-documento-admin/guardar", (TipoDocumentoGuardarDTO dto) =>
        {
            var denegado = PermisosApi.Denegado("posTiposDocumento");
            if (denegado != null) return denegado;
            // The value returned by GuardarTipoDocumento comes back as Id in
            // GuardarCatalogoSimpleResponseDTO, the same shape the policy line add route uses.
            return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = TiposDocumentoPos.GuardarTipoDocumento(dto) });
        });

        app.MapPost("/api/tipos-documento-admin/{id}/desactivar", (int id) =>
        {
            var denegado = PermisosApi.Denegado("posTiposDocumento");
            if (denegado != null) return denegado;
            TiposDocumentoPos.DesactivarTipoDocumento(id);
            return Results.Ok();
        });

        // soloTicketMostrador is optional: when the query omits it, null becomes false through ??
        // before it reaches ObtenerTiposParaVenta.
        app.MapGet("/api/tipos-documento-admin/para-venta", (bool? soloTicketMostrador) =>
            Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerTiposParaVenta(soloTicketMostrador ?? false))));
    }
}
