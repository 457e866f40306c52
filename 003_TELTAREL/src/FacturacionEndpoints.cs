/*
 * Maps HTTP routes for electronic invoicing (stamping, cancellation, global invoices, advances and
 * payment complements), for integrity checks and for postal-code lookup onto the web application.
 * Each handler binds its body, route or query values and passes them unchanged to a static method
 * on another class. Table results go through DataTableJson.AJson before being returned as 200.
 * Where a handler has a try block, any exception becomes a 400 whose body holds only the exception
 * message; handlers without one let exceptions reach the normal ASP.NET Core pipeline.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TELTAREL;

/// <summary>DTO del body del POST /api/facturacion/timbrar-complemento-pago.</summary>
public class TimbrarComplementoPagoRequestDTO
{
    /// <summary>
    /// Bound from the JSON body; it identifies the collection document whose payment complement is
    /// stamped.
    /// </summary>
    public long DocumentoCobroId { get; set; }
    public int UsuarioId { get; set; }
}

public static class FacturacionEndpoints
    {
        /// <summary>
        /// Must run during startup, before the application starts serving requests, because the
        /// routes are registered on the app instance it receives.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            app.MapPost("/api/facturacion/timbrar", (TimbrarDocumentoRequestDTO req) =>
            {
                try
                {
                    // The service result is returned as-is with 200, so the response shape is
                    // whatever TimbrarDocumento returns.
                    var r = FacturacionElectronicaPos.TimbrarDocumento(req.DocumentoId, req.UsuarioId);
                    return Results.Ok(r);
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // sucursalId may be omitted and is passed as null. desde and hasta are non-nullable
            // DateTime values, so a missing or unparsable value is rejected with 400 by the
            // framework before the lambda runs.
            app.MapGet("/api/facturacion/documentos-por-facturar", (int? sucursalId, DateTime desde, DateTime hasta) =>
                Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerDocumentosPorFacturar(sucursalId, desde, hasta))));

            // id must parse as a long. A value such as "abc" fails binding and the handler is not
            // called.
            app.MapGet("/api/facturacion/historial/{id}", (long id) =>
            {
                try { return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.ObtenerHistorialFiscal(id))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/integridad/verificar", (DateTime desde, DateTime hasta) =>
            {
                try { return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.Verificar(desde, hasta))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/integridad/resumen", (DateTime desde, DateTime hasta) =>
            {
                try { return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.ResumenPorModulo(desde, hasta))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/facturacion/anticipos-sin-cfdi", (DateTime desde, DateTime hasta) =>
                Results.Ok(DataTableJson.AJson(AnticipoFiscalPos.ObtenerAnticiposSinCfdi(desde, hasta))));

            // Reuses the stamping request DTO, so DocumentoId here refers to the advance payment
            // document. Only the id of the newly generated CFDI document is returned.
            app.MapPost("/api/facturacion/anticipo/cfdi", (TimbrarDocumentoRequestDTO req) =>
            {
                try
                {
                    var id = AnticipoFiscalPos.GenerarCfdiDeAnticipo(req.DocumentoId, req.UsuarioId);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // Same body shape as the advance CFDI route. This route creates the egress document
            // for an advance that has already been applied and returns its id.
            app.MapPost("/api/facturacion/anticipo/egreso", (TimbrarDocumentoRequestDTO req) =>
            {
                try
                {
                    var id = AnticipoFiscalPos.GenerarEgresoDeAnticipoAplicado(req.DocumentoId, req.UsuarioId);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/facturacion/cobros-por-complementar-pago",
                (int? sucursalId, DateTime desde, DateTime hasta) =>
                Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerCobrosPorComplementarPago(
                    sucursalId, desde, hasta))));

            app.MapGet("/api/facturacion/consulta-cfdi",
                (int? sucursalId, string estatus, DateTime desde, DateTime hasta) =>
                Results.Ok(DataTableJson.AJson(FacturacionElectronicaPos.ObtenerConsultaCfdi(
                    sucursalId, estatus, desde, hasta))));

            // All ticket ids in the body are handed over in one call and produce one global
            // invoice, whose document id is returned.
            app.MapPost("/api/facturacion/factura-global",
                (GenerarFacturaGlobalRequestDTO req) =>
                {
                    try
                    {
                        var gid = FacturacionElectronicaPos.GenerarFacturaGlobal(req.TicketIds, req.UsuarioId);
                        return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = gid });
                    }
                    catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
                });

            app.MapPost("/api/facturacion/cancelar", (CancelarCfdiRequestDTO req) =>
            {
                try
                {
                    // UuidSustitucion is forwarded even when the caller leaves it unset; the
                    // service receives it together with the cancellation reason.
                    var r = FacturacionElectronicaPos.CancelarCfdi(
                        req.DocumentoId, req.Motivo, req.UsuarioId, req.UuidSustitucion);
                    return Results.Ok(r);
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // The document id is a route segment in the middle of the path, so a GET to
            // /api/facturacion/15/estatus-cancelacion checks document 15.
            app.MapGet("/api/facturacion/{documentoId}/estatus-cancelacion", (long documentoId) =>
            {
                try
                {
                    var r = FacturacionElectronicaPos.VerificarEstatusCancelacion(documentoId);
                    return Results.Ok(r);
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // No try block wraps this call, so an exception while loading the certificate and key
            // is not turned into a 400 with a message here.
            app.MapPost("/api/facturacion/cargar-csd", (CargarCsdRequestDTO req) =>
            {
                var r = FacturacionElectronicaPos.CargarCsdFacturama(
                    req.EmpresaId, req.CertificadoBase64, req.LlaveBase64, req.ContrasenaLlave);
                return Results.Ok(r);
            });

            app.MapPost("/api/facturacion/timbrar-complemento-pago", (TimbrarComplementoPagoRequestDTO req) =>
            {
                try
                {
                    var r = FacturacionElectronicaPos.TimbrarComplementoPago(
                        req.DocumentoCobroId, req.UsuarioId);
                    return Results.Ok(r);
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/facturacion/{documentoId}/cfdi-pdf", (long documentoId) =>
            {
                var pdf = FacturacionElectronicaPos.ObtenerCfdiPdf(documentoId);
                // Both a null result and a zero-length array give 404, so a client never receives
                // an empty PDF file.
                if (pdf is null || pdf.Length == 0) return Results.NotFound();
                // The download name is built from the id, for example documentoId 42 gives
                // "CFDI-42.pdf".
                return Results.File(pdf, "application/pdf", "CFDI-" + Conversions.ToString(documentoId) + ".pdf");
            });

            // The postal code is bound as a string, so leading zeros are kept when it is passed to
            // the catalog lookup.
            app.MapGet("/api/catalogo-cp/{codigoPostal}", (string codigoPostal) =>
                Results.Ok(DataTableJson.AJson(CatalogoCPPos.BuscarPorCP(codigoPostal))));
        }
}
