/*
 * Declares the request and response shapes for the audit and banking screens and registers the
 * audit HTTP routes on the web application. Mapear must be called on the app so that these routes
 * exist. Read routes take their filters from the query string, pass them to static query classes
 * and turn the returned table into JSON with DataTableJson.AJson inside a 200 response. The two
 * POST routes forward a JSON body to the matching registration call. Only the catalog routes check
 * the sisAuditoriaCatalogos permission first and turn exceptions into 400 responses.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic;
using System;
using System.Data.Common;

namespace TELTAREL;


/// <summary>
/// JSON body of /api/bitacora/registrar; its four values reach Bitacora.RegistrarBitacora in this
/// order.
/// </summary>
public class RegistrarBitacoraRequestDTO
{
    public string Accion { get; set; }
    public string Entidad { get; set; }
    public string EntidadId { get; set; }
    public string Detalle { get; set; }
}



/// <summary>
/// JSON body of /api/auditoria/registrar-autorizacion; the route passes all thirteen properties to
/// RegistrarAutorizacion by position, so their order there must match the call.
/// </summary>
public class RegistrarAutorizacionRequestDTO
{
    public int? TipoDocumentoId { get; set; }
    public string? TipoDocumentoCodigo { get; set; }
    public string Motivo { get; set; }
    public int UsuarioSolicitoId { get; set; }
    public int UsuarioAutorizoId { get; set; }
    public string? UsuarioAutorizoNombre { get; set; }
    public string Entidad { get; set; }
    public string EntidadId { get; set; }
    public string ValorOriginal { get; set; }
    public string ValorNuevo { get; set; }
    public string Detalle { get; set; }
    public long? DocumentoId { get; set; }
    public int? CajaId { get; set; }
}



public static class AuditoriaEndpoints
{
    public static void Mapear(WebApplication app)
    {
        // desde and hasta are bound from the query string as DateTime values; the returned table
        // goes through DataTableJson.AJson and then into a 200 response.
        app.MapGet("/api/auditoria/autorizaciones", (DateTime desde, DateTime hasta, string filtro) =>
            Results.Ok(DataTableJson.AJson(AutorizacionesReportePos.ObtenerAutorizaciones(desde, hasta, filtro))));

        app.MapGet("/api/auditoria/cancelaciones", (DateTime desde, DateTime hasta, string filtro, string usuario, int? sucursalId, string modulo) =>
            Results.Ok(DataTableJson.AJson(DocumentosPos.ObtenerHistorialCancelaciones(desde, hasta, filtro, usuario, sucursalId, modulo))));

        app.MapGet("/api/auditoria/bitacora", (DateTime desde, DateTime hasta, string filtro, string usuario, string accion, string modulo, string formulario) =>
            Results.Ok(DataTableJson.AJson(Bitacora.ObtenerBitacora(desde, hasta, filtro, usuario, accion, modulo, formulario))));

        app.MapGet("/api/auditoria/bitacora-valores-filtro", (DateTime desde, DateTime hasta) =>
            Results.Ok(DataTableJson.AJson(Bitacora.ObtenerValoresFiltroBitacora(desde, hasta))));

        app.MapGet("/api/auditoria/procesos-ejecutados", (DateTime desde, DateTime hasta, string usuario) =>
            Results.Ok(DataTableJson.AJson(Bitacora.ObtenerProcesosEjecutados(desde, hasta, usuario))));

        // The handler returns an empty 200 once RegistrarAutorizacion returns; any exception it
        // throws is not caught here.
        app.MapPost("/api/auditoria/registrar-autorizacion", (RegistrarAutorizacionRequestDTO req) =>
        {
            AutorizacionesReportePos.RegistrarAutorizacion(req.TipoDocumentoId, req.TipoDocumentoCodigo, req.Motivo,
                req.UsuarioSolicitoId, req.UsuarioAutorizoId, req.UsuarioAutorizoNombre,
                req.Entidad, req.EntidadId, req.ValorOriginal, req.ValorNuevo, req.Detalle,
                req.DocumentoId, req.CajaId);
            return Results.Ok();
        });

        app.MapPost("/api/bitacora/registrar", (RegistrarBitacoraRequestDTO req) =>
        {
            Bitacora.RegistrarBitacora(req.Accion, req.Entidad, req.EntidadId, req.Detalle);
            return Results.Ok();
        });

        // Denegado returns a ready result when the caller lacks sisAuditoriaCatalogos, and that
        // result is sent unchanged before any query runs; null lets the request go on.
        app.MapGet("/api/auditoria/catalogos", (DateTime desde, DateTime hasta, string tabla, string usuario, string campo, string filtro, bool? soloFueraDeLaApp) =>
        {
            var denegado = PermisosApi.Denegado("sisAuditoriaCatalogos");
            if (denegado is not null) return denegado;

            try
            {
                // Comparing with true turns the optional flag into a plain bool: a missing value
                // or false both become false, and only true becomes true.
                return Results.Ok(DataTableJson.AJson(AuditoriaCatalogosPos.ObtenerCambios(desde, hasta, tabla, usuario, campo, filtro, soloFueraDeLaApp == true)));
            }
            catch (Exception ex)
            {
                // The exception text is sent to the client as the Mensaje of a 400 response
                // instead of letting the error escape the handler.
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        app.MapGet("/api/auditoria/catalogos/historial", (string tabla, string registroId) =>
        {
            var denegado = PermisosApi.Denegado("sisAuditoriaCatalogos");
            if (denegado is not null) return denegado;

            try
            {
                return Results.Ok(DataTableJson.AJson(AuditoriaCatalogosPos.ObtenerHistorial(tabla, registroId)));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        app.MapGet("/api/auditoria/catalogos/valores-filtro", (DateTime desde, DateTime hasta) =>
        {
            var denegado = PermisosApi.Denegado("sisAuditoriaCatalogos");
            if (denegado is not null) return denegado;

            try
            {
                return Results.Ok(DataTableJson.AJson(AuditoriaCatalogosPos.ObtenerValoresFiltro(desde, hasta)));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Reports when catalog tracking starts, taken from ObtenerInicio, and how many tables it
        // covers, from ContarTablasVigiladas, in one object.
        app.MapGet("/api/auditoria/catalogos/estado", () =>
        {
            var denegado = PermisosApi.Denegado("sisAuditoriaCatalogos");
            if (denegado is not null) return denegado;

            try
            {
                return Results.Ok(new AuditoriaCatalogosEstadoDTO
                {
                    Desde = AuditoriaCatalogosPos.ObtenerInicio(),
                    TablasVigiladas = AuditoriaCatalogosPos.ContarTablasVigiladas()
                });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
    }
}

/// <summary>
/// Response of /api/auditoria/catalogos/estado.
/// </summary>
public class AuditoriaCatalogosEstadoDTO
{
    /// <summary>
    /// Nullable, so the response can carry no start date.
    /// </summary>
    public DateTime? Desde { get; set; }
    public int TablasVigiladas { get; set; }
}




/// <summary>
/// Request shape for saving a bank; ClaveSat and RazonSocial may be left out.
/// </summary>
public class GuardarBancoRequestDTO
{
    public int Id { get; set; }
    public string? ClaveSat { get; set; }
    public string Nombre { get; set; }
    public string? RazonSocial { get; set; }
    public bool Activo { get; set; }
}


/// <summary>
/// Request shape for saving a terminal; the three commission values and FormaPagoId are nullable,
/// so a terminal can be saved without them.
/// </summary>
public class GuardarTerminalRequestDTO
{
    public int Id { get; set; }
    public int CajaId { get; set; }
    public int? FormaPagoId { get; set; }
    public int RepositorioId { get; set; }
    public string? Afiliacion { get; set; }
    public decimal? ComisionPorcentaje { get; set; }
    public decimal? ComisionFija { get; set; }
    public decimal? ComisionIvaTasa { get; set; }
    public bool Activo { get; set; }
    public int UsuarioId { get; set; }
}


/// <summary>
/// Unlike the terminal request, every commission value here is a plain decimal, so a value left out
/// of the JSON arrives as 0 rather than null.
/// </summary>
public class GuardarComisionCuentaRequestDTO
{
    public int RepositorioId { get; set; }
    public int FormaPagoId { get; set; }
    public decimal ComisionPorcentaje { get; set; }
    public decimal ComisionFija { get; set; }
    public decimal ComisionIvaTasa { get; set; }
    public int UsuarioId { get; set; }
}
