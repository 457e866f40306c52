using System;
using System.IO;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.AspNetCore.Routing;

namespace TELTAREL
{
#if !SERVIDOR_VB // AdminSistemaEndpoints stands in the VB server
    /// <summary>
    /// Endpoints de administracion del sistema y de la base de datos
    /// (/api/admin/* y /api/migraciones/*). Salvo la consulta de compatibilidad,
    /// exigen el permiso "bdConfig" del catalogo de seguridad.
    /// </summary>
    public static class AdminSistemaEndpoints
    {
        /// <summary>
        /// Every permission failure in this class returns 400 with a message, not 401 or 403.
        /// Clients have to tell it apart from other errors by the Mensaje text.
        /// </summary>
        private static IResult SinPermisoBdConfig()
        {
            return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No tienes permiso para administrar la base de datos." });
        }

        /// <summary>Registra los endpoints de administracion del sistema y de la base de datos.</summary>
        public static void Mapear(WebApplication app)
        {
            // ============ ESTADO DE LA BD: GET /api/admin/estado-bd ============
            app.MapGet("/api/admin/estado-bd", () =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                var resultado = AdminSistemaPos.VerificarEstadoBD();
                // Item1 is the text report, and Item2 is true when the check found something
                // missing.
                return Results.Ok(new EstadoBdResponseDTO { Reporte = resultado.Item1, HayFaltantes = resultado.Item2 });
            });

