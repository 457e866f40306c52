/*
 * Exposes physical-inventory work as HTTP routes: count sessions and their tags (marbetes),
 * counters and count helpers, article presentations, pre-inventories, count cycles and inventory
 * reports. Each route is a thin adapter to a static service class. Every POST route first calls
 * PermisosApi.Denegado and returns its result when it is non-null. It then calls the service,
 * passing the session user where needed, and answers Ok or, if anything throws, BadRequest with
 * the exception message. GET routes mostly skip permission checks and serialize the service's
 * result through DataTableJson.AJson. Defaults for missing optional values are applied here,
 * before the service sees them.
 */
using System;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

/// <summary>
/// Static holder with no fields, so the routes share no state here; shared state lives in Sesion
/// and the service classes.
/// </summary>
public static class InventarioFisicoReportesEndpoints
{
    /// <summary>
    /// Registers every route on the given app in one pass. POST handlers bind their DTO from the
    /// JSON body. GET parameters come from route segments when they appear in the template, and
    /// from the query string otherwise.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        app.MapPost("/api/inventario-fisico", (IniciarInventarioFisicoRequestDTO req) =>
        {
            // Denegado yields a ready-made IResult when access is refused. Returning it early
            // means the service call never runs for a refused user.
            var denegado = PermisosApi.Denegado("invInventarioFisico"); if (denegado != null) return denegado;
            // Any exception from the service becomes a 400 whose body is the exception's Message,
            // so service-side validation messages reach the caller as they are.
            try
            {
                // Blank values get defaults before the call: Tipo falls back to "TOTAL", Politica
                // to "CONTEOS_COINCIDEN", and ConteosRequeridos of zero or less becomes 2. For
                // example, 0 or -1 becomes 2 and 3 stays 3. The creator is always the session
                // user, never a value from the request body.
                var id = InventarioFisicoPos.IniciarInventarioFisico(req.AlmacenId, req.SucursalId, Sesion.UsuarioActualID, req.Observaciones, string.IsNullOrWhiteSpace(req.Tipo) ? "TOTAL" : req.Tipo, req.ConteosRequeridos <= 0 ? 2 : req.ConteosRequeridos, req.LineaIds, req.Clasificaciones, string.IsNullOrWhiteSpace(req.Politica) ? "CONTEOS_COINCIDEN" : req.Politica, req.ArticuloIds, req.BloqueaMovimientos);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Uses the same "invInventarioFisico" key as creating a count. The service returns the new
        // tag's id, which is sent back in DocumentoId.
        app.MapPost("/api/inventario-fisico/marbete/manual", (AgregarMarbeteManualRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invInventarioFisico"); if (denegado != null) return denegado;
            try
            {
                var id = InventarioFisicoPos.AgregarMarbeteManual(req.InventarioFisicoId, req.ArticuloId);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/marbete/capturar", (CapturarMarbeteRequestDTO req) =>
        {
            // Two permission keys are passed here; how they combine is decided inside
            // PermisosApi.Denegado.
            var denegado = PermisosApi.Denegado("invFisicoConteo", "invInventarioFisico"); if (denegado != null) return denegado;
            try
            {
                // The session user is passed along with the counted quantity, and the success
                // response has no body.
                InventarioFisicoPos.CapturarMarbete(req.MarbeteId, req.CantidadContada, Sesion.UsuarioActualID);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/marbete/conteo", (RegistrarConteoRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invFisicoConteo", "invInventarioFisico"); if (denegado != null) return denegado;
            try
            {
                // A ContadorId of zero or less is sent as null, so 0 means "no counter" while 7 is
                // passed as 7. The status string the service computes for the tag is echoed back
                // in EstatusConteoResponseDTO.
                var estatus = InventarioFisicoPos.RegistrarConteo(req.MarbeteId, req.Cantidad, Sesion.UsuarioActualID, req.ContadorId > 0 ? (int?)req.ContadorId : (int?)null, req.Observaciones, req.Ubicacion, req.OtraUbicacion, req.CapturadoEnPeso);
                return Results.Ok(new EstatusConteoResponseDTO { Estatus = estatus });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/marbete/resolver", (ResolverMarbeteRequestDTO req) =>
        {
            // Resolving a tag needs its own key, "invFisicoResolver", separate from the counting
            // keys. The session user and the reason are passed with the final quantity.
            var denegado = PermisosApi.Denegado("invFisicoResolver"); if (denegado != null) return denegado;
            try
            {
                InventarioFisicoPos.ResolverMarbete(req.MarbeteId, req.CantidadFinal, Sesion.UsuarioActualID, req.Motivo);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Read routes like this have no permission check and no try/catch. A service exception is
        // not turned into a 400 here; it goes to the app's own exception handling.
        app.MapGet("/api/inventario-fisico/marbete/{marbeteId}/conteos", (long marbeteId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerConteosMarbete(marbeteId))));

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/discrepancias", (long inventarioFisicoId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerDiscrepancias(inventarioFisicoId))));

        // numeroMarbete is the tag's number within the count, not its database id. The route at
        // the por-numero path looks up the same pair but returns an object instead of a table.
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/marbete-conteo/{numeroMarbete}", (long inventarioFisicoId, int numeroMarbete) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbeteParaConteo(inventarioFisicoId, numeroMarbete))));

        // codigo is a required query-string value because it is a non-nullable string not named in
        // the template. Unlike most reads, service errors here become a 400 with the message.
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/por-codigo", (long inventarioFisicoId, string codigo) =>
        {
            try
            {
                return (IResult)Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbetePorCodigo(inventarioFisicoId, codigo)));
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/etiquetas", (long inventarioFisicoId, int? desde, int? hasta, bool? soloPendientes, bool? soloRecuento) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbetesParaEtiquetas(inventarioFisicoId, desde ?? 0, hasta ?? 0, soloPendientes ?? false, soloRecuento ?? false))));

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/recuento", (long inventarioFisicoId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerParaRecuento(inventarioFisicoId))));

        app.MapGet("/api/inventario-fisico/abiertos", () =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerInventariosAbiertos())));

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/productividad", (long inventarioFisicoId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerProductividadContadores(inventarioFisicoId))));

        app.MapGet("/api/inventario-fisico/contadores", (bool? soloActivos, int? almacenId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerContadores(soloActivos ?? true, almacenId))));

        app.MapGet("/api/inventario-fisico/contadores/{contadorId}/almacenes", (int contadorId) =>
        {
            var ids = InventarioFisicoPos.ObtenerAlmacenesContador(contadorId);
            // Each warehouse id is cast to long so the list fits IdsResponseDTO.Ids, the same
            // response type the close route uses.
            return Results.Ok(new IdsResponseDTO { Ids = ids.Select(i => (long)i).ToList() });
        });

        app.MapPost("/api/inventario-fisico/contadores/desde-usuario", (AltaContadorUsuarioRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invContadores"); if (denegado != null) return denegado;
            try
            {
                // Creates a counter from an existing user account and returns the new counter id.
                var id = InventarioFisicoPos.AltaContadorDesdeUsuario(req.UsuarioId);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/contadores", (ContadorRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invContadores"); if (denegado != null) return denegado;
            try
            {
                // GuardarContador receives req.Id, so the same route serves both create and
                // update. The service's returned id comes back in DocumentoId.
                var id = InventarioFisicoPos.GuardarContador(req.Id, req.Codigo, req.Nombre, req.Telefono, req.Identificacion, req.Observaciones, req.Activo, req.UsuarioId, req.EsTemporal, req.VigenciaDesde, req.VigenciaHasta, req.AlmacenIds);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/ayudantes", (AltaAyudanteConteoRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invAyudantesConteo"); if (denegado != null) return denegado;
            try
            {
                // The helper's login name, password, validity end and allowed warehouses are
                // passed on unchanged. The session user is recorded as the one who created it.
                var id = InventarioFisicoPos.AltaAyudanteConteo(req.Nombre, req.Usuario, req.Password, req.VigenciaHasta, req.AlmacenIds, Sesion.UsuarioActualID);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/ayudantes/baja", (BajaAyudanteConteoRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invAyudantesConteo"); if (denegado != null) return denegado;
            try
            {
                // Deactivating a helper also passes the session user, as the creation route does.
                InventarioFisicoPos.BajaAyudanteConteo(req.ContadorId, Sesion.UsuarioActualID);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/presentaciones/articulo/{articuloId}", (int articuloId) =>
            Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerPresentacionArticulo(articuloId))));

        app.MapGet("/api/presentaciones/hermanos/{articuloId}", (int articuloId, int? almacenId) =>
            Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerHermanos(articuloId, almacenId))));

        app.MapGet("/api/presentaciones/consolidado", (int? almacenId, string? filtro, bool? soloVarias) =>
            Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerExistenciaConsolidada(almacenId, filtro ?? "", soloVarias ?? false))));

        app.MapGet("/api/presentaciones/diagnostico", () =>
            Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerDiagnosticoPresentaciones())));

        app.MapPost("/api/presentaciones/guardar", (GuardarPresentacionRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("posArticulos"); if (denegado != null) return denegado;
            try
            {
                // Saves an article's presentation code and conversion factor and records the
                // session user.
                PresentacionesPos.GuardarPresentacion(req.ArticuloId, req.PresentacionCodigo, req.Factor, Sesion.UsuarioActualID);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/preinventarios", (IniciarPreinventarioRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invPreinventario"); if (denegado != null) return denegado;
            try
            {
                // A pre-inventory starts from a warehouse and branch only. Unlike a physical
                // count, it takes no type, policy or count settings.
                var id = PreinventariosPos.IniciarPreinventario(req.AlmacenId, req.SucursalId, Sesion.UsuarioActualID, req.Observaciones);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/preinventarios", (int? almacenId) =>
            Results.Ok(DataTableJson.AJson(PreinventariosPos.ObtenerPreinventarios(almacenId))));

        app.MapPost("/api/preinventarios/renglon", (RenglonPreinventarioRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invPreinventario"); if (denegado != null) return denegado;
            try
            {
                // Same ContadorId rule as the tag-count route: zero or less means no counter. The
                // returned id is the new row's id.
                var id = PreinventariosPos.CapturarRenglon(req.PreinventarioId, req.Codigo, req.Cantidad, req.Ubicacion, req.ContadorId > 0 ? (int?)req.ContadorId : (int?)null, Sesion.UsuarioActualID);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/preinventarios/renglon/eliminar", (IdRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invPreinventario"); if (denegado != null) return denegado;
            try
            {
                // The request id is a long, but EliminarRenglon takes an int. The checked cast
                // throws OverflowException for values above int.MaxValue, for example 3000000000,
                // and that is caught below as a 400.
                PreinventariosPos.EliminarRenglon(checked((int)req.Id), Sesion.UsuarioActualID);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/preinventarios/{preinventarioId}/renglones", (long preinventarioId) =>
            Results.Ok(DataTableJson.AJson(PreinventariosPos.ObtenerRenglones(preinventarioId))));

        app.MapGet("/api/preinventarios/{preinventarioId}/diagnostico", (long preinventarioId, bool? soloDiferencias) =>
            Results.Ok(DataTableJson.AJson(PreinventariosPos.ObtenerDiagnostico(preinventarioId, soloDiferencias ?? true))));

        app.MapPost("/api/preinventarios/cerrar", (IdRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invPreinventario"); if (denegado != null) return denegado;
            try
            {
                // Closing and cancelling pass req.Id as is, with no int conversion, unlike
                // deleting a row.
                PreinventariosPos.CerrarPreinventario(req.Id, Sesion.UsuarioActualID);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/preinventarios/cancelar", (IdRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invPreinventario"); if (denegado != null) return denegado;
            try
            {
                PreinventariosPos.CancelarPreinventario(req.Id, Sesion.UsuarioActualID);
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/preinventarios/generar-conteo", (GenerarConteoDesdePreinventarioRequestDTO req) =>
        {
            // Generating a count from a pre-inventory creates a physical count, so it is checked
            // with "invInventarioFisico" rather than "invPreinventario".
            var denegado = PermisosApi.Denegado("invInventarioFisico"); if (denegado != null) return denegado;
            try
            {
                // The Politica default here is "SOLO_DIFERENCIAS". New counts from the main start
                // route default to "CONTEOS_COINCIDEN" instead.
                var id = PreinventariosPos.GenerarInventarioDesdePreinventario(req.PreinventarioId, Sesion.UsuarioActualID, req.SoloDiferencias, string.IsNullOrWhiteSpace(req.Politica) ? "SOLO_DIFERENCIAS" : req.Politica, req.BloqueaMovimientos);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/inventario-fisico/sugerir-rotacion", (int almacenId, int? dias, int? minimo) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.SugerirAltaRotacion(almacenId, dias ?? 90, minimo ?? 10))));

        app.MapPost("/api/inventario-fisico/clasificar", (ClasificarArticulosRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invCiclosConteo"); if (denegado != null) return denegado;
            try
            {
                // The value from ClasificarArticulos is returned in the DocumentoId field, the
                // same shape used for created ids.
                var op = InventarioFisicoPos.ClasificarArticulos(req.ArticuloIds, req.Clasificacion, Sesion.UsuarioActualID);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = op });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/inventario-fisico/ciclos", (int? almacenId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerCiclosConteo(almacenId))));

        app.MapPost("/api/inventario-fisico/ciclos", (CicloConteoRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invCiclosConteo"); if (denegado != null) return denegado;
            try
            {
                // GuardarCicloConteo receives req.Id with the rest of the cycle fields, so one
                // route serves both saving and editing. The cycle id is returned.
                var id = InventarioFisicoPos.GuardarCicloConteo(req.Id, req.AlmacenId, req.LineaId, req.Clasificacion, req.FrecuenciaMeses, req.DiaDelMes, req.Activo);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/inventario-fisico/ciclos/ejecutar", (EjecutarCicloRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invInventarioFisico"); if (denegado != null) return denegado;
            try
            {
                // Running a cycle needs the count-creation key, not the cycle-maintenance key. The
                // id returned is passed straight back to the caller.
                var id = InventarioFisicoPos.EjecutarCicloConteo(req.CicloId, req.SucursalId, Sesion.UsuarioActualID);
                return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/marbete/por-numero/{numeroMarbete}", (long inventarioFisicoId, int numeroMarbete) =>
        {
            // Returns 404 when no tag matches. A found tag is serialized as the object itself, not
            // through DataTableJson.AJson.
            var marbete = InventarioFisicoPos.BuscarMarbetePorNumero(inventarioFisicoId, numeroMarbete);
            return marbete == null ? (IResult)Results.NotFound() : Results.Ok(marbete);
        });

        app.MapGet("/api/inventario-fisico/marbete/{marbeteId}", (long marbeteId) =>
        {
            // Same null-to-404 handling as the lookup by number, keyed by the tag id.
            var marbete = InventarioFisicoPos.ObtenerMarbetePorId(marbeteId);
            return marbete == null ? (IResult)Results.NotFound() : Results.Ok(marbete);
        });

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/marbetes", (long inventarioFisicoId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbetes(inventarioFisicoId))));

        app.MapGet("/api/inventario-fisico", (int? almacenId) =>
            Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerInventariosFisicos(almacenId))));

        app.MapPost("/api/inventario-fisico/cerrar", (CerrarInventarioFisicoRequestDTO req) =>
        {
            var denegado = PermisosApi.Denegado("invInventarioFisico"); if (denegado != null) return denegado;
            try
            {
                // Closing returns a list from CerrarInventarioFisico, which is placed directly in
                // IdsResponseDTO.Ids.
                var ajustes = InventarioFisicoPos.CerrarInventarioFisico(req.InventarioFisicoId, Sesion.UsuarioActualID);
                return Results.Ok(new IdsResponseDTO { Ids = ajustes });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/reportes-inventario-fisico/diferencias", (long inventarioFisicoId, bool? soloDiferencias) =>
        {
            // Report routes are the GET routes that do check permissions. They have no try/catch,
            // so service errors are not turned into a 400.
            var denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico"); if (denegado != null) return denegado;
            return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerDiferencias(inventarioFisicoId, soloDiferencias ?? true)));
        });

        app.MapGet("/api/reportes-inventario-fisico/exactitud", (DateTime desde, DateTime hasta, int? almacenId) =>
        {
            var denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico"); if (denegado != null) return denegado;
            // desde and hasta are required DateTime query values, bound and parsed by the
            // framework before this code runs.
            return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerExactitud(desde, hasta, almacenId)));
        });

        app.MapGet("/api/reportes-inventario-fisico/avance", (long inventarioFisicoId) =>
        {
            // The progress report also admits the "invFisicoConteo" key, three keys in all.
            var denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico", "invFisicoConteo"); if (denegado != null) return denegado;
            return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerAvance(inventarioFisicoId)));
        });

        app.MapGet("/api/reportes-inventario-fisico/contadores", (DateTime desde, DateTime hasta, int? almacenId) =>
        {
            // The counter performance report adds the "invContadores" key to the usual two report
            // keys.
            var denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico", "invContadores"); if (denegado != null) return denegado;
            return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerDesempenoContadores(desde, hasta, almacenId)));
        });

        app.MapGet("/api/reportes-inventario-fisico/reincidentes", (DateTime desde, DateTime hasta, int? minimoVeces, int? almacenId) =>
        {
            var denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico"); if (denegado != null) return denegado;
            // minimoVeces defaults to 2 when the query omits it.
            return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerReincidentes(desde, hasta, minimoVeces ?? 2, almacenId)));
        });

        app.MapGet("/api/reportes-inventario/existencia-costo-sucursal", (int? sucursalId) =>
            Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerExistenciaCostoPorSucursal(sucursalId))));

        app.MapGet("/api/reportes-inventario/existencia-costo-almacen", (int? almacenId) =>
            Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerExistenciaCostoPorAlmacen(almacenId))));

        app.MapGet("/api/reportes-inventario/faltantes-sucursal", (int? sucursalId) =>
            Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerFaltantesPorSucursal(sucursalId))));

        app.MapGet("/api/reportes-inventario/articulos-multi-unidad", () =>
            Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerArticulosMultiUnidad())));
    }
}
