/*
 * Registers the purchasing HTTP routes on the web app. Each handler binds its input from the body,
 * route or query string, calls a static service (ComprasPos, DocumentosPos, InventarioPos or
 * ReportesComprasPos), and returns either a small response DTO or a DataTable converted with
 * DataTableJson.AJson. The cancel and settle routes first check that the caller has a session,
 * then that the caller matches the request's user, and then that the caller holds the named
 * permission. Several handlers turn any exception into a 400 carrying its message in
 * ErrorResponseDTO. Handlers without a try let exceptions reach the host pipeline.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

/// <summary>
/// Holds no state. The Sesion checks read whatever session the service layer currently exposes.
/// </summary>
public static class ComprasEndpoints
{
    /// <summary>
    /// Adds every purchasing and purchase-report route to the given app. Call it during startup
    /// along with the other endpoint classes' Mapear methods.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // === RegistrarCompra ===
        app.MapPost("/api/documentos/compra", (RegistrarCompraRequestDTO req) =>
        {
            try
            {
                // Passes all DTO fields positionally to the service. IntentoId is the key that the
                // por-intento route later looks up, so a client that lost this response can ask
                // whether its document was created.
                var id = ComprasPos.RegistrarCompra(
                    req.TipoDocumentoCodigo, req.ProveedorId, req.SucursalId, req.AlmacenId,
                    req.UsuarioId, req.FechaVencimiento, req.Lineas, req.Observaciones,
                    req.DocumentoReferenciaId, req.MonedaId, req.FleteImporte, req.IntentoId,
                    req.IndirectosImporte, req.ManiobrasImporte);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex)
            {
                // Any failure, whether validation or data access, becomes a 400 with the raw
                // exception message. This route has no session or permission check of its own.
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // === DocumentoIdPorIntento (idempotencia del form de captura) ===
        app.MapGet("/api/documentos/compra/por-intento/{intentoId}", (string intentoId) =>
        {
            var docId = DocumentosPos.ObtenerDocumentoPorIntento(intentoId);
            // A null result means no document is recorded for that attempt key and gives 404.
            // Otherwise the nullable id is unwrapped into the response.
            return docId is null
                ? Results.NotFound()
                : Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId.Value });
        });

        // === CancelarCompra ===
        app.MapPost("/api/documentos/compra/cancelar", (CancelarCompraRequestDTO req) =>
        {
            // A session user ID of 0 means nobody is logged in. The body's UsuarioId must also
            // equal the session user, so a request cannot name a different user as the one
            // cancelling.
            if (Sesion.UsuarioActualID == 0 || req.UsuarioId != Sesion.UsuarioActualID)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
            // Checked after the session test, so an anonymous caller always gets the session
            // message first. Both refusals use 400 rather than 401 or 403.
            if (!Sesion.TienePermiso("cxpCancelarCompra"))
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No tienes permiso para cancelar documentos de compra." });
            try
            {
                var id = ComprasPos.CancelarCompra(req.DocumentoId, req.UsuarioId, req.Motivo);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex)
            {
                // Errors thrown by the cancellation service, such as a document that cannot be
                // cancelled, reach the client as their message text.
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // === SaldarPedidos ===
        app.MapPost("/api/compras/pedidos/saldar", (SaldarPedidosRequestDTO req) =>
        {
            // Uses the same session and user-match rule as cancellation, but with the
            // cxpSaldarPedido permission.
            if (Sesion.UsuarioActualID == 0 || req.UsuarioId != Sesion.UsuarioActualID)
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
            if (!Sesion.TienePermiso("cxpSaldarPedido"))
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No tienes permiso para saldar pedidos." });
            try
            {
                // Returns the service's result object as is, rather than wrapping a single id the
                // way cancellation does.
                return Results.Ok(ComprasPos.SaldarPedidos(req.DocumentoIds, req.UsuarioId, req.Motivo));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // === ObtenerComprasParaConsulta ===
        app.MapGet("/api/compras/consulta", (int? proveedorId, string estatus,
                                             DateTime desde, DateTime hasta, long? folio,
                                             string tipoCodigo, string filtro) =>
        {
            // desde and hasta are non-nullable DateTime query values, so the request must supply
            // both for binding to succeed. The remaining filters are passed through unchanged.
            var dt = ComprasPos.ObtenerComprasParaConsulta(proveedorId, estatus, desde, hasta, folio, tipoCodigo, filtro);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // === ObtenerTiposCompraParaCombo ===
        app.MapGet("/api/compras/tipos-para-combo", () =>
        {
            var dt = ComprasPos.ObtenerTiposCompraParaCombo();
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // === Detalle de inventario de un documento (para ver líneas en la captura) ===
        app.MapGet("/api/documentos/{documentoId}/detalle-inventario", (long documentoId) =>
        {
            var dt = InventarioPos.ObtenerDetalleDocumentoInventario(documentoId);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // === Proveedores para combo ===
        app.MapGet("/api/compras/proveedores-para-combo", () =>
        {
            var dt = ComprasPos.ObtenerProveedoresParaComboCompra();
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // === ObtenerDescuentoCascada ===
        app.MapGet("/api/compras/descuento-cascada/{proveedorId}", (int proveedorId) =>
        {
            // No try block here, so a service exception is not converted to a 400 like on the
            // write routes.
            var valor = ComprasPos.CalcularDescuentoCascada(proveedorId);
            return Results.Ok(new DecimalResponseDTO { Valor = valor });
        });

        // === ObtenerSaldoProveedorCredito ===
        app.MapGet("/api/compras/saldo-credito/{proveedorId}", (int proveedorId) =>
        {
            var valor = ComprasPos.ObtenerSaldoProveedorCredito(proveedorId);
            return Results.Ok(new DecimalResponseDTO { Valor = valor });
        });

        // === CalcularDetalleCompraLote ===
        app.MapPost("/api/compras/calcular-detalle-lote", (List<LineaCompraDTO> lineas) =>
        {
            // Computes line details for the posted lines in one batch and returns them without a
            // try block.
            var detalles = ComprasPos.CalcularDetalleCompraLote(lineas);
            return Results.Ok(detalles);
        });

        // === ObtenerLineasDisponiblesParaJalar ===
        app.MapGet("/api/compras/lineas-disponibles/{documentoId}", (long documentoId) =>
        {
            try
            {
                // Service errors, for example an unknown document, become a 400 with the message.
                var lista = ComprasPos.ObtenerLineasDisponiblesParaJalar(documentoId);
                return Results.Ok(lista);
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // === ContarArticulosConLimites ===
        app.MapGet("/api/compras/articulos-con-limites/{almacenId}", (int almacenId) =>
        {
            var count = ComprasPos.ContarArticulosConLimites(almacenId);
            // The count is sent in the same Valor field that the decimal-amount routes use, so
            // clients read it as a number.
            return Results.Ok(new DecimalResponseDTO { Valor = count });
        });

        // === GenerarSugerenciaPedido ===
        app.MapPost("/api/compras/sugerencia-pedido", (SugerenciaPedidoRequestDTO req) =>
        {
            // The excluded-article list and the supplier-only flag go straight to the service. Any
            // exception propagates.
            var lista = ComprasPos.GenerarSugerenciaPedido(
                req.ProveedorId, req.AlmacenId, req.ArticulosExcluidos, req.SoloDelProveedor);
            return Results.Ok(lista);
        });

        // === ObtenerSeguimientoCadena ===
        app.MapGet("/api/compras/seguimiento/{documentoId}", (long documentoId) =>
        {
            try
            {
                var r = TELTAREL.ReportesComprasPos.ObtenerSeguimientoCadena(documentoId);
                return Results.Ok(r);
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // === Reportes de Compras ===

        // Reporte 1: Compras por proveedor
        app.MapGet("/api/compras/reportes/por-proveedor", (System.DateTime desde, System.DateTime hasta, int? proveedorId) =>
        {
            var dt = TELTAREL.ReportesComprasPos.ObtenerComprasPorProveedor(desde, hasta, proveedorId);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // Reporte 2: Compras por artículo
        app.MapGet("/api/compras/reportes/por-articulo", (System.DateTime desde, System.DateTime hasta, string filtro) =>
        {
            var dt = TELTAREL.ReportesComprasPos.ObtenerComprasPorArticulo(desde, hasta, filtro);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // Reporte 3: Antigüedad de saldos por proveedor
        app.MapGet("/api/compras/reportes/antiguedad-saldos", (System.DateTime corte, int? proveedorId) =>
        {
            var dt = TELTAREL.ReportesComprasPos.ObtenerAntiguedadSaldosProveedor(corte, proveedorId);
            return Results.Ok(DataTableJson.AJson(dt));
        });

        // Reporte 4: Pedidos pendientes de recepción
        app.MapGet("/api/compras/reportes/pendientes", (string modo, int? proveedorId) =>
        {
            // The modo text is forwarded without checking, so the report service decides which
            // values are valid.
            var dt = TELTAREL.ReportesComprasPos.ObtenerPendientesCompra(modo, proveedorId);
            return Results.Ok(DataTableJson.AJson(dt));
        });
    }
}
