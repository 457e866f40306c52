/*
 * Maps the company routes onto the web application. Three GET routes return their table results
 * converted by DataTableJson.AJson. The POST routes save a company, store its logo or deactivate
 * it. Only the save route catches exceptions and turns them into a 400 carrying the message. After
 * a successful save, it also clears two cached settings in SistemaBootstrap.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic.CompilerServices;

namespace TELTAREL
{
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule]
    public sealed class EmpresasEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/empresas/grid", () => Results.Ok(DataTableJson.AJson(EmpresasPos.ObtenerEmpresasParaGrid())));
            app.MapGet("/api/empresas/{empresaId}/detalle", (int empresaId) => Results.Ok(DataTableJson.AJson(EmpresasPos.ObtenerEmpresaDetalle(empresaId))));
            app.MapGet("/api/empresas/{empresaId}/listas-precio", (int empresaId) => Results.Ok(DataTableJson.AJson(EmpresasPos.ObtenerListasPrecioEmpresa(empresaId))));
            app.MapPost("/api/empresas/guardar", (EmpresaGuardarDTO dto) =>
            {
                try
                {
                    var newId = EmpresasPos.GuardarEmpresa(dto);
                    // These two cache invalidations run only after GuardarEmpresa returns without
                    // throwing, so a failed save leaves both cached settings as they were.
                    SistemaBootstrap.InvalidarCachePermiteVenderSinExistencia();
                    SistemaBootstrap.InvalidarCacheLimiteDiferenciaCaja();
                    return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = newId });
                }
                catch (Exception ex)
                {
                    // The exception is recorded in the Visual Basic runtime's project error state
                    // and cleared again before the 400 response is returned.
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    var result = Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            app.MapPost("/api/empresas/guardar-logo", (GuardarLogoEmpresaRequestDTO req) =>
            {
                // Contenido may be null and is passed on unchecked; with no try here, any
                // exception from GuardarLogo escapes the handler instead of becoming a 400.
                EmpresasPos.GuardarLogo(req.EmpresaId, req.Contenido);
                return Results.Ok();
            });
            app.MapPost("/api/empresas/{empresaId}/desactivar", (int empresaId) =>
            {
                // Like the logo route, deactivation has no try, so errors are not turned into an
                // ErrorResponseDTO.
                EmpresasPos.DesactivarEmpresa(empresaId);
                return Results.Ok();
            });
        }
    }

    public class GuardarLogoEmpresaRequestDTO
    {
        public int EmpresaId { get; set; }
        public byte[]? Contenido { get; set; }
    }
}
