using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    /// <summary>
    /// Carga del "motor de reportes" generico (DATA-DRIVEN): los reportes son DATOS editables (subsistema
    /// ReportesPos), nunca codigo por reporte. Dos familias de endpoints:
    ///  - Catalogo (SOLO superadmin): listar/consultar/guardar/eliminar/probar SQL/importar/exportar.
    ///  - Ejecucion (cualquier usuario autenticado, filtrada por permiso): correr el reporte y devolver
    ///    la matriz; la UI arma la grilla con DataTableJson (solo se mandan los DATOS).
    /// </summary>
    public static class ReportesEndpoints
    {
        // Catalogo de reportes (gestion): SOLO superadmin.
        private static IResult SoloSuperadmin()
        {
            // Returning null means the caller may continue; every catalogue handler checks for a
            // non-null result first and returns it as is, so the 403 is sent before any
            // ReportesPos call runs.
            if (Sesion.EsSuperAdmin) return null;
            return Results.StatusCode(403);
        }

        public static void Mapear(WebApplication app)
        {
            // Ejecucion: cualquier usuario autenticado, filtra por Permiso.
            app.MapGet("/api/reportes", () =>
            {
                // Reports the user lacks permission for are dropped here, before projection, so
                // they never appear in the list even by name; the false argument is passed through
                // to ObtenerLista unchanged.
                var lista = ReportesPos.ObtenerLista(false).Where(r => Sesion.TienePermiso(r.Permiso));
                // The projection limits the fields sent to runners; the full template, including
                // its SQL, is read only through the superadmin endpoint GET /api/reportes/{id}.
                return Results.Ok(lista.Select(r => new { r.Id, r.Codigo, r.Nombre, r.Descripcion, r.Grupo, r.Permiso, r.Tope, r.Sustantivo, r.Parametros, r.Columnas }).ToList());
            });

            // The route constraint int means a non-numeric id never reaches this handler, so the
            // route is not matched here and no 400 with Mensaje comes from this code.
            app.MapPost("/api/reportes/{id:int}/ejecutar", IResult (int id, EjecutarReporteDTO dto) =>
            {
                // Obtener and Ejecutar both run inside the try, so a missing report, bad parameter
                // values or a query failure all come back as 400 with the exception message, not
                // as a 500.
                try
                {
                    // Un reporte que no existe sale por el canal de error de negocio (400 con Mensaje).
                    var r = ReportesPos.Obtener(id);
                    // ANTES de ejecutar: chequear el permiso del reporte (superadmin pasa siempre).
                    if (!Sesion.EsSuperAdmin && !Sesion.TienePermiso(r.Permiso))
                    {
                        // Returned from inside the try, so a denied user gets a bare 403 with no
                        // Mensaje, and nothing about the report is run.
                        return Results.StatusCode(403);
                    }
                    // A request with no body or no Valores passes null to Ejecutar; how missing
                    // parameter values are filled is left to ReportesPos.
                    Dictionary<string, string> v = dto == null ? null : dto.Valores;
                    // Only the data matrix is converted and sent; the grid layout comes from the
                    // Columnas already returned by the list endpoint.
                    return Results.Ok(DataTableJson.AJson(ReportesPos.Ejecutar(id, v)));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/reportes/entorno", IResult () =>
            {
                // This endpoint and /todas have no try, so an exception from ReportesPos goes to
                // the framework's error handling instead of the 400 with Mensaje used by the
                // others.
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                return Results.Ok(ReportesPos.ObtenerEntorno());
            });

            app.MapGet("/api/reportes/todas", IResult () =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                return Results.Ok(ReportesPos.ObtenerTodas());
            });

            // This route sits below the literal routes /entorno and /todas; ASP.NET Core ranks
            // literal segments above parameters, and int would not match those words anyway, so
            // the order is not what keeps them apart.
            app.MapGet("/api/reportes/{id:int}", IResult (int id) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    return Results.Ok(ReportesPos.Obtener(id));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/reportes/guardar", IResult (ReportesPos.ReporteDTO dto) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = ReportesPos.Guardar(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/reportes/{id:int}/eliminar", IResult (int id) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    ReportesPos.Eliminar(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // SQL ad hoc para el editor del catalogo: EJECUTA el SQL que escribio el superadmin
            // (nunca salva nada). 400 por Mensaje con SQL invalido/vacio (no 500 crudo): la UI
            // muestra el mensaje en el editor sin romper.
            app.MapPost("/api/reportes/probar", IResult (ProbarReporteDTO dto) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    // Tope and Parametros come from the request, not from a saved report, so the
                    // editor can try limits and parameter definitions before saving; Tope defaults
                    // to 0 when the body leaves it out.
                    return Results.Ok(DataTableJson.AJson(ReportesPos.EjecutarSql(dto.Sql, dto.Valores, dto.Tope, dto.Parametros)));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Adoptar la version de fabrica de un reporte. 400 por Mensaje si el
            // archivo de fabrica no esta junto al servidor (despliegue incompleto).
            app.MapPost("/api/reportes/{id:int}/adoptar-fabrica", IResult (int id) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    // The factory folder is resolved from the application's base directory, so it
                    // follows the deployed binaries, not the process's working directory.
                    string carpeta = Path.Combine(AppContext.BaseDirectory, "database", "reportes");
                    // A false return means the file was not found and gets a fixed message; other
                    // failures fall through to the catch with their own message.
                    if (!ReportesPos.AdoptarVersionDeFabrica(id, carpeta))
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No se encontro el archivo de fabrica de ese reporte junto al servidor." });
                    }
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Exportar a JSON + importar desde JSON.
            app.MapGet("/api/reportes/{id:int}/exportar", IResult (int id) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    return Results.Ok(new ExportarReporteDTO { Contenido = ReportesPos.Exportar(id) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/reportes/importar", IResult (ImportarReporteDTO dto) =>
            {
                var forbidden = SoloSuperadmin();
                if (forbidden != null) return forbidden;
                try
                {
                    // EmpresaId is passed through even when null; what null means for the imported
                    // report is decided by Importar.
                    var r = ReportesPos.Importar(dto.Contenido, dto.EmpresaId);
                    return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = r.Id });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
        }

        // DTO de ejecucion del reporte: independiente de ReporteDTO (que es la PLANTILLA persistida);
        // solo lleva los VALORES de los parametros.
        public class EjecutarReporteDTO
        {
            private Dictionary<string, string> _Valores;
            public Dictionary<string, string> Valores
            {
                get { return _Valores; }
                set { _Valores = value; }
            }
        }

        // DTO de "Probar": el SQL del editor (aun sin guardar) + sus parametros. No persiste NADA.
        public class ProbarReporteDTO
        {
            private string _Sql;
            private int _Tope;
            private Dictionary<string, string> _Valores;
            private List<ReportesPos.ReporteParametroDTO> _Parametros;

            public string Sql
            {
                get { return _Sql; }
                set { _Sql = value; }
            }

            /// <summary>
            /// Being a plain int, this can never be null; a body without Tope binds 0.
            /// </summary>
            public int Tope
            {
                get { return _Tope; }
                set { _Tope = value; }
            }

            public Dictionary<string, string> Valores
            {
                get { return _Valores; }
                set { _Valores = value; }
            }

            public List<ReportesPos.ReporteParametroDTO> Parametros
            {
                get { return _Parametros; }
                set { _Parametros = value; }
            }
        }

        // Importar un reporte desde su JSON portable. EmpresaId opcional.
        public class ImportarReporteDTO
        {
            private string _Contenido;
            private int? _EmpresaId;

            public string Contenido
            {
                get { return _Contenido; }
                set { _Contenido = value; }
            }

            public int? EmpresaId
            {
                get { return _EmpresaId; }
                set { _EmpresaId = value; }
            }
        }

        /// <summary>Resultado de /exportar: el JSON del reporte como texto.</summary>
        public class ExportarReporteDTO
        {
            private string _Contenido;
            public string Contenido
            {
                get { return _Contenido; }
                set { _Contenido = value; }
            }
        }
    }
}
