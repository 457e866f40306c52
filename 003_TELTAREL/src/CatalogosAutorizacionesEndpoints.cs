/*
 * Registers the minimal-API routes for catalogs, price checks and supervisor authorization keys on
 * a WebApplication, and must run before the app starts serving. Each handler binds a request DTO
 * or route/query values and hands the work to CatalogosPos, AutorizacionCambiosPrecioPos or
 * ClavesAutorizacionPos. Results come back wrapped in response DTOs, or as JSON built by
 * DataTableJson.AJson. Session identity, permissions and the company filter are read from the
 * static Sesion. Write handlers turn any exception into a 400 carrying the exception message,
 * while read-only handlers let exceptions reach the framework.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Npgsql;
using NpgsqlTypes;

namespace TELTAREL
{
    public static class CatalogosAutorizacionesEndpoints
    {
        // Tablas de catalogo expuestas al generic delete/desactivar. La lista de confianza evita SQL injection en el interpolado de nombres de tabla.
        private static readonly HashSet<string> TablasPermitidas = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "cat_almacenes", "cat_articulos", "log_choferes", "pro_centros_trabajo", "cat_clientes", "cat_conceptos_gasto",
            "cat_lineas_articulo", "cat_proveedores", "tes_repositorios_financieros", "sis_usuarios", "log_vehiculos",
            "cat_grupos_articulo", "cat_marcas", "cat_unidades_medida", "sis_monedas", "cat_impuestos", "cat_formas_pago",
            "cat_grupos_clientes", "cat_zonas", "cat_listas_precios", "cat_vendedores", "cat_grupos_proveedores",
            "log_puntos_revision", "sis_modulos"};

        /// <summary>
        /// Call once on the built app. Every route is added here, so a route left out of this
        /// method is never exposed.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // ---------- igGenericEliminarOBaja: DELETE o desactivar generico ----------
            // El endpoint recibe la PK como entero; un FiltroEmpresa no vacio pide el filtro de la empresa de la sesion.
            app.MapPost("/api/catalogos/eliminar-o-baja",
                (EliminarOBajaRequestDTO req) =>
                {
                    // This check runs before any connection is opened. The comparer ignores case,
                    // so "CAT_ZONAS" passes and is handed on exactly as received; a null Tabla
                    // also fails and returns 400.
                    if (!TablasPermitidas.Contains(req.Tabla))
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Tabla no permitida: " + req.Tabla });
                    }
                    try
                    {
                        // The using block disposes the connection on both the return path and the
                        // exception path.
                        using (NpgsqlConnection conn = Conexion.ObtenerConexion())
                        {
                            conn.Open();
                            // Only the emptiness of FiltroEmpresa matters, not its text. Any
                            // non-empty value swaps in the session's filter fragment on column
                            // empresa_id, and an empty string means no company filter. The bool
                            // from EliminarOBaja is returned unchanged in Valor.
                            bool eliminado = CatalogosPos.EliminarOBaja(conn, req.Tabla, req.Id, string.IsNullOrEmpty(req.FiltroEmpresa) ? "" : Sesion.FragmentoFiltroEmpresa("empresa_id", false));
                            return Results.Ok(new BooleanResponseDTO { Valor = eliminado });
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors from opening the connection land here too, so the client sees a
                        // 400 rather than a 500.
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // Desactivado masivo de los ids recibidos.
            app.MapPost("/api/catalogos/desactivar-lote",
                (DesactivarLoteRequestDTO req) =>
                {
                    if (!TablasPermitidas.Contains(req.Tabla))
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Tabla no permitida: " + req.Tabla });
                    }
                    // A null or empty list returns 200 without touching the database. Because the
                    // table check runs first, a disallowed table still gets 400 even when Ids is
                    // empty.
                    if (req.Ids == null || req.Ids.Count == 0) return Results.Ok();
                    try
                    {
                        using (NpgsqlConnection conn = Conexion.ObtenerConexion())
                        {
                            conn.Open();
                            CatalogosPos.DesactivarLote(conn, req.Tabla, req.Ids, string.IsNullOrEmpty(req.FiltroEmpresa) ? "" : Sesion.FragmentoFiltroEmpresa("empresa_id", false));
                            return Results.Ok();
                        }
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // ---------- evaluador de precios del grid de articulos ----------
            app.MapPost("/api/autorizacion-cambio-precio/evaluar",
                (EvaluarPreciosRequestDTO req) =>
                {
                    // There is no session check or try here, so an exception from EvaluarRenglones
                    // propagates to the framework.
                    return Results.Ok(AutorizacionCambiosPrecioPos.EvaluarRenglones(req.Renglones));
                });

            // ---------- claves de autorizacion (supervisor) ----------
            app.MapPost("/api/claves-autorizacion/generar",
                (GenerarClaveRequestDTO req) =>
                {
                    // A UsuarioActualID of 0 counts as no session. The body's UsuarioId must equal
                    // the logged-in user, so a key can only be generated for oneself. Both
                    // failures, and the permission failure below, return 400 rather than 401 or
                    // 403.
                    if (Sesion.UsuarioActualID == 0 || req.UsuarioId != Sesion.UsuarioActualID)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
                    }
                    if (!Sesion.TienePermiso("autorizaSupervisor"))
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No tienes permiso para generar claves de autorizacion." });
                    }
                    return Results.Ok(new ClaveGeneradaDTO { Clave = ClavesAutorizacionPos.GenerarClave(req.UsuarioId) });
                });

            // The usuarioId comes from the route and goes through the same session and permission
            // checks as the generate route.
            app.MapGet("/api/claves-autorizacion/vigente/{usuarioId}",
                (int usuarioId) =>
                {
                    if (Sesion.UsuarioActualID == 0 || usuarioId != Sesion.UsuarioActualID)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida." });
                    }
                    if (!Sesion.TienePermiso("autorizaSupervisor"))
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No tienes permiso para generar claves de autorizacion." });
                    }
                    var vigente = ClavesAutorizacionPos.ObtenerClaveVigente(usuarioId);
                    // A null nullable tuple means the user has no current key and gives 404. Item1
                    // is the key and Item2 its generation date.
                    if (vigente == null) return Results.NotFound();
                    return Results.Ok(new ClaveVigenteDTO { Clave = vigente.Value.Item1, FechaGeneracion = vigente.Value.Item2 });
                });

            // El UsuarioId del supervisor NO se recibe del cliente: siempre es el del usuario actualmente logueado.
            app.MapGet("/api/claves-autorizacion/validar/{clave}",
                (string clave, string operacion, string entidad, string entidadId) =>
                {
                    // Operacion, entidad and entidadId bind from the query string. Unlike the two
                    // routes above, no session or permission check is made, and the "auth"
                    // rate-limit policy applies. A null result gives 404; otherwise the supervisor
                    // object is serialized as returned.
                    var supervisor = ClavesAutorizacionPos.ValidarClave(clave, Sesion.UsuarioActualID, operacion, entidad, entidadId);
                    if (supervisor == null) return Results.NotFound();
                    return Results.Ok(supervisor);
                }).RequireRateLimiting("auth");

            // ---------- igCat0001 Almacenes ----------
            app.MapGet("/api/almacenes/catalogo", (int filtroSucursalId, string filtroNombre) => Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerAlmacenesCatalogo(filtroSucursalId, filtroNombre))));

            // Detail and catalog reads have no try block, so database errors are not converted to
            // 400.
            app.MapGet("/api/almacenes/{id}/detalle", (int id) => Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerAlmacenDetalle(id))));

            app.MapPost("/api/almacenes/guardar",
                (GuardarAlmacenRequestDTO req) =>
                {
                    try
                    {
                        // Every request field is passed in order. The int from GuardarAlmacen is
                        // returned as the record id.
                        int id = CatalogosPos.GuardarAlmacen(req.Id, req.SucursalId, req.Codigo, req.Nombre, req.Tipo, req.ResponsableUsuarioId, req.Activo);
                        return Results.Ok(new IdResponseDTO { Id = id });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // ---------- igCat0003 Sucursales ----------
            app.MapGet("/api/sucursales/catalogo", () => Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerSucursalesCatalogo())));

            app.MapPost("/api/sucursales/guardar",
                (GuardarSucursalRequestDTO req) =>
                {
                    try
                    {
                        // CodigoPostal and PosOcultarSinExistencia are passed after Activo,
                        // matching GuardarSucursal's parameter order rather than the DTO's field
                        // order.
                        int id = CatalogosPos.GuardarSucursal(req.Id, req.Nombre, req.Domicilio, req.Telefono, req.Activo, req.CodigoPostal, req.PosOcultarSinExistencia);
                        return Results.Ok(new IdResponseDTO { Id = id });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // ---------- igCat0020 LineasArticulo ----------
            app.MapGet("/api/lineas-articulo/orden-personalizado", () => Results.Ok(new BooleanResponseDTO { Valor = CatalogosPos.HayOrdenPersonalizadoDeLineas() }));

            app.MapGet("/api/lineas-articulo/catalogo", () => Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerLineasArticuloCatalogo())));

            app.MapGet("/api/lineas-articulo/{id}/imagen", (int id) => Results.Ok(new ImagenResponseDTO { Contenido = CatalogosPos.ObtenerImagenLineaArticulo(id) }));

            app.MapPost("/api/lineas-articulo/guardar",
                (GuardarLineaArticuloRequestDTO req) =>
                {
                    try
                    {
                        // Two tax ids, the per-article tax flag, Ambitos and Orden go to
                        // GuardarLineaArticulo along with the basic fields. The returned int is
                        // the saved id.
                        int id = CatalogosPos.GuardarLineaArticulo(req.Id, req.Codigo, req.Descripcion, req.Activo, req.ImpuestoId, req.Impuesto2Id, req.ImpuestosPorArticulo, req.Ambitos, req.Orden);
                        return Results.Ok(new IdResponseDTO { Id = id });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // Id comes from the route and arriba from the query string. On success Valor is always
            // true; a failure returns 400 with the message instead.
            app.MapPost("/api/lineas-articulo/{id}/mover",
                (int id, bool arriba) =>
                {
                    try
                    {
                        CatalogosPos.MoverLineaArticuloEnOrden(id, arriba);
                        return Results.Ok(new BooleanResponseDTO { Valor = true });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
        }
    }
}