            // ============ MIGRADOR AUTOMATICO DE ESTRUCTURA: POST /api/admin/actualizar-estructura ============
            app.MapPost("/api/admin/actualizar-estructura", () =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    var resultado = AdminSistemaPos.ActualizarEstructura();
                    // Item1 lists the changes applied and Item2 the ones skipped.
                    return Results.Ok(new ActualizarEstructuraResponseDTO { Aplicados = resultado.Item1, Omitidos = resultado.Item2 });
                }
                catch (Exception ex)
                {
                    // Any failure while updating the structure is returned as 400 carrying only
                    // the exception message.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // ============ GESTION DE BD: POST /api/admin/crear-bd ============
            app.MapPost("/api/admin/crear-bd", (CrearBdRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    // NombreBD may be null when the body leaves it out. It is forwarded without
                    // any check here.
                    AdminSistemaPos.CrearBaseDatos(req.NombreBD);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // ============ GESTION DE BD: POST /api/admin/inicializar-sistema ============
            app.MapPost("/api/admin/inicializar-sistema", (InicializarSistemaRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    // ClaveMaestra is forwarded as received, and it may be null.
                    AdminSistemaPos.InicializarSistema(req.ClaveMaestra);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // ============ GESTION DE BD: POST /api/admin/catalogo-contable-basico ============
            // Si no se indica la bandera preguntarSiNoAplica, se toma como verdadera.
            app.MapPost("/api/admin/catalogo-contable-basico", (bool? preguntarSiNoAplica) =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    // When the query string leaves out preguntarSiNoAplica, it is treated as true.
                    // The returned warning text, which may be null, is passed back to the client
                    // unchanged.
                    string advertencia = AdminSistemaPos.CargarCatalogoContableBasico(preguntarSiNoAplica ?? true);
                    return Results.Ok(new CatalogoContableResponseDTO { Advertencia = advertencia });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // ============ RESPALDO POR WEB (StreamSql) ============
            // El endpoint escribe el dump a un archivo del directorio temporal del
            // SERVIDOR, con un nombre unico cada vez para que dos descargas simultaneas
            // no se pisen el archivo, y lo entrega como un stream descargable.
            //
            // FileOptions.DeleteOnClose borra el archivo cuando se cierra el FileStream.
            app.MapGet("/api/admin/respaldo", (bool? incluyeLobs) =>
            {
                      if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    // The "N" format gives 32 hex digits with no dashes. The file name is unique
                    // per request, so simultaneous backups write to different files.
                    string rutaTemp = Path.Combine(
                        Path.GetTempPath(),
                        "teltarel_respaldo_" + Guid.NewGuid().ToString("N") + ".sql");
                    AdminSistemaPos.GenerarRespaldoArchivo(rutaTemp, false);
                    // This is the name the client sees for the download, built from the server's
                    // local clock. The format "yyyyMMdd_HHmmss" has one-second resolution, so two
                    // backups in the same second get the same download name but still use
                    // different temp files.
                    string nombreArchivo = "respaldo_" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".sql";
                    // FileOptions.DeleteOnClose needs FileShare.Delete here so the open handle
                    // does not block the deletion. Results.Stream disposes the stream once the
                    // response has been written, and closing it removes the temporary file.
                    var stream = new FileStream(rutaTemp, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Delete, 81920,
                        FileOptions.DeleteOnClose);
                    // The server returns the response as soon as the stream is handed over. The
                    // file stays on disk until the download ends or is aborted and the stream is
                    // closed.
                    return Results.Stream(stream, "application/sql", nombreArchivo);
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // ============ RESTAURAR POR WEB ============
            // El contenido SQL llega como texto junto con el nombre de la BD destino.
            app.MapPost("/api/admin/restaurar", (RestaurarBdRequestDTO req) =>
            {
                      if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    // ContenidoSql and NombreBDDestino are passed through as received, including
                    // null.
                    var resultado = AdminSistemaPos.RestaurarDesdeSql(req.ContenidoSql, req.NombreBDDestino);
                    // Statements that fail during the restore are reported as a count in Errores
                    // rather than thrown. The response is still 200 when Errores is above zero, so
                    // clients must check it.
                    return Results.Ok(new RestaurarBdResponseDTO { Ejecutados = resultado.Item1, Errores = resultado.Item2 });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // ============ MOTOR DE MIGRACIONES: GET /api/migraciones/estados ============
            // Devuelve el estado de cada migracion del catalogo.
            app.MapGet("/api/migraciones/estados", () =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                return Results.Ok(MigracionesPos.ObtenerEstados());
            });

            // ============ MOTOR DE MIGRACIONES: POST /api/migraciones/aplicar ============
            // Busca la migracion por Version dentro del catalogo y la aplica.
            app.MapPost("/api/migraciones/aplicar", (AplicarMigracionRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                // A null Version on either side is compared as an empty string. A request with no
                // Version therefore matches the first catalog entry whose Version is null or
                // empty. If versions repeat in the catalog, only the first match is applied.
                var migracion = System.Linq.Enumerable.FirstOrDefault(MigracionesPos.ObtenerCatalogo(), x => (x.Version ?? "") == (req.Version ?? ""));
                if (migracion == null)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Version de migracion no encontrada: " + req.Version });
                }
                // This call is not wrapped in try/catch, unlike the other admin endpoints. Any
                // exception it throws leaves this handler unhandled instead of becoming an
                // ErrorResponseDTO.
                return Results.Ok(MigracionesPos.AplicarMigracion(migracion));
            });

            // ============ VERSIONADO: GET /api/migraciones/compatibilidad ============
            // Comprueba si la BD es compatible con el codigo del servidor. Solo informa.
            app.MapGet("/api/migraciones/compatibilidad", () =>
            {
                // This is the only endpoint here with no "bdConfig" check. Any caller can read the
                // pending count, the database version and the message.
                var resultado = VersionPos.VerificarCompatibilidadBD();
                return Results.Ok(new CompatibilidadBdResponseDTO { Pendientes = resultado.Item1, VersionBD = resultado.Item2, Mensaje = resultado.Item3 });
            });

            // ============ LIMPIEZA INICIAL DE INVENTARIO: POST /api/admin/limpiar-residuos-inventario ============
            app.MapPost("/api/admin/limpiar-residuos-inventario", (LimpiarResiduosInventarioRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("bdConfig")) return SinPermisoBdConfig();
                try
                {
                    // The adjustments are recorded under the user of the current session.
                    var resumen = InventarioPos.LimpiarResiduosInsignificantes(req.Umbral, Sesion.UsuarioActualID);
                    return Results.Ok(new LimpiarResiduosInventarioResponseDTO { Ajustados = resumen.Item1, Omitidos = resumen.Item2 });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
        }
    }
#endif

    // ============ DTOs DE requests/responses ============

#if !SERVIDOR_VB // EstadoBdResponseDTO stands in the VB server
    /// <summary>Respuesta de GET /api/admin/estado-bd.</summary>
    public class EstadoBdResponseDTO
    {
        public string? Reporte { get; set; }
        public bool HayFaltantes { get; set; }
    }
#endif

#if !SERVIDOR_VB // ActualizarEstructuraResponseDTO stands in the VB server
    /// <summary>Respuesta de POST /api/admin/actualizar-estructura.</summary>
    public class ActualizarEstructuraResponseDTO
    {
        /// <summary>
        /// Either list may be null if the caller of ActualizarEstructura returns null.
        /// </summary>
        public List<string>? Aplicados { get; set; }
        public List<string>? Omitidos { get; set; }
    }
#endif

#if !SERVIDOR_VB // CrearBdRequestDTO stands in the VB server
    public class CrearBdRequestDTO
    {
        public string? NombreBD { get; set; }
    }
#endif

#if !SERVIDOR_VB // InicializarSistemaRequestDTO stands in the VB server
    public class InicializarSistemaRequestDTO
    {
        public string? ClaveMaestra { get; set; }
    }
#endif

#if !SERVIDOR_VB // CatalogoContableResponseDTO stands in the VB server
    /// <summary>Respuesta de POST /api/admin/catalogo-contable-basico.</summary>
    public class CatalogoContableResponseDTO
    {
        public string? Advertencia { get; set; }
    }
#endif

    /// <summary>Body de POST /api/admin/restaurar. El contenido del .sql viaja como texto, evitando subir un archivo.</summary>
    public class RestaurarBdRequestDTO
    {
        public string? ContenidoSql { get; set; }
        public string? NombreBDDestino { get; set; }
    }

#if !SERVIDOR_VB // RestaurarBdResponseDTO stands in the VB server
    /// <summary>Respuesta de POST /api/admin/restaurar.</summary>
    public class RestaurarBdResponseDTO
    {
        /// <summary>
        /// Ejecutados and Errores are counts of statements, and each statement falls into exactly
        /// one of them.
        /// </summary>
        public int Ejecutados { get; set; }
        public int Errores { get; set; }
    }
#endif

#if !SERVIDOR_VB // AplicarMigracionRequestDTO stands in the VB server
    /// <summary>Body de POST /api/migraciones/aplicar.</summary>
    public class AplicarMigracionRequestDTO
    {
        public string? Version { get; set; }
    }
#endif

#if !SERVIDOR_VB // CompatibilidadBdResponseDTO stands in the VB server
    /// <summary>Respuesta de GET /api/migraciones/compatibilidad.</summary>
    public class CompatibilidadBdResponseDTO
    {
        /// <summary>
        /// Pendientes counts the migrations not yet applied. Zero together with VersionBD describes
        /// a database that is up to date.
        /// </summary>
        public int Pendientes { get; set; }
        public string? VersionBD { get; set; }
        public string? Mensaje { get; set; }
    }
#endif

#if !SERVIDOR_VB // LimpiarResiduosInventarioRequestDTO stands in the VB server
    /// <summary>
    /// Body de POST /api/admin/limpiar-residuos-inventario.
    /// Umbral = valor absoluto maximo de diferencia a ajustar.
    /// </summary>
    public class LimpiarResiduosInventarioRequestDTO
    {
        /// <summary>
        /// If the body leaves Umbral out, it defaults to 0.
        /// </summary>
        public decimal Umbral { get; set; }
    }
#endif

#if !SERVIDOR_VB // LimpiarResiduosInventarioResponseDTO stands in the VB server
    /// <summary>Respuesta de POST /api/admin/limpiar-residuos-inventario.</summary>
    public class LimpiarResiduosInventarioResponseDTO
    {
        public int Ajustados { get; set; }
        public int Omitidos { get; set; }
    }
#endif

#if !SERVIDOR_VB // ArqueoCajaRequestDTO stands in the VB server
    /// <summary>Body de POST /api/tesoreria/arqueo-caja.</summary>
    public class ArqueoCajaRequestDTO
    {
        /// <summary>
        /// This identifies the cash session being counted, and EfectivoContado is the cash amount
        /// counted by hand.
        /// </summary>
        public long CajaSesionId { get; set; }
        public int UsuarioId { get; set; }
        public decimal EfectivoContado { get; set; }
        public string? Observaciones { get; set; }
        /// <summary>Conteo por denominacion.</summary>
        public List<DenominacionConteoDTO>? Denominaciones { get; set; }
        /// <summary>Ficha de acceso.</summary>
        public string? Ficha { get; set; }
    }
#endif

#if !SERVIDOR_VB // ArqueoTesoreriaRequestDTO stands in the VB server
    /// <summary>Body de POST /api/tesoreria/arqueo-tesoreria.</summary>
    public class ArqueoTesoreriaRequestDTO
    {
        /// <summary>
        /// This is the repository whose balance is counted, and SaldoContado is the counted amount.
        /// </summary>
        public int RepositorioId { get; set; }
        public int UsuarioId { get; set; }
        public decimal SaldoContado { get; set; }
        public string? Observaciones { get; set; }
        /// <summary>Conteo por denominacion.</summary>
        public List<DenominacionConteoDTO>? Denominaciones { get; set; }
        /// <summary>Ficha de acceso.</summary>
        public string? Ficha { get; set; }
    }
#endif
}
