/*
 * Registers the article, tax and inventory HTTP routes on the WebApplication passed to Mapear. The
 * routes only exist once Mapear has been called on the app. Each handler binds route, query or
 * JSON body values and calls a static method of a *Pos class. It then wraps the result as 200 OK,
 * and DataTable results go through DataTableJson.AJson to become JSON. Several endpoints first ask
 * PermisosApi.Denegado for a denial result and return it unchanged. Many endpoints turn any
 * exception into 400, with the exception message in ErrorResponseDTO.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Primitives;

namespace TELTAREL;

/// <summary>
/// Endpoints de /api/articulos/* usados por el catalogo, el POS, etc.
/// </summary>
public static class ArticulosEndpoints
{
    /// <summary>
    /// Only adds route definitions. The lambdas run later, once per matching request, so Mapear
    /// itself does no database work.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // filtro is a non-nullable string, so minimal API binding answers 400 when it is missing
        // from the query. Missing flags default to false and a missing ambito to an empty string.
        // For example, ?filtro=abc becomes BuscarArticulos("abc", null, false, false, "").
        app.MapGet("/api/articulos/buscar", (string filtro, int? almacenId, bool? incluirInactivos, bool? ocultarSinExistencia, string? ambito) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.BuscarArticulos(filtro, almacenId, incluirInactivos ?? false, ocultarSinExistencia ?? false, ambito ?? ""))));

        // Retorna el articulo_unidad_id de la unidad que coincide con un codigo de barras del articulo, o null si no hay coincidencia
        app.MapGet("/api/articulos/{articuloId}/unidad-codigo-barras", (int articuloId, string codigoBarras) =>
        {
            // The service returns a tuple, and both parts are copied into the response as they
            // come. A no-match result therefore still reaches the client inside a 200 response,
            // not as 404.
            var (unidadId, cantidad) = ArticulosPos.ObtenerUnidadPorCodigoBarras(articuloId, codigoBarras);
            return Results.Ok(new UnidadCodigoBarrasResponseDTO { UnidadId = unidadId, CantidadUnidadBase = cantidad });
        });

        // Reporte "Costeo promedio de articulo" (resumen costo/precio1..5)
        app.MapGet("/api/articulos/{articuloId}/resumen-costo", (int articuloId) =>
            Results.Ok(ArticulosPos.ObtenerResumenCosto(articuloId)));

        // Lista los articulos del catalogo por tipo de producto
        app.MapGet("/api/articulos/para-combo", (string tipoProducto) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerArticulosParaCombo(tipoProducto))));

        // Catalogo general de articulos con filtros y paginacion
        app.MapGet("/api/articulos/catalogo-general", (string? filtro, int? lineaId, bool? soloBascula,
            int? impuesto1Id, int? impuesto2Id, int? almacenId, int? sucursalId, bool? soloExistencia,
            string? tipoUnidad, string? estado, int? pagina, int? tamanoPagina) =>
        {
            // The pattern "is { } fc" matches only a non-null result, so a denial returned by
            // PermisosApi ends the handler and a null lets the query run. How the two permission
            // names combine is decided inside PermisosApi.
            if (PermisosApi.Denegado(new[] { "posCatalogoGeneral", "posArticulos" }) is { } fc) return fc;
            // When absent, soloBascula and soloExistencia default to false, pagina to 1 and
            // tamanoPagina to 0. Nullable filters go through as null: ?lineaId=4 gives lineaId 4
            // with every other id null.
            return Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerCatalogoGeneral(filtro, lineaId, soloBascula ?? false,
                impuesto1Id, impuesto2Id, almacenId, sucursalId, soloExistencia ?? false, tipoUnidad, estado, pagina ?? 1, tamanoPagina ?? 0))); });

        // Configuracion de impuestos por empresa
        app.MapGet("/api/articulos/config-impuestos-empresa/{empresaId}", (int empresaId) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerConfiguracionImpuestosEmpresa(empresaId))));

        // Un articulo completo por su PK
        app.MapGet("/api/articulos/{articuloId}/detalle", (int articuloId) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerArticuloDetalle(articuloId))));

        // Indicadores de impuesto de la clave SAT
        app.MapGet("/api/articulos/clave-sat-indicadores-impuesto", (string clave) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerIndicadoresImpuestoClaveSat(clave))));

        // Actualizacion del nombre corto del articulo
        app.MapPost("/api/articulos/{articuloId}/nombre-corto", (int articuloId, NombreCortoRequestDTO dto) =>
        {
            // Any exception thrown by the update is reported as 400 with its message, and success
            // returns an empty 200.
            try
            {
                ArticulosPos.ActualizarNombreCorto(articuloId, dto.NombreCorto);
                return Results.Ok();
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Guardar articulo desde el catalogo (alta o actualizacion)
        app.MapPost("/api/articulos/guardar", (ArticuloGuardarDTO dto) =>
        {
            // The permission check sits before the try block, so a denial is returned as is and
            // never turns into a 400 save error.
            if (PermisosApi.Denegado(new[] { "posArticulos" }) is { } denegado) return denegado;
            try
            {
                // The id returned by GuardarArticulo is sent back in Id, for a new article and for
                // an update alike.
                var idGuardado = ArticulosPos.GuardarArticulo(dto);
                return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = idGuardado });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Snapshot fiscal/costos del articulo para precargar un renglon de compra
        app.MapGet("/api/articulos/{articuloId}/info-para-renglon-compra", (int articuloId) =>
        {
            // A null snapshot maps to 404. Any other value is serialized directly, not through
            // DataTableJson.
            var info = ArticulosPos.ObtenerInfoParaRenglonCompra(articuloId);
            return info is null ? Results.NotFound() : Results.Ok(info);
        });

        // Busqueda exacta de articulo; devuelve su id o 404
        app.MapGet("/api/articulos/buscar-exacto", (string texto) =>
        {
            // The nullable id separates no match (404) from a match. A match reuses the simple
            // save response DTO, so the client reads it from Id.
            var id = ArticulosPos.BuscarArticuloExacto(texto);
            return id.HasValue ? Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = id.Value }) : Results.NotFound();
        });

        // Indica si el articulo requiere control auxiliar
        app.MapGet("/api/articulos/{articuloId}/requiere-control-auxiliar", (int articuloId) =>
            Results.Ok(new BooleanResponseDTO { Valor = ControlAuxiliarPos.RequiereControlAuxiliar(articuloId) }));

        // Snapshot fiscal + precios del articulo para precargar un renglon de venta
        app.MapGet("/api/articulos/{articuloId}/info-para-renglon-venta", (int articuloId) =>
        {
            // Same null-to-404 rule as the purchase-line snapshot.
            var info = ArticulosPos.ObtenerInfoParaRenglonVenta(articuloId);
            return info is null ? Results.NotFound() : Results.Ok(info);
        });

        // Captura POS: indica si se ocultan articulos sin existencia
        app.MapGet("/api/articulos/pos-oculta-sin-existencia", (int? sucursalId) =>
            Results.Ok(new BooleanResponseDTO { Valor = ArticulosPos.PosOcultaSinExistencia(sucursalId) }));

        // Codigos de barras de articulos
        app.MapGet("/api/articulos/codigos", () =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerCodigos())));
        app.MapGet("/api/articulos/lineas-para-venta", (int? almacenId, bool? ocultarSinExistencia) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerLineasParaVenta(almacenId, ocultarSinExistencia ?? false))));
        // lineaId is optional and passed as null when absent. The empty-stock flag defaults to
        // false, as in the other tile queries.
        app.MapGet("/api/articulos/productos-para-venta-tiles", (int? lineaId, int? almacenId, bool? ocultarSinExistencia) =>
            Results.Ok(DataTableJson.AJson(ArticulosPos.ObtenerProductosParaVentaTiles(lineaId, almacenId, ocultarSinExistencia ?? false))));
        // Best-seller tiles come from MasVendidosPos, not ArticulosPos, and take the same optional
        // warehouse and stock flag.
        app.MapGet("/api/articulos/mas-vendidos-tiles", (int? almacenId, bool? ocultarSinExistencia) =>
            Results.Ok(DataTableJson.AJson(MasVendidosPos.ObtenerTiles(almacenId, ocultarSinExistencia ?? false))));
        // Here almacenId is a route segment, so it is required, unlike the optional query value of
        // the tiles endpoint. The integer returned by Recalcular is reported in the Id field.
        app.MapPost("/api/articulos/mas-vendidos/{almacenId}/recalcular", (int almacenId) =>
        {
            try
            {
                return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = MasVendidosPos.Recalcular(almacenId) });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Resumen de impuestos por linea
        app.MapGet("/api/articulos/impuestos-por-linea", () =>
            Results.Ok(DataTableJson.AJson(ImpuestosPorLineaPos.ObtenerResumenPorLinea())));

        // Diagnostico de impuestos
        app.MapGet("/api/articulos/diagnostico-impuestos", () =>
            Results.Ok(DataTableJson.AJson(DiagnosticoImpuestosPos.ObtenerDiagnostico())));
        // Pairs with reactivar-impuestos-corregidos further down, under the same permission. Filas
        // carries the value returned by DesactivarInvalidos.
        app.MapPost("/api/articulos/desactivar-impuestos-invalidos", () =>
        {
            if (PermisosApi.Denegado(new[] { "fisDiagnosticoImpuestos" }) is { } denegado) return denegado;
            try
            {
                return Results.Ok(new FilasAfectadasResponseDTO { Filas = DiagnosticoImpuestosPos.DesactivarInvalidos() });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });

        // Proceso de nombres cortos
        app.MapGet("/api/articulos/nombres-cortos/preview", () =>
        {
            // The read-only preview is gated by the same process permission as the generar step,
            // and its failures also map to 400.
            if (PermisosApi.Denegado(new[] { "invProcNombresCortos" }) is { } denegado) return denegado;
            try
            {
                return Results.Ok(DataTableJson.AJson(NombreCortoPos.ObtenerVistaPrevia()));
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
        app.MapPost("/api/articulos/nombres-cortos/generar", (GenerarNombresCortosRequestDTO dto) =>
        {
            if (PermisosApi.Denegado(new[] { "invProcNombresCortos" }) is { } denegado) return denegado;
            try
            {
                // A null body is treated the same as SoloVacios = true. The returned written,
                // unchanged and duplicate counts are copied field by field into the response.
                var (escritos, sinCambio, duplicados) = NombreCortoPos.Generar(dto is null || dto.SoloVacios);
                return Results.Ok(new NombresCortosResponseDTO { Escritos = escritos, SinCambio = sinCambio, Duplicados = duplicados });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
        app.MapGet("/api/articulos/impuestos-por-familia", () =>
            Results.Ok(DataTableJson.AJson(ProcesosInventarioPos.ObtenerVistaPreviaImpuestosPorFamilia())));
        app.MapPost("/api/articulos/aplicar-impuestos-por-familia", (AplicarImpuestosFamiliaRequestDTO dto) =>
        {
            if (PermisosApi.Denegado(new[] { "invProcImpuestosFamilia" }) is { } denegado) return denegado;
            try
            {
                // SoloSinImpuesto comes from the body, while the second argument is fixed to
                // false. The four returned counts are copied into the response in the same order.
                var (iva, ieps, desactivados, reactivados) = ProcesosInventarioPos.ActualizarImpuestosSegunFamilia(dto.SoloSinImpuesto, false);
                return Results.Ok(new ImpuestosFamiliaResponseDTO { Iva = iva, Ieps = ieps, Desactivados = desactivados, Reactivados = reactivados });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
        // Inventory routes are registered here too, under /api/inventario. This preview returns
        // the service object directly, without DataTable conversion.
        app.MapGet("/api/inventario/saldo-inicial/preview", () =>
        {
            if (PermisosApi.Denegado(new[] { "invAuditoriaExistencias", "invMovimiento" }) is { } denegado) return denegado;
            return Results.Ok(ProcesosInventarioPos.ObtenerVistaPreviaSaldoInicial());
        });
        app.MapPost("/api/inventario/saldo-inicial/sembrar", () =>
        {
            // Seeding checks only invMovimiento, while the preview above also lists
            // invAuditoriaExistencias.
            if (PermisosApi.Denegado(new[] { "invMovimiento" }) is { } denegado) return denegado;
            try
            {
                // The movement is attributed to Sesion.UsuarioActualID, read from the static
                // Sesion when the request runs. The movement id that comes back is returned in Id.
                var movimientoId = ProcesosInventarioPos.SembrarSaldoInicial(Sesion.UsuarioActualID);
                return Results.Ok(new IdResponseDTO { Id = movimientoId });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
        // Counterpart of desactivar-impuestos-invalidos. Filas carries the value returned by
        // ReactivarCorregidos.
        app.MapPost("/api/articulos/reactivar-impuestos-corregidos", () =>
        {
            if (PermisosApi.Denegado(new[] { "fisDiagnosticoImpuestos" }) is { } denegado) return denegado;
            try
            {
                return Results.Ok(new FilasAfectadasResponseDTO { Filas = DiagnosticoImpuestosPos.ReactivarCorregidos() });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
        // Uses the same FilasAfectadasResponseDTO shape as the reactivation endpoint, with Filas
        // holding the value from ContarReactivables.
        app.MapGet("/api/articulos/contar-reactivables", () =>
            Results.Ok(new FilasAfectadasResponseDTO { Filas = DiagnosticoImpuestosPos.ContarReactivables() }));

        app.MapGet("/api/articulos/impuestos-iva", () =>
            Results.Ok(DataTableJson.AJson(ImpuestosPorLineaPos.ObtenerImpuestosIva())));
        // The line ids, the tax id and the SoloSinIva flag all come from the JSON body.
        app.MapPost("/api/articulos/asignar-iva-por-linea", (AsignarIvaPorLineaRequestDTO dto) =>
        {
            if (PermisosApi.Denegado(new[] { "fisImpuestosPorLinea" }) is { } denegado) return denegado;
            try
            {
                // Filas carries the value returned by AsignarIvaPorLinea. Any exception, including
                // one caused by the body values, is reported as 400 with its message.
                return Results.Ok(new FilasAfectadasResponseDTO { Filas = ImpuestosPorLineaPos.AsignarIvaPorLinea(dto.LineaIds, dto.ImpuestoId, dto.SoloSinIva) });
            }
            catch (Exception ex)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
            }
        });
    }
}
