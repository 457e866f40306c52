/*
 * Registers the minimal-API routes for banks, terminals, account commissions, branch bank
 * assignment, terminal reports and bank reconciliation, and hands each request to
 * BancosTerminalesPos, CatalogosPos or ConciliacionBancariaPos. Most query handlers turn the
 * returned DataTable into JSON with DataTableJson.AJson. Write handlers first ask
 * PermisosApi.Denegado about a permission key and return its result unchanged whenever it is
 * non-null. An exception thrown inside a handler's try block becomes a 400 response whose
 * ErrorResponseDTO carries only the exception message. Mapear has to run on the WebApplication
 * before it starts serving, so that the routes exist.
 */
namespace TELTAREL;

using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;
using Microsoft.VisualBasic;

/// <summary>
/// Endpoints del proceso operativo Bancos / Terminales / Banco Sucursal /
/// Comisiones de cuentas: Terminales (catálogo de Cajas), Bancos,
/// comisiones de cuentas, asignación de banco a sucursal, reportes de
/// comisiones y movimientos de tarjeta, y conciliación. Toda la lógica y
/// las reglas de negocio viven en la capa Pos; esta clase solo conecta rutas.
/// </summary>
public static class BancosTerminalesEndpoints
{
    /// <summary>
    /// The handlers hold no state of their own, so each request reads and writes only through the
    /// Pos classes.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // ==== Bancos y Terminales / Banco Sucursal / Comisiones cuentas ====
        app.MapGet("/api/bancos", (bool? soloActivos) =>
        {
            // A request without soloActivos gets true, so only active banks are listed unless the
            // caller sends soloActivos=false explicitly.
            try { return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ObtenerBancos(soloActivos ?? true))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/bancos", (GuardarBancoRequestDTO req) =>
        {
            // The permission check sits before the try, so a denial goes back as whatever result
            // PermisosApi builds, not as a 400 ErrorResponseDTO.
            var denegado = PermisosApi.Denegado("tesBancos"); if (denegado != null) return denegado;
            // The Id in the response is the value GuardarBanco returns; the request's Id is passed
            // in as given.
            try { return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = BancosTerminalesPos.GuardarBanco(req.Id, req.ClaveSat, req.Nombre, req.RazonSocial, req.Activo) }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Comisiones de cuentas por pago electrónico
        app.MapGet("/api/tesoreria/repositorios/{id}/comisiones", (int id) =>
        {
            try { return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ObtenerComisionesDeCuenta(id))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/tesoreria/repositorios/comisiones", (GuardarComisionCuentaRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("tesComisionesTerminalEditar"); if (denegado != null) return denegado;
            // The response carries true only when GuardarComisionDeCuenta completes; a thrown
            // exception yields the 400 instead, so this route never answers false.
            try { BancosTerminalesPos.GuardarComisionDeCuenta(req.RepositorioId, req.FormaPagoId, req.ComisionPorcentaje, req.ComisionFija, req.ComisionIvaTasa, req.UsuarioId); return Results.Ok(new BooleanResponseDTO { Valor = true }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/terminales/puede-editar-comisiones", (int usuarioId) =>
        {
            try { return Results.Ok(new BooleanResponseDTO { Valor = BancosTerminalesPos.PuedeEditarComisiones(usuarioId) }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/cajas/{cajaId}/terminales", (int cajaId) =>
        {
            try { return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ObtenerTerminalesDeCaja(cajaId))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/terminales", (GuardarTerminalRequestDTO req) =>
        {
            // Every terminal save must pass this check on both keys before the commission values
            // are compared.
            var denegado = PermisosApi.Denegado("tesBancos", "tesComisionesTerminalEditar"); if (denegado != null) return denegado;
            // When CambiaLaComision returns true for the request's Id and commission values,
            // tesComisionesTerminalEditar is checked again on its own. A save for which it returns
            // false needs only the earlier check, and one for which it returns true also needs
            // this key. The comparison runs outside the try, so an exception from it does not
            // become a 400.
            if (BancosTerminalesPos.CambiaLaComision(req.Id, req.ComisionPorcentaje, req.ComisionFija, req.ComisionIvaTasa)) { var comision = PermisosApi.Denegado("tesComisionesTerminalEditar"); if (comision != null) return comision; }
            try { var id = BancosTerminalesPos.GuardarTerminal(req.Id, req.CajaId, req.FormaPagoId, req.RepositorioId, req.Afiliacion, req.ComisionPorcentaje, req.ComisionFija, req.ComisionIvaTasa, req.Activo, req.UsuarioId, req.EsDefault); return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = id }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/terminales/{id}/eliminar", (int id) =>
        {
            var denegado = PermisosApi.Denegado("tesComisionesTerminalEditar"); if (denegado != null) return denegado;
            try { BancosTerminalesPos.EliminarTerminal(id); return Results.Ok(new BooleanResponseDTO { Valor = true }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Banco Sucursal
        app.MapGet("/api/sucursales/bancos-para-combo", () =>
        {
            try { return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerBancosParaSucursal())); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/sucursales/{id}/banco", (int id, int? repositorioBancoId) =>
        {
            var denegado = PermisosApi.Denegado("crudSucursales"); if (denegado != null) return denegado;
            // Only a positive id is forwarded; null, 0 or a negative value all reach
            // AsignarBancoDeSucursal as null. For example, repositorioBancoId=0 gives null and 7
            // gives 7.
            try { CatalogosPos.AsignarBancoDeSucursal(id, repositorioBancoId is > 0 ? repositorioBancoId : null); return Results.Ok(new BooleanResponseDTO { Valor = true }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Reporte de comisiones
        app.MapGet("/api/terminales/comisiones", (DateTime desde, DateTime hasta, int? sucursalId, int? cajaId, int? formaPagoId, int? repositorioId) =>
        {
            try { return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ReporteComisionesTerminal(desde, hasta, sucursalId, cajaId, formaPagoId, repositorioId))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Reporte de Movimientos de Tarjeta
        app.MapGet("/api/terminales/movimientos-tarjeta", (DateTime desde, DateTime hasta, int modo, int? sucursalId, int? cajaId, int? formaPagoId, int? repositorioId) =>
        {
            // The integer modo is cast straight to ModoMovimientosTarjeta; the cast accepts any
            // integer, so a number with no named member still reaches ReporteMovimientosTarjeta.
            try { return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ReporteMovimientosTarjeta(desde, hasta, (BancosTerminalesPos.ModoMovimientosTarjeta)modo, sucursalId, cajaId, formaPagoId, repositorioId))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Conciliación
        app.MapGet("/api/conciliacion/grupos", (int repositorioId, DateTime desde, DateTime hasta) =>
        {
            // The date range and repository go to ObtenerGruposTabla unchanged; no permission key
            // is checked for this read.
            try { return Results.Ok(DataTableJson.AJson(ConciliacionBancariaPos.ObtenerGruposTabla(repositorioId, desde, hasta))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/conciliacion/emparejar", (EmparejarConciliacionRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("tesConciliacion"); if (denegado != null) return denegado;
            try
            {
                // A missing, zero or negative DiasDesfase falls back to 3: DiasDesfase=0 gives 3,
                // DiasDesfase=5 stays 5. The conciliar route applies the same rule.
                var diasDesfase = req.DiasDesfase > 0 ? req.DiasDesfase : 3;
                // The Emparejar result is serialized as returned, not through DataTableJson, and
                // no user id is passed, unlike EmparejarYConciliar in the conciliar route.
                return Results.Ok(ConciliacionBancariaPos.Emparejar(req.RepositorioId, req.Desde, req.Hasta, req.Lineas, diasDesfase));
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/conciliacion/conciliar", (EmparejarConciliacionRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("tesConciliacion"); if (denegado != null) return denegado;
            try
            {
                var diasDesfase = req.DiasDesfase > 0 ? req.DiasDesfase : 3;
                // This uses the same request type and day default as emparejar, but this call also
                // receives req.UsuarioId.
                return Results.Ok(ConciliacionBancariaPos.EmparejarYConciliar(req.RepositorioId, req.Desde, req.Hasta, req.Lineas, req.UsuarioId, diasDesfase));
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/conciliacion/historial", (int repositorioId, DateTime desde, DateTime hasta) =>
        {
            try { return Results.Ok(DataTableJson.AJson(ConciliacionBancariaPos.ObtenerHistorial(repositorioId, desde, hasta))); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/conciliacion/{id}/deshacer", (int id, int usuarioId) =>
        {
            var denegado = PermisosApi.Denegado("tesConciliacion"); if (denegado != null) return denegado;
            // UsuarioNoCoincide runs only after the permission check passes, and a non-null result
            // from either one stops the request before Deshacer is called.
            var noCoincide = PermisosApi.UsuarioNoCoincide(usuarioId); if (noCoincide != null) return noCoincide;
            // Success always answers true; a failure inside Deshacer becomes the 400.
            try { ConciliacionBancariaPos.Deshacer(id, usuarioId); return Results.Ok(new BooleanResponseDTO { Valor = true }); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
    }
}
