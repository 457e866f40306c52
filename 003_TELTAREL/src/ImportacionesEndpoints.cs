/*
 * Exposes the import tools as minimal API endpoints for two sources, one grouped under a PgAdmin
 * origin and one under an Access origin. Every handler checks the session's permissions first and,
 * on failure, returns early with the same rejection result. Otherwise it passes the bound route,
 * query or body values straight to ImportacionesServerPos and wraps the return value in an HTTP
 * result. The PgAdmin group requires the "impRpPgAdmin" permission. The Access group accepts
 * either of the two Access permissions. The final route picks which of those checks to apply from
 * its origen argument.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.VisualBasic.CompilerServices;
using Npgsql;
using System.Collections.Generic;
using System.Linq;

namespace TELTAREL;

/// <summary>
/// Endpoints del modulo Herramientas de Importacion (2 sub-modulos):
///   - PgAdmin (Restaurant POS)
///   - Access (Velroro POS 2004)
/// </summary>
public static class ImportacionesEndpoints {

    /// <summary>
    /// Every permission failure in this class ends here, so callers receive a 400 BadRequest
    /// carrying an ErrorResponseDTO message rather than a 401 or 403 status.
    /// </summary>
    private static Microsoft.AspNetCore.Http.IResult SinPermisoImportaciones() => Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = "No tienes permiso para usar las herramientas de importacion." });

    /// <summary>
    /// Devuelve True si el usuario tiene cualquiera de los permisos de Herramientas de importacion
    /// (acceso principal o asistente). Sirve para los endpoints compartidos entre ambos.
    /// </summary>
    private static bool TienePermisoAccess() => Sesion.TienePermiso("impAccess") || Sesion.TienePermiso("impAsistenteAccess");

    /// <summary>
    /// Registers every route on the given application, so it must be called once while the app is
    /// being configured. Each lambda runs its permission check before touching
    /// ImportacionesServerPos, so a rejected request causes no service call.
    /// </summary>
    public static void Mapear(WebApplication app) {

        #region ====================== PgAdmin (Restaurant POS) ======================

        // ---------- Conexion origen ----------

        app.MapGet("/api/importaciones/pgadmin/conexion/{codigo}", (string codigo) => {
            // The permission check comes first, so an unauthorized caller never reaches the stored
            // connection data for the code.
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerConexionImportacion(codigo));
        });

        // The DTO is bound from the JSON body, and success returns an empty 200 with no payload.
        app.MapPost("/api/importaciones/pgadmin/conexion/guardar", (ImportacionesServerPos.ConexionImportacionDTO dto) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            ImportacionesServerPos.GuardarConexion(dto);
            return Microsoft.AspNetCore.Http.Results.Ok();
        });

        // The DTO in the body is passed as is, so a connection can be tested without being saved
        // first.
        app.MapPost("/api/importaciones/pgadmin/probar-conexion", (ImportacionesServerPos.ConexionImportacionDTO dto) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ProbarConexionPostgres(dto));
        });

        // ---------- Catalogo de rutinas PgAdmin ----------

        app.MapGet("/api/importaciones/pgadmin/rutinas", () => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerRutinasRpPgAdmin());
        });

        // The same list instance received from the body is returned after the call, so any changes
        // ActualizarConteosOrigenPgAdmin makes to its elements reach the client.
        app.MapPost("/api/importaciones/pgadmin/actualizar-conteos", (List<ImportacionesServerPos.RutinaImportacionDTO> rutinas) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            ImportacionesServerPos.ActualizarConteosOrigenPgAdmin(rutinas);
            return Microsoft.AspNetCore.Http.Results.Ok(rutinas);
        });

        // empresaId is not in the route template, so it binds from the query string, and a missing
        // or non-numeric value fails binding. The service returns an origin and a destination
        // result, and each is converted with DataTableJson.AJson into the response DTO.
        app.MapGet("/api/importaciones/pgadmin/preview-completo/{codigo}", (string codigo, int empresaId) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            var (origen, destino) = ImportacionesServerPos.ObtenerPreviewCompletoPgAdmin(codigo, empresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(new PreviewCompletoPgAdminResponseDTO {
                Origen = DataTableJson.AJson(origen),
                Destino = DataTableJson.AJson(destino)
            });
        });

        app.MapGet("/api/importaciones/pgadmin/rutinas-aplicadas/{empresaId}", (int empresaId) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerRutinasPgAdminAplicadas(empresaId));
        });

        // The call order matters: the company's applied routines are fetched first, then handed
        // with the code to the dependency check, so the answer reflects what is already applied
        // for that company.
        app.MapGet("/api/importaciones/pgadmin/dependencias-faltantes/{codigo}", (string codigo, int empresaId) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            var aplicadas = ImportacionesServerPos.ObtenerRutinasPgAdminAplicadas(empresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerDependenciasFaltantesPgAdmin(codigo, aplicadas));
        });

        // Code and company id come from the JSON body, not the route, and the service result is
        // returned unchanged.
        app.MapPost("/api/importaciones/pgadmin/ejecutar-rutina", (EjecutarRutinaPgAdminRequestDTO req) => {
            if (!Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            var res = ImportacionesServerPos.EjecutarRutina(req.Codigo, req.EmpresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(res);
        });

        #endregion

        #region ====================== Access (Velroro POS 2004) ======================

        // The Access endpoints use TienePermisoAccess, so either the main Access permission or the
        // assistant permission is enough. The SQL text, log name, code and company id are
        // forwarded in that order.
        app.MapPost("/api/importaciones/access/aplicar-sql", (AplicarSqlImportacionRequestDTO req) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            var res = ImportacionesServerPos.AplicarSqlImportacion(req.SqlTexto, req.ProcesoLog, req.Codigo, req.EmpresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(res);
        });

        app.MapGet("/api/importaciones/access/rutinas-aplicadas/{empresaId}", (int empresaId) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerRutinasAccessAplicadas(empresaId));
        });

        // On this POST the plain int parameter has no route slot, so empresaId binds from the
        // query string rather than from a body.
        app.MapPost("/api/importaciones/access/procesar-saldos-iniciales", (int empresaId) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            var res = ImportacionesServerPos.ProcesarSaldosInicialesAbaAccess(empresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(res);
        });

        // ---------- Almacenes (repuestos Access) ----------

        app.MapGet("/api/importaciones/almacenes-empresa/{empresaId}", (int empresaId) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerAlmacenesEmpresa(empresaId));
        });

        app.MapPost("/api/importaciones/almacenes/merge", (AplicarAlmacenesMergeRequestDTO req) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            // Each incoming row is projected to a (Codigo, Nombre) tuple, because that is the form
            // AplicarAlmacenesConMerge takes. For example, {Codigo "A1", Nombre "Central"} becomes
            // ("A1", "Central").
            var filas = req.Filas.Select(f => (f.Codigo, f.Nombre)).ToList();
            var res = ImportacionesServerPos.AplicarAlmacenesConMerge(req.AlmacenExistenteId, req.SucursalId, filas, req.CodigoPrincipal, req.EmpresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(res);
        });

        // ---------- Listas de precio (repuestos Access) ----------

        app.MapGet("/api/importaciones/listas-precio-empresa/{empresaId}", (int empresaId) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            return Microsoft.AspNetCore.Http.Results.Ok(ImportacionesServerPos.ObtenerListasPrecioEmpresa(empresaId));
        });

        app.MapPost("/api/importaciones/listas-precio/fusionar", (FusionarListaPrecioRequestDTO req) => {
            if (!TienePermisoAccess()) return SinPermisoImportaciones();
            // The argument order is fixed: the orphan list id comes first and the official one
            // second.
            var res = ImportacionesServerPos.FusionarListaPrecio(req.IdHuerfana, req.IdOficial, req.EmpresaId);
            return Microsoft.AspNetCore.Http.Results.Ok(res);
        });

        // ---------- Conteo de filas destino ----------

        app.MapGet("/api/importaciones/contar-filas-destino", (string origen, string codigo, int? empresaId) => {
            // Verificacion compartida por los dos modulos (PgAdmin y Access), cada uno exige su permiso.
            if (Operators.CompareString(origen, "ACCESS", false) == 0 && !TienePermisoAccess()) return SinPermisoImportaciones();
            // CompareString with textCompare false is a binary comparison, so only the exact text
            // "ACCESS" or "RP_PGADMIN" selects the matching permission check.
            if (Operators.CompareString(origen, "RP_PGADMIN", false) == 0 && !Sesion.TienePermiso("impRpPgAdmin")) return SinPermisoImportaciones();
            // empresaId is a nullable int, so the query parameter may be omitted, and null is then
            // passed on to ContarFilasDestino.
            var n = ImportacionesServerPos.ContarFilasDestino(origen, codigo, empresaId);
            // A null count becomes a 404. Otherwise the count is sent in the Id field, so a count
            // of 42 returns { Id: 42 }.
            if (n is null) return Microsoft.AspNetCore.Http.Results.NotFound();
            return Microsoft.AspNetCore.Http.Results.Ok(new IdResponseDTO { Id = n.Value });
        });

        #endregion

    }
}

#region DTOs locales

/// <summary>
/// Response of the full-preview route, holding the origin and destination results already converted
/// by DataTableJson.AJson.
/// </summary>
public class PreviewCompletoPgAdminResponseDTO {

    private DataTableJsonDTO _Origen;
    public DataTableJsonDTO Origen {
        get { return _Origen; }
        set { _Origen = value; }
    }

    private DataTableJsonDTO _Destino;
    public DataTableJsonDTO Destino {
        get { return _Destino; }
        set { _Destino = value; }
    }

}

/// <summary>
/// JSON body of the execute-routine route. Both values are passed directly to EjecutarRutina.
/// </summary>
public class EjecutarRutinaPgAdminRequestDTO {

    private string _Codigo;
    public string Codigo {
        get { return _Codigo; }
        set { _Codigo = value; }
    }

    private int _EmpresaId;
    public int EmpresaId {
        get { return _EmpresaId; }
        set { _EmpresaId = value; }
    }

}

/// <summary>
/// JSON body of the apply-SQL route. All four values are forwarded unchanged to
/// AplicarSqlImportacion.
/// </summary>
public class AplicarSqlImportacionRequestDTO {

    private string _SqlTexto;
    public string SqlTexto {
        get { return _SqlTexto; }
        set { _SqlTexto = value; }
    }

    private string _ProcesoLog;
    public string ProcesoLog {
        get { return _ProcesoLog; }
        set { _ProcesoLog = value; }
    }

    private string _Codigo;
    public string Codigo {
        get { return _Codigo; }
        set { _Codigo = value; }
    }

    private int _EmpresaId;
    public int EmpresaId {
        get { return _EmpresaId; }
        set { _EmpresaId = value; }
    }

}

/// <summary>
/// JSON body of the warehouse merge route. The scalar ids and the code are forwarded as they are,
/// and Filas is converted to tuples first.
/// </summary>
public class AplicarAlmacenesMergeRequestDTO {

    private int _AlmacenExistenteId;
    public int AlmacenExistenteId {
        get { return _AlmacenExistenteId; }
        set { _AlmacenExistenteId = value; }
    }

    private int _SucursalId;
    public int SucursalId {
        get { return _SucursalId; }
        set { _SucursalId = value; }
    }

    /// <summary>
    /// These rows are the only part of the request the handler reshapes before the merge call.
    /// </summary>
    private List<LineaAlmacenMergeDTO> _Filas;
    public List<LineaAlmacenMergeDTO> Filas {
        get { return _Filas; }
        set { _Filas = value; }
    }

    /// <summary>
    /// Sent to AplicarAlmacenesConMerge as its fourth argument, between the row list and the
    /// company id.
    /// </summary>
    private string _CodigoPrincipal;
    public string CodigoPrincipal {
        get { return _CodigoPrincipal; }
        set { _CodigoPrincipal = value; }
    }

    private int _EmpresaId;
    public int EmpresaId {
        get { return _EmpresaId; }
        set { _EmpresaId = value; }
    }

}

/// <summary>
/// One warehouse row of the merge request. Only Codigo and Nombre are read, in that order, when the
/// handler builds its tuples.
/// </summary>
public class LineaAlmacenMergeDTO {

    private string _Codigo;
    public string Codigo {
        get { return _Codigo; }
        set { _Codigo = value; }
    }

    private string _Nombre;
    public string Nombre {
        get { return _Nombre; }
        set { _Nombre = value; }
    }

}

#endregion
