/*
 * Registers the HTTP endpoints for receivables (cxc) and payables (cxp) on the given
 * WebApplication. Each endpoint hands its work to a static service class: CxCPos, CxPPos,
 * CobranzaOperacionesPos, ReportesCobranzaPos or LedgerCobranzaPos. Each POST endpoint first calls
 * PermisosApi.Denegado and returns its result unchanged when it is non-null. It then calls the
 * service inside a try block that turns any exception into a 400 carrying ErrorResponseDTO with
 * the exception message. The cobranza routes take a family string that ResolverFamilia maps to
 * FamiliaCobranza, and PermisoDeFamilia builds the permission name from that family, so resolution
 * must come before the permission check.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic;
using System;
using System.IO;
using System.Linq;

namespace TELTAREL
{
    /// Endpoints de CxC/CxP: operacionales (documentos abiertos, cargos, cobrar, pagar, desaplicar),
    /// selects para combos y catalogos, cobranza y reportes.
    public static class CxCCxPEndpoints
    {
        /// <summary>
        /// The class holds no state, and every route is registered in this single call on the
        /// application.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // The client id is bound from the route segment, and the service result is returned
            // directly, with no DataTableJson conversion, try block or permission check.
            app.MapGet("/api/cxc/documentos-abiertos/{clienteId}", (int clienteId) => Results.Ok(CxCPos.ObtenerDocumentosAbiertosCliente(clienteId)));

            // El documento (factura) tiene su propio permiso cxcCargo, distinto de cxcCobranza.
            app.MapPost("/api/cxc/cargo", (RegistrarCargoRequestDTO req) =>
            {
                // The permission check sits outside the try, so an exception thrown by PermisosApi
                // itself does not become a 400; only failures of the service call do.
                var denegado = PermisosApi.Denegado(new[] { "cxcCargo" }); if (denegado != null) return denegado;
                try
                {
                    // EntidadId is treated as the client here; the cxp cargo route reuses the same
                    // RegistrarCargoRequestDTO, and there EntidadId is passed as the provider.
                    var docId = CxCPos.RegistrarCargoCliente(req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Concepto, null, req.Fecha);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cxc/cobro", (RegistrarCobroRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado(new[] { "cxcCobranza" }); if (denegado != null) return denegado;
                try
                {
                    // Flattens each requested application into a Tuple of (DocumentoId, Importe)
                    // in request order; if Aplicaciones is null, Select throws
                    // ArgumentNullException, which the catch reports as a 400 with that message.
                    var aplicaciones = req.Aplicaciones.Select(a => Tuple.Create(a.DocumentoId, a.Importe)).ToList();
                    // The argument order here is pagos before aplicaciones and caja session before
                    // financial repository; the cxp payment call below orders these differently,
                    // so the two calls cannot be copied into each other as they stand.
                    var docId = CxCPos.RegistrarCobro(req.ClienteId, req.SucursalId, req.UsuarioId, req.Pagos,
                        aplicaciones, req.CajaSesionId, req.RepositorioFinancieroId, req.CuentaContableCxCId);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cxc/desaplicar", (DesaplicarAplicacionRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado(new[] { "cxcCobranza" }); if (denegado != null) return denegado;
                try
                {
                    // Both the application document id and the charge document id are passed, and
                    // the numeric value the service returns is sent back as
                    // DecimalResponseDTO.Valor.
                    var n = CxCPos.DesaplicarAplicacion(req.DocumentoAplicacionId, req.DocumentoCargoId,
                        req.UsuarioId, req.Motivo);
                    return Results.Ok(new DecimalResponseDTO { Valor = n });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cxp/documentos-abiertos/{proveedorId}", (int proveedorId) => Results.Ok(CxPPos.ObtenerDocumentosAbiertosProveedor(proveedorId)));

            app.MapPost("/api/cxp/cargo", (RegistrarCargoRequestDTO req) =>
            {
                // Two permission names are passed here, unlike the single-name checks elsewhere;
                // how Denegado combines them is decided inside PermisosApi.
                var denegado = PermisosApi.Denegado(new[] { "cxpAnticipo", "cxpPago" }); if (denegado != null) return denegado;
                try
                {
                    var docId = CxPPos.RegistrarCargoProveedor(req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Concepto, null, req.Fecha);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cxp/pago", (RegistrarPagoProveedorRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado(new[] { "cxpPago" }); if (denegado != null) return denegado;
                try
                {
                    var aplicaciones = req.Aplicaciones.Select(a => Tuple.Create(a.DocumentoId, a.Importe)).ToList();
                    // RepositorioFinancieroId comes third and CajaSesionId last, the reverse of
                    // their relative order in RegistrarCobro.
                    var docId = CxPPos.RegistrarPagoProveedor(req.ProveedorId, req.SucursalId, req.RepositorioFinancieroId,
                        req.UsuarioId, aplicaciones, req.Concepto, req.CuentaContableCxPId, req.CajaSesionId);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cxp/desaplicar", (DesaplicarAplicacionRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado(new[] { "cxpPago" }); if (denegado != null) return denegado;
                try
                {
                    var n = CxPPos.DesaplicarAplicacion(req.DocumentoAplicacionId, req.DocumentoCargoId,
                        req.UsuarioId, req.Motivo);
                    return Results.Ok(new DecimalResponseDTO { Valor = n });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cxc/clientes-para-combo", () => Results.Ok(DataTableJson.AJson(CxCPos.ObtenerClientesParaCombo())));
            // cajaId is an optional query value; when it is absent, null is forwarded to the
            // service.
            app.MapGet("/api/cxc/formas-pago-contado-para-combo", (int? cajaId) => Results.Ok(DataTableJson.AJson(CxCPos.ObtenerFormasPagoContadoParaCombo(cajaId))));
            app.MapGet("/api/cxc/repositorios-para-combo", () => Results.Ok(DataTableJson.AJson(CxCPos.ObtenerRepositoriosParaCombo())));
            // filtro is bound from the query string and passed to the service unchanged.
            app.MapGet("/api/cxc/catalogo-clientes", (string filtro) => Results.Ok(DataTableJson.AJson(CxCPos.ObtenerCatalogoClientes(filtro))));
            app.MapGet("/api/cxc/venta-por-folio/{folio}", (long folio) =>
            {
                var docId = CxCPos.BuscarVentaPorFolio(folio);
                // A null id from the folio lookup becomes a 404 with no body; otherwise the id is
                // unwrapped into DocumentoIdResponseDTO.
                return docId == null ? Results.NotFound() : Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId.Value });
            });
            app.MapGet("/api/cxc/venta/{ventaId}/aplicaciones", (long ventaId) => Results.Ok(DataTableJson.AJson(CxCPos.ObtenerAplicacionesDeVenta(ventaId))));
            app.MapGet("/api/cxp/proveedores-para-combo", () => Results.Ok(DataTableJson.AJson(CxPPos.ObtenerProveedoresParaCombo())));
            app.MapGet("/api/cxp/catalogo-proveedores", (string filtro) => Results.Ok(DataTableJson.AJson(CxPPos.ObtenerCatalogoProveedores(filtro))));
            app.MapGet("/api/cxp/cargo-por-folio/{folio}", (long folio) =>
            {
                var docId = CxPPos.BuscarCargoPorFolio(folio);
                return docId == null ? Results.NotFound() : Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId.Value });
            });
            app.MapGet("/api/cxp/cargo/{cargoId}/aplicaciones", (long cargoId) => Results.Ok(DataTableJson.AJson(CxPPos.ObtenerAplicacionesDeCargo(cargoId))));

            // Cobranza y reportes por familia (cliente o proveedor).
            app.MapPost("/api/cobranza/anticipo", (RegistrarAnticipoRequestDTO req) =>
            {
                // ResolverFamilia runs inside the try, so an unknown family string becomes a 400
                // with its message instead of an unhandled error.
                try
                {
                    var familia = ResolverFamilia(req.Familia);
                    // The permission depends on the resolved family: Proveedor checks cxpAnticipo
                    // and Cliente checks cxcAnticipo.
                    var denegado = PermisosApi.Denegado(new[] { PermisoDeFamilia(familia, "Anticipo") }); if (denegado != null) return denegado;
                    var docId = CobranzaOperacionesPos.RegistrarAnticipo(familia, req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Concepto, req.FormaPagoId, req.CajaSesionId, req.RepositorioFinancieroId);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cobranza/anticipos-disponibles", (string familia, int entidadId) =>
            {
                // The available advances are returned as the service gives them, not through
                // DataTableJson, unlike the anticipo applications query further down.
                try { return Results.Ok(CobranzaOperacionesPos.ObtenerAnticiposDisponibles(ResolverFamilia(familia), entidadId)); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cobranza/anticipo/aplicar", (AplicarAnticipoRequestDTO req) =>
            {
                try
                {
                    var familia = ResolverFamilia(req.Familia);
                    var denegado = PermisosApi.Denegado(new[] { PermisoDeFamilia(familia, "Anticipo") }); if (denegado != null) return denegado;
                    var aplicaciones = req.Aplicaciones.Select(a => Tuple.Create(a.DocumentoId, a.Importe)).ToList();
                    // aplicaciones is built the same way as in the cobro route, and the value
                    // AplicarAnticipo returns is echoed as Valor.
                    var aplicado = CobranzaOperacionesPos.AplicarAnticipo(familia, req.AnticipoId, req.UsuarioId, aplicaciones);
                    return Results.Ok(new DecimalResponseDTO { Valor = aplicado });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // anticipoId is bound from the route, while familia comes from the query string.
            app.MapGet("/api/cobranza/anticipo/{anticipoId}/aplicaciones", (long anticipoId, string familia) =>
            {
                try { return Results.Ok(DataTableJson.AJson(CobranzaOperacionesPos.ObtenerAplicacionesDeAnticipo(ResolverFamilia(familia), anticipoId))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cobranza/anticipo/desaplicar", (DesaplicarAnticipoRequestDTO req) =>
            {
                try
                {
                    var familia = ResolverFamilia(req.Familia);
                    var denegado = PermisosApi.Denegado(new[] { PermisoDeFamilia(familia, "Anticipo") }); if (denegado != null) return denegado;
                    // The anticipo and the document it was applied to are both identified, and the
                    // value the service returns is sent back as Valor.
                    var devuelto = CobranzaOperacionesPos.DesaplicarAnticipo(familia, req.AnticipoId, req.DocumentoId, req.UsuarioId, req.Motivo);
                    return Results.Ok(new DecimalResponseDTO { Valor = devuelto });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cobranza/bonificacion", (RegistrarBonificacionRequestDTO req) =>
            {
                try
                {
                    var familia = ResolverFamilia(req.Familia);
                    var denegado = PermisosApi.Denegado(new[] { PermisoDeFamilia(familia, "Bonificacion") }); if (denegado != null) return denegado;
                    var docId = CobranzaOperacionesPos.RegistrarBonificacion(familia, req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.DocumentoReferenciaId, req.Importe, req.Concepto);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/cobranza/cheque-devuelto", (RegistrarChequeDevueltoRequestDTO req) =>
            {
                try
                {
                    var familia = ResolverFamilia(req.Familia);
                    var denegado = PermisosApi.Denegado(new[] { PermisoDeFamilia(familia, "ChequeDevuelto") }); if (denegado != null) return denegado;
                    // Comision, CajaSesionId and RepositorioComisionId are forwarded as given, and
                    // the id of the resulting document is returned in DocumentoIdResponseDTO.
                    var docId = CobranzaOperacionesPos.RegistrarChequeDevuelto(familia, req.DocumentoDineroId, req.UsuarioId,
                        req.Motivo, req.Comision, req.CajaSesionId, req.RepositorioComisionId);
                    return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = docId });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // The four report routes share one query shape: family, a desde/hasta date range, and
            // an optional entidadId that is null when omitted; each result goes through
            // DataTableJson.AJson.
            app.MapGet("/api/cobranza/reporte/por-entidad", (string familia, DateTime desde, DateTime hasta, int? entidadId) =>
            {
                try { return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerCobranzaPorEntidad(ResolverFamilia(familia), desde, hasta, entidadId))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cobranza/reporte/consecutivo", (string familia, DateTime desde, DateTime hasta, int? entidadId) =>
            {
                try { return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerConsecutivoCobranza(ResolverFamilia(familia), desde, hasta, entidadId))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cobranza/reporte/movimientos", (string familia, DateTime desde, DateTime hasta, int? entidadId) =>
            {
                try { return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerMovimientosCobranza(ResolverFamilia(familia), desde, hasta, entidadId))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cobranza/reporte/anticipos", (string familia, DateTime desde, DateTime hasta, int? entidadId) =>
            {
                try { return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerAplicacionAnticipos(ResolverFamilia(familia), desde, hasta, entidadId))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // This route has no try block and no family parameter, so a failure in the service is
            // not turned into a 400 here.
            app.MapGet("/api/cobranza/anticipo/{anticipoId}/detalle", (long anticipoId) => Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerDetalleAplicacionAnticipo(anticipoId))));

            // Both dates are optional, and null bounds are forwarded to ObtenerLedger as given.
            app.MapGet("/api/cobranza/ledger", (string familia, int entidadId, DateTime? desde, DateTime? hasta) =>
            {
                try { return Results.Ok(DataTableJson.AJson(LedgerCobranzaPos.ObtenerLedger(ResolverFamilia(familia), entidadId, desde, hasta))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapGet("/api/cobranza/ledger/verificar", (string familia) =>
            {
                try { return Results.Ok(DataTableJson.AJson(LedgerCobranzaPos.Verificar(ResolverFamilia(familia)))); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // familia is a plain string on a POST, so it binds from the query string rather than
            // from the request body.
            app.MapPost("/api/cobranza/ledger/reconstruir", (string familia) =>
            {
                // This uses the single-string overload of Denegado and runs before the try, so a
                // request can be denied before its family value is validated.
                var denegado = PermisosApi.Denegado("tesAuditoriaDinero"); if (denegado != null) return denegado;
                try { return Results.Ok(new DecimalResponseDTO { Valor = LedgerCobranzaPos.ReconstruirTodo(ResolverFamilia(familia)) }); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });
        }

        /// <summary>
        /// Any family other than Cliente maps to the cxp prefix; for example, (Proveedor,
        /// "Bonificacion") gives "cxpBonificacion".
        /// </summary>
        private static string PermisoDeFamilia(FamiliaCobranza familia, string operacion)
            => (familia == FamiliaCobranza.Cliente ? "cxc" : "cxp") + operacion;

        private static FamiliaCobranza ResolverFamilia(string familia)
        {
            // Null becomes an empty string, then trimming and invariant upper-casing make the
            // match ignore case and surrounding spaces: " cxc " becomes "CXC" and resolves to
            // Cliente.
            var f = (familia ?? "").Trim().ToUpperInvariant();
            // An empty or unrecognised value throws ArgumentException, whose message quotes the
            // original input; the callers' catch blocks report it as a 400.
            return f switch
            {
                "CLIENTE" or "CXC" => FamiliaCobranza.Cliente,
                "PROVEEDOR" or "CXP" => FamiliaCobranza.Proveedor,
                _ => throw new ArgumentException("Familia de cobranza no reconocida: '" + familia + "'. Usa CLIENTE o PROVEEDOR.")
            };
        }
    }
}
