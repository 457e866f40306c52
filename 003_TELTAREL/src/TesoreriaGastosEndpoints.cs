 /*
  * Exposes treasury, audit, expense, accounting-catalog and financial-repository operations as
  * HTTP endpoints on an ASP.NET Core WebApplication. Each handler binds route, query or JSON-body
  * values and passes them straight to the static classes TesoreriaPos, AuditoriaDineroPos,
  * GastosPos and ContabilidadPos. Results go back in one of two shapes: DataTable results are
  * converted with DataTableJson.AJson, and single values are wrapped in small response DTOs. Most
  * write handlers catch any exception and return its message as a 400 ErrorResponseDTO, while the
  * audit routes first ask PermisosApi.Denegado for a response and return it when it is not null.
  * The routes exist only once Mapear has been called on the app.
  */
 using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic;

namespace TELTAREL
{


    /// <summary>
    /// Holds no state; its only member is the route-registration method.
    /// </summary>
    public static class TesoreriaGastosEndpoints
    {

/// <summary>
/// Adds every route to the given app. The handlers are lambdas, so nothing in them runs until a
/// matching request arrives.
/// </summary>
public static void Mapear( WebApplication app )
        {
            #region Tesorería

            // The request is bound from the JSON body. The id of the document created by
            // RegistrarTraspaso is returned inside DocumentoIdResponseDTO. Any exception thrown
            // while recording the transfer becomes a 400 whose text is the exception message, so
            // validation messages from TesoreriaPos reach the caller verbatim.
            app.MapPost("/api/tesoreria/traspaso", ( RegistrarTraspasoRequestDTO req ) => {
                try
                {
                    var id = TesoreriaPos.RegistrarTraspaso( req.OrigenId, req.DestinoId, req.Importe, req.Concepto, req.UsuarioId, req.DocumentoReferenciaId );
                    return Results.Ok( new DocumentoIdResponseDTO { DocumentoId = id } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // Depósito o Retiro.
            app.MapPost("/api/tesoreria/deposito-retiro", ( RegistrarDepositoRetiroRequestDTO req ) => {
                try
                {
                    // The argument order must match RegistrarDepositoRetiro's parameter order. The
                    // values are positional, so swapping two arguments of the same type would
                    // still compile.
                    var id = TesoreriaPos.RegistrarDepositoRetiro( req.RepositorioId, req.TipoMovimiento, req.Importe, req.CuentaContableContraparteId, req.Concepto, req.UsuarioId );
                    return Results.Ok( new DocumentoIdResponseDTO { DocumentoId = id } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // All four audit routes check the "tesAuditoriaDinero" permission before the try
            // block. A denial is therefore returned as-is, and the audit query never runs for that
            // request.
            app.MapGet("/api/tesoreria/auditoria/saldos", () => {
                var denegado = PermisosApi.Denegado( "tesAuditoriaDinero" );
                if ( denegado is not null ) return denegado;
                try { return Results.Ok( DataTableJson.AJson(AuditoriaDineroPos.VerificarSaldosTesoreria()) ); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // desde and hasta are non-nullable DateTime query parameters. If either is missing or
            // cannot be parsed, binding rejects the request with a 400 before this lambda runs.
            app.MapGet("/api/tesoreria/auditoria/sospechosas", ( DateTime desde, DateTime hasta, string tabla ) => {
                var denegado = PermisosApi.Denegado( "tesAuditoriaDinero" );
                if ( denegado is not null ) return denegado;
                try { return Results.Ok( DataTableJson.AJson(AuditoriaDineroPos.ObtenerEscriturasSospechosas( desde, hasta, tabla )) ); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // tabla and registroId come from the query string and are passed unchanged to
            // ObtenerEvidencia.
            app.MapGet("/api/tesoreria/auditoria/evidencia", ( string tabla, string registroId ) => {
                var denegado = PermisosApi.Denegado( "tesAuditoriaDinero" );
                if ( denegado is not null ) return denegado;
                try { return Results.Ok( DataTableJson.AJson(AuditoriaDineroPos.ObtenerEvidencia( tabla, registroId )) ); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // This handler has no try block. An exception from ObtenerInicioAuditoria goes to the
            // host's error handling instead of becoming an ErrorResponseDTO.
            app.MapGet("/api/tesoreria/auditoria/inicio", () => {
                var denegado = PermisosApi.Denegado( "tesAuditoriaDinero" );
                if ( denegado is not null ) return denegado;
                return Results.Ok( new FechaOpcionalResponseDTO { Fecha = AuditoriaDineroPos.ObtenerInicioAuditoria() } );
            } );

            // Saldo de un repositorio.
            app.MapGet("/api/tesoreria/{repositorioId}/saldo", ( int repositorioId ) => {
                // repositorioId is bound from the route as an int. For example,
                // /api/tesoreria/7/saldo queries repository 7 and returns the balance as
                // DecimalResponseDTO.Valor.
                try { return Results.Ok( new DecimalResponseDTO { Valor = TesoreriaPos.ObtenerSaldo( repositorioId ) } ); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // Caja general de una sucursal.
            app.MapGet("/api/tesoreria/caja-general/{sucursalId}", ( int sucursalId ) => {
                // Whatever object ObtenerCajaGeneral returns is serialized directly, with no DTO
                // wrapper.
                try { return Results.Ok( TesoreriaPos.ObtenerCajaGeneral( sucursalId ) ); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // The repository id comes from the route, and the desde and hasta range comes from the
            // query string.
            app.MapGet("/api/tesoreria/{repositorioId}/estado-cuenta", ( int repositorioId, DateTime desde, DateTime hasta ) => {
                try { return Results.Ok( DataTableJson.AJson(TesoreriaPos.ObtenerEstadoCuenta( repositorioId, desde, hasta )) ); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // Marca un movimiento como conciliado.
            app.MapPost("/api/tesoreria/movimiento/{movimientoId}/conciliar", ( long movimientoId ) => {
                // On success this returns an empty 200, so callers must rely on the status code
                // alone.
                try { TesoreriaPos.ConciliarMovimiento( movimientoId ); return Results.Ok(); }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            #endregion


            #region Gastos / Egresos

            // Registrar un Egreso (gasto) de Caja.
            app.MapPost("/api/gastos", ( RegistrarGastoRequestDTO req ) => {
                try
                {
                    // Seven values are forwarded positionally. The DocumentoId that is returned
                    // identifies the recorded expense document.
                    var id = GastosPos.RegistrarGasto(
                        req.ConceptoGastoId, req.RepositorioFinancieroId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Beneficiario, req.Concepto );
                    return Results.Ok( new DocumentoIdResponseDTO { DocumentoId = id } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // Cancelar un gasto.
            app.MapPost("/api/gastos/cancelar", ( CancelarGastoRequestDTO req ) => {
                try
                {
                    // The id returned from CancelarGasto is sent back as DocumentoId, the same
                    // shape used when a gasto is registered.
                    var id = GastosPos.CancelarGasto( req.DocumentoId, req.UsuarioId, req.Motivo );
                    return Results.Ok( new DocumentoIdResponseDTO { DocumentoId = id } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // Cuentas de gasto para el combo de Egresos.
            app.MapGet("/api/gastos/cuentas-para-combo", () => Results.Ok( DataTableJson.AJson(GastosPos.ObtenerCuentasGastoParaCombo()) ) );

            // Catálogo de conceptos de gasto.
            app.MapGet("/api/gastos/conceptos", () => Results.Ok( DataTableJson.AJson(GastosPos.ObtenerConceptosGasto()) ) );
            // This read-only catalog route, like the others written as single expressions, has no
            // try block. Its errors propagate to the host rather than producing a 400
            // ErrorResponseDTO.
            app.MapGet("/api/gastos/concepto/{id}", ( int id ) => Results.Ok( DataTableJson.AJson(GastosPos.ObtenerConceptoGastoDetalle(id)) ) );
            app.MapPost("/api/gastos/concepto/guardar", ( GuardarConceptoGastoRequestDTO req ) => {
                try
                {
                    // Id is passed through together with the other fields. The value
                    // GuardarConceptoGasto returns is echoed back as IdResponseDTO.Id.
                    var newId = GastosPos.GuardarConceptoGasto(
                        req.Id, req.Codigo, req.Nombre, req.CuentaContableId, req.Activo,
                        req.RequiereAutorizacion, req.MontoMaximoSinAutorizacion );
                    return Results.Ok( new IdResponseDTO { Id = newId } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            // Conceptos de gasto activos para combos.
            app.MapGet("/api/gastos/conceptos-activos-para-combo", () => Results.Ok( DataTableJson.AJson(GastosPos.ObtenerConceptosGastoActivosParaCombo()) ) );

            // Consulta de gastos.
            app.MapGet("/api/gastos/historial", ( int? conceptoId, string estatus, DateTime desde, DateTime hasta ) => Results.Ok( DataTableJson.AJson(GastosPos.ObtenerHistorialGastos( conceptoId, estatus, desde, hasta )) ) );
            // ObtenerReglasAutorizacionConcepto returns a two-item tuple. Item1 maps to
            // RequiereSiempre and Item2 maps to MontoMaximo, so their positions must stay in step
            // with that method.
            app.MapGet("/api/gastos/concepto/{conceptoId}/reglas-autorizacion", ( int conceptoId ) => {
                var reglas = GastosPos.ObtenerReglasAutorizacionConcepto( conceptoId );
                return Results.Ok( new ReglasAutorizacionConceptoDTO { RequiereSiempre = reglas.Item1, MontoMaximo = reglas.Item2 } );
            } );

            #endregion


            #region Contabilidad

            // Both dates are required query parameters and are forwarded to ObtenerPolizas
            // unchanged.
            app.MapGet("/api/contabilidad/polizas", ( DateTime desde, DateTime hasta ) => Results.Ok( DataTableJson.AJson(ContabilidadPos.ObtenerPolizas(desde, hasta)) ) );
            // polizaId binds as long, matching the movement id used by the conciliar route.
            app.MapGet("/api/contabilidad/poliza/{polizaId}/detalle", ( long polizaId ) => Results.Ok( DataTableJson.AJson(ContabilidadPos.ObtenerDetallePoliza(polizaId)) ) );

            // Catálogo de cuentas contables.
            app.MapGet("/api/contabilidad/cuentas-para-combo", () => Results.Ok( DataTableJson.AJson(ContabilidadPos.ObtenerCuentasContablesParaCombo()) ) );
            app.MapGet("/api/contabilidad/cuentas", () => Results.Ok( DataTableJson.AJson(ContabilidadPos.ObtenerCuentasContables()) ) );
            app.MapPost("/api/contabilidad/cuenta/guardar", ( GuardarCuentaContableRequestDTO req ) => {
                try
                {
                    // Nine request fields map positionally onto GuardarCuentaContable, including
                    // ParentId and CodigoAgrupadorSat.
                    var newId = ContabilidadPos.GuardarCuentaContable(
                        req.Id, req.Codigo, req.Nombre, req.Naturaleza, req.TipoCuenta,
                        req.AceptaMovimientos, req.CodigoAgrupadorSat, req.ParentId, req.Activo );
                    return Results.Ok( new IdResponseDTO { Id = newId } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );
            // Deletion has no try block and returns an empty 200 once EliminarCuentaContable
            // returns.
            app.MapPost("/api/contabilidad/cuenta/eliminar", ( EliminarCuentaContableRequestDTO req ) => {
                ContabilidadPos.EliminarCuentaContable( req.Id );
                return Results.Ok();
            } );

            // These repository routes sit in the Contabilidad region but use the /api/tesoreria
            // prefix. The literal "repositorios" segment does not collide with the
            // "{repositorioId}/saldo" or "{repositorioId}/estado-cuenta" routes.
            app.MapGet("/api/tesoreria/repositorios/catalogo", () => Results.Ok( DataTableJson.AJson(TesoreriaPos.ObtenerRepositoriosCatalogo()) ) );
            app.MapGet("/api/tesoreria/repositorios/{id}/detalle", ( int id ) => Results.Ok( DataTableJson.AJson(TesoreriaPos.ObtenerRepositorioDetalle(id)) ) );
            app.MapPost("/api/tesoreria/repositorios/guardar", ( GuardarRepositorioRequestDTO req ) => {
                try
                {
                    // Ten values are forwarded positionally. The id that GuardarRepositorio
                    // returns is sent back as IdResponseDTO.Id.
                    var newId = TesoreriaPos.GuardarRepositorio(
                        req.Id, req.EmpresaId, req.SucursalId, req.Tipo, req.Codigo, req.Nombre,
                        req.CuentaContableId, req.MonedaId, req.ResponsableUsuarioId, req.Activo );
                    return Results.Ok( new IdResponseDTO { Id = newId } );
                }
                catch ( Exception ex ) { return Results.BadRequest( new ErrorResponseDTO { Mensaje = ex.Message } ); }
            } );

            #endregion
        }
    }
}
