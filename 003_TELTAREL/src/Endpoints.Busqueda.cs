/*
 * Registers lookup endpoints and image-cache endpoints. Each lookup endpoint opens a database
 * connection and builds a SELECT filtered by a LIKE pattern. It returns at most 200 rows as JSON
 * through DataTableJson.AJson. Optional query flags only add WHERE clauses, and each clause that
 * uses a parameter is paired with a matching AddWithValue under the same condition. The SAT
 * endpoint puts table and column names into the SQL only after they pass the TablasSatPermitidas
 * lookup. The image endpoints pass bytes to and from CacheImagenesServerPos.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using System;
using System.Data;
using Npgsql;

namespace TELTAREL
{
    public static class BusquedaEndpoints
    {
        /// <summary>
        /// Maps each allowed SAT catalog table to its pair of code column and description column.
        /// The comparer matches the route's table name regardless of case, so
        /// "CAT_SAT_CLAVE_UNIDAD" is accepted and inserted into the SQL as written. PostgreSQL
        /// folds that unquoted name to lowercase.
        /// </summary>
        private static readonly System.Collections.Generic.Dictionary<string, ValueTuple<string, string>> TablasSatPermitidas =
            new System.Collections.Generic.Dictionary<string, ValueTuple<string, string>>(System.StringComparer.OrdinalIgnoreCase)
            {
                {
                    "cat_sat_clave_prod_serv",
                    new ValueTuple<string, string>("clave", "descripcion")
                },
                {
                    "cat_sat_clave_unidad",
                    new ValueTuple<string, string>("clave", "nombre")
                },
            };

        /// <summary>
        /// Registers the six search routes. Each handler owns its connection and adapter through
        /// using declarations, so both are disposed when the handler returns.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/busqueda/proveedores",
                (string? filtro, int? empresaId, bool? incluirInactivos, bool? soloConSaldo, string? rol) =>
                {
                    // A blank rol adds no role filter. A non-blank rol that ColumnaRolProveedor
                    // does not map to a column is rejected with 400 before any connection is
                    // opened.
                    string? columnaRol = ProveedoresPos.ColumnaRolProveedor(rol);
                    if (!string.IsNullOrWhiteSpace(rol) && columnaRol == null)
                    {
                        return Results.BadRequest(new ErrorResponseDTO
                        {
                            Mensaje = "Rol de proveedor desconocido: " + rol
                        });
                    }

                    using var conn = Conexion.ObtenerConexion();
                    conn.Open();
                    // incluirInactivos widens the filter only when it is explicitly true; null or
                    // false keeps the activo condition. soloConSaldo keeps suppliers with at least
                    // one open CARGO document whose type has afecta_cxc_cxp set and whose saldo is
                    // positive. The name is compared through sin_acentos on both sides, while code
                    // and RFC use plain ILIKE.
                    string sql = "SELECT p.id, p.codigo, p.nombre, p.rfc, p.telefono FROM cat_proveedores p WHERE " +
                                 (incluirInactivos == true ? "1=1" : "p.activo=true") +
                                 (columnaRol != null ? " AND p." + columnaRol + "=true" : "") +
                                 (empresaId != null && empresaId.Value > 0 ? " AND p.empresa_id=@empresa" : "") +
                                 (soloConSaldo == true
                                     ? " AND EXISTS (SELECT 1 FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id " +
                                       "WHERE d.proveedor_id=p.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' " +
                                       "AND d.estatus='ABIERTO' AND d.saldo>0)"
                                     : "") +
                                 " AND (p.codigo::text ILIKE @f OR sin_acentos(p.nombre::text) ILIKE sin_acentos(@f) OR p.rfc::text ILIKE @f) " +
                                 "ORDER BY p.nombre LIMIT 200";
                    using var da = new NpgsqlDataAdapter(sql, conn);
                    // A null filtro concatenates as empty and gives "%%", which matches every
                    // non-null code, name or RFC. An empty search therefore lists up to 200
                    // suppliers.
                    da.SelectCommand.Parameters.AddWithValue("@f", "%" + filtro + "%");
                    // Must mirror the condition that added @empresa to the SQL. A missing, zero or
                    // negative empresaId adds neither the clause nor the parameter, so the search
                    // spans all companies.
                    if (empresaId != null && empresaId.Value > 0)
                    {
                        da.SelectCommand.Parameters.AddWithValue("@empresa", empresaId.Value);
                    }

                    var dt = new DataTable();
                    da.Fill(dt);
                    return Results.Ok(DataTableJson.AJson(dt));
                });

            app.MapGet("/api/busqueda/clientes",
                (string? filtro, int? empresaId, bool? incluirInactivos, string? columna, bool? extendida, int? limitarSucursalId, bool? soloConSaldo) =>
                {
                    // Only codigo, nombre or rfc can reach the SQL text as the searched column. A
                    // missing or unknown columna falls back to nombre, so columna=telefono
                    // searches by name.
                    var columnas = new System.Collections.Generic.HashSet<string>(System.StringComparer.OrdinalIgnoreCase) { "codigo", "nombre", "rfc" };
                    string col = columnas.Contains(columna ?? "") ? columna! : "nombre";
                    using var conn = Conexion.ObtenerConexion();
                    conn.Open();
                    // extendida defaults to true. With filtro "ab" the pattern is "%ab%"
                    // (contains) when true and "ab%" (starts with) when false. The match uses
                    // LIKE, which is case-sensitive in PostgreSQL, unlike the ILIKE used for
                    // suppliers.
                    string clave = (extendida ?? true) ? "%" + filtro + "%" : filtro + "%";
                    // Unlike empresaId, limitarSucursalId adds its clause for any value, including
                    // 0. Clients with no sucursal_id are always kept alongside those of that
                    // branch.
                    string sql = "SELECT c.id, c.codigo, c.nombre, c.rfc, c.telefono FROM cat_clientes c WHERE " +
                                 (incluirInactivos == true ? "1=1" : "c.activo=true") +
                                 (empresaId != null && empresaId.Value > 0 ? " AND c.empresa_id=@empresa" : "") +
                                 (limitarSucursalId != null ? " AND (c.sucursal_id IS NULL OR c.sucursal_id=@suc)" : "") +
                                 (soloConSaldo == true
                                     ? " AND EXISTS (SELECT 1 FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id " +
                                       "WHERE d.cliente_id=c.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' " +
                                       "AND d.estatus='ABIERTO' AND d.saldo>0)"
                                     : "") +
                                 " AND c." + col + " LIKE @f ORDER BY c.nombre LIMIT 200";
                    using var da = new NpgsqlDataAdapter(sql, conn);
                    da.SelectCommand.Parameters.AddWithValue("@f", clave);
                    if (empresaId != null && empresaId.Value > 0)
                    {
                        da.SelectCommand.Parameters.AddWithValue("@empresa", empresaId.Value);
                    }

                    // Guarded exactly like the branch clause, so @suc is bound whenever the SQL
                    // references it.
                    if (limitarSucursalId != null)
                    {
                        da.SelectCommand.Parameters.AddWithValue("@suc", limitarSucursalId.Value);
                    }

                    var dt = new DataTable();
                    da.Fill(dt);
                    return Results.Ok(DataTableJson.AJson(dt));
                });

            // Users match by accent-insensitive name or by login with case-sensitive LIKE. Only
            // active users are returned.
            app.MapGet("/api/busqueda/usuarios", (string? filtro) =>
            {
                using var conn = Conexion.ObtenerConexion();
                conn.Open();
                using var da = new NpgsqlDataAdapter(
                    "SELECT id, nombre, usuario FROM sis_usuarios WHERE activo=true " +
                    "AND (sin_acentos(nombre::text) ILIKE sin_acentos(@f) OR usuario LIKE @f) " +
                    "ORDER BY nombre LIMIT 200", conn);
                da.SelectCommand.Parameters.AddWithValue("@f", "%" + filtro + "%");
                var dt = new DataTable();
                da.Fill(dt);
                return Results.Ok(DataTableJson.AJson(dt));
            });

            // Offers only active accounts that accept movements, ordered by code rather than by
            // name.
            app.MapGet("/api/busqueda/cuentas-contables", (string? filtro) =>
            {
                using var conn = Conexion.ObtenerConexion();
                conn.Open();
                using var da = new NpgsqlDataAdapter(
                    "SELECT id, codigo, nombre, tipo_cuenta, naturaleza FROM tes_cuentas_contables " +
                    "WHERE activo=true AND acepta_movimientos=true " +
                    "AND (codigo LIKE @f OR sin_acentos(nombre::text) ILIKE sin_acentos(@f)) " +
                    "ORDER BY codigo LIMIT 200", conn);
                da.SelectCommand.Parameters.AddWithValue("@f", "%" + filtro + "%");
                var dt = new DataTable();
                da.Fill(dt);
                return Results.Ok(DataTableJson.AJson(dt));
            });

            // Searches document types by code or by accent-insensitive name and returns their
            // genero and naturaleza.
            app.MapGet("/api/busqueda/tipos-documento", (string? filtro) =>
            {
                using var conn = Conexion.ObtenerConexion();
                conn.Open();
                using var da = new NpgsqlDataAdapter(
                    "SELECT id, codigo, nombre, genero, naturaleza FROM ven_tipos_documento " +
                    "WHERE activo=true AND (codigo LIKE @f OR sin_acentos(nombre::text) ILIKE sin_acentos(@f)) " +
                    "ORDER BY nombre LIMIT 200", conn);
                da.SelectCommand.Parameters.AddWithValue("@f", "%" + filtro + "%");
                var dt = new DataTable();
                da.Fill(dt);
                return Results.Ok(DataTableJson.AJson(dt));
            });

            app.MapGet("/api/busqueda/sat/{tabla}", (string tabla, string? filtro) =>
            {
                // The table name must be a key of TablasSatPermitidas before it is placed into the
                // SQL text. Any other value returns 400 without opening a connection.
                if (!TablasSatPermitidas.ContainsKey(tabla))
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = "Tabla no permitida: " + tabla
                    });
                }

                var columnasDeBusqueda = TablasSatPermitidas[tabla];
                using var conn = Conexion.ObtenerConexion();
                conn.Open();
                // Product and service keys can also match on palabras_similares; the unit catalog
                // gets no extra clause.
                string extra = tabla.Equals("cat_sat_clave_prod_serv", StringComparison.OrdinalIgnoreCase)
                    ? " OR sin_acentos(palabras_similares::text) ILIKE sin_acentos(@f)"
                    : "";
                // Columns are aliased to clave and descripcion so both catalogs return the same
                // shape. For cat_sat_clave_unidad, the nombre column comes back as descripcion.
                string sql = $"SELECT {columnasDeBusqueda.Item1} clave, {columnasDeBusqueda.Item2} descripcion " +
                             $"FROM {tabla} WHERE activo=true AND ({columnasDeBusqueda.Item1} LIKE @f OR {columnasDeBusqueda.Item2} LIKE @f{extra}) " +
                             $"ORDER BY {columnasDeBusqueda.Item2} LIMIT 200";
                using var da = new NpgsqlDataAdapter(sql, conn);
                da.SelectCommand.Parameters.AddWithValue("@f", "%" + filtro + "%");
                var dt = new DataTable();
                da.Fill(dt);
                return Results.Ok(DataTableJson.AJson(dt));
            });
        }
    }

    public static class CacheImagenesEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            // Returns 404 when DescargarContenidoImagen yields null; otherwise it wraps the bytes
            // in ContenidoImagenResponseDTO.
            app.MapGet("/api/cache-imagenes/contenido", (string tabla, int id) =>
            {
                byte[]? contenido = CacheImagenesServerPos.DescargarContenidoImagen(tabla, id);
                return contenido == null
                    ? Results.NotFound()
                    : Results.Ok(new ContenidoImagenResponseDTO
                    {
                        Contenido = contenido
                    });
            });

            app.MapPost("/api/cache-imagenes/guardar", (GuardarImagenRequestDTO req) =>
            {
                // Any exception from GuardarImagen becomes a 400 whose message is the exception
                // text.
                try
                {
                    CacheImagenesServerPos.GuardarImagen(req.Tabla, req.Id, req.Contenido);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                }
            });
        }
    }

    /// <summary>
    /// Response body for the image content endpoint. The default JSON serializer writes its byte
    /// array as a base64 string.
    /// </summary>
    public class ContenidoImagenResponseDTO
    {
        private byte[] _Contenido;
        public ContenidoImagenResponseDTO()
        {
        }

        public byte[] Contenido
        {
            get
            {
                return _Contenido;
            }
            set
            {
                _Contenido = value;
            }
        }
    }

    /// <summary>
    /// Request body for saving an image. Tabla and Id identify the image and Contenido carries its
    /// bytes; all three are passed unchanged to CacheImagenesServerPos.GuardarImagen.
    /// </summary>
    public class GuardarImagenRequestDTO
    {
        private string _Tabla;
        private int _Id;
        private byte[] _Contenido;
        public GuardarImagenRequestDTO()
        {
        }

        public string Tabla
        {
            get
            {
                return _Tabla;
            }
            set
            {
                _Tabla = value;
            }
        }

        public int Id
        {
            get
            {
                return _Id;
            }
            set
            {
                _Id = value;
            }
        }

        public byte[] Contenido
        {
            get
            {
                return _Contenido;
            }
            set
            {
                _Contenido = value;
            }
        }
    }
}
