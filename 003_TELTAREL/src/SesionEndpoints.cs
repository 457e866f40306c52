/*
 * Registers, on a minimal-API app, the HTTP endpoints for signing in, supervisor authorization,
 * licensing and module switches, health checks, server updates and several read-only system
 * settings. Login and supervisor authorization both look up an active user by a case-insensitive
 * name and verify the typed password against the stored hash. After a successful check, they
 * rehash the password through MigrarHashSiHaceFalta when the stored format needs it. Login also
 * assigns Sesion.Actual, loads permissions, writes an audit entry and returns a token built from
 * the same context. Permission-gated endpoints either check "sisModulos" on a short-lived
 * connection before calling LicenciaPos, or return whatever PermisosApi.Denegado hands back.
 */
using System;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Npgsql;
using TELTAREL;
using TELTAREL.ImportadorChecador;

namespace TELTAREL
{
    /// <summary>
    /// Holds only the route registration and the shared hash-migration helper; it keeps no state of
    /// its own.
    /// </summary>
    public static class SesionEndpoints
    {
        /// <summary>
        /// Call this once at startup, before the app runs, because each call maps every route
        /// again.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // -------------------- LOGIN --------------------
            app.MapPost("/api/sesion/login", (LoginRequestDTO req) =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();

                    // These stay at their defaults until every check below passes. passHash is
                    // kept outside the reader so the rehash step can use it after the reader is
                    // disposed.
                    int id = 0;
                    string nombre = "";
                    string login = "";
                    string passHash = null;

                    // vigencia efectiva = más grande entre contadores temporales
                    string sql = @"SELECT u.id, u.nombre, u.usuario, u.password_hash,
COALESCE((SELECT MAX(c.vigencia_hasta) FROM inv_contadores c WHERE c.usuario_id=u.id AND c.es_temporal=true AND c.activo=true), '9999-12-31') vence
FROM sis_usuarios u WHERE u.usuario=@u::citext AND u.activo=true";

                    // The SELECT also works out "vence", the latest vigencia_hasta among the
                    // user's active temporary counters. For counters ending 10 and 20 days from
                    // now, 20 is used. A user with no such counter gets 9999-12-31, which in
                    // effect means no expiry.
                    using (var cmd = new NpgsqlCommand(sql, cn))
                    {
                        // A null user name becomes an empty string, and spaces are trimmed. The
                        // citext cast makes the match case-insensitive, so " Ana " finds "ana".
                        cmd.Parameters.AddWithValue("@u", (req.Usuario ?? "").Trim());
                        using (var rd = cmd.ExecuteReader())
                        {
                            // An unknown or inactive user gets the same bare 401 as a wrong
                            // password or expired validity, so the response does not reveal which
                            // check failed.
                            if (!rd.Read()) return Results.Unauthorized();
                            passHash = CompatibilidadPg.GetString(rd, "password_hash");
                            if (!PasswordPos.Verificar(req.Password, passHash)) return Results.Unauthorized();
                            // Only the date parts are compared, so a validity ending today still
                            // logs in and one that ended yesterday does not.
                            if (CompatibilidadPg.GetDateTime(rd, "vence").Date < DateTime.Today) return Results.Unauthorized(); // vigencia vencida
                            id = CompatibilidadPg.GetInt32(rd, "id");
                            nombre = CompatibilidadPg.GetString(rd, "nombre");
                            login = CompatibilidadPg.GetString(rd, "usuario");
                        }
                    }

                    // Migracion transparente: si la cuenta todavia tenia hash viejo, se
                    // actualiza sola con la contrasena correcta ya tecleada.
                    MigrarHashSiHaceFalta(cn, id, req.Password, passHash);

                    // The reader is already disposed here, which lets the rehash above run its
                    // UPDATE on the same connection; Npgsql allows only one open reader per
                    // connection.
                    var ctx = new ContextoSesion { UsuarioActualID = id, NombreUsuarioActual = nombre, LoginActual = login };
                    // The order matters: the context is assigned first, permissions are then
                    // loaded on the still-open connection, and the audit entry is written last.
                    Sesion.Actual = ctx;
                    Sesion.CargarPermisos(cn);
                    Bitacora.RegistrarBitacora("LOGIN", "usuarios", id, "Inicio de sesion");

                    // The token and the response share the same ctx instance, including whatever
                    // CargarPermisos put on the session.
                    string token = SesionStore.CrearToken(ctx);
                    return Results.Ok(new LoginResponseDTO { Token = token, Contexto = ctx });
                }
            }).RequireRateLimiting("auth");

            // -------------------- DECIMALES --------------------
            app.MapGet("/api/sistema/decimales", () => Results.Ok(new DecimalesConfigDTO
            {
                DecimalesGeneral = FormatoPos.DecimalesGeneral,
                DecimalesFiscal = FormatoPos.DecimalesFiscal
            }));

            // -------------------- APARIENCIA POR DEFECTO DE LAS BUSQUEDAS --------------------
            app.MapGet("/api/sistema/preferencias-busqueda", () =>
            {
                // A missing configuration is treated as "search only items with balance" by
                // default.
                EmpresaConfiguracionDTO cfg = EmpresaConfigPos.ObtenerConfiguracion();
                return Results.Ok(new PreferenciasBusquedaDTO
                {
                    SoloConSaldoPorDefecto = cfg == null || cfg.BuscarSoloConSaldo
                });
            });

            // -------------------- MARGEN EN LA CAPTURA: PRECIO / COSTO --------------------
            // Modo configurado en la empresa; sin configuracion se usa VENTA.
            app.MapGet("/api/sistema/margen-modo", () =>
            {
                // A configuration that exists but has a null MargenModo is passed through as null
                // rather than replaced with VENTA.
                EmpresaConfiguracionDTO cfg = EmpresaConfigPos.ObtenerConfiguracion();
                return Results.Ok(new MargenModoDTO
                {
                    Modo = cfg == null ? "VENTA" : cfg.MargenModo
                });
            });

            // -------------------- DATOS PARA LA VENTANA "ACERCA DE" --------------------
            app.MapGet("/api/sistema/about", () =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();
                    // Only the row with id=1 is read; any other configuration rows are ignored.
                    using (var cmd = new NpgsqlCommand(
                        "SELECT nombre,version_licencia,estado_licencia FROM sis_empresa_configuracion WHERE id=1", cn))
                    using (var rd = cmd.ExecuteReader())
                    {
                        // With no configuration row, fixed placeholder values are returned instead
                        // of an error.
                        if (!rd.Read())
                            return Results.Ok(new AboutInfoDTO
                            {
                                Nombre = "Mi empresa", VersionLicencia = "ESCRITORIO", EstadoLicencia = "EVALUACION"
                            });
                        // The ordinals follow the SELECT list, so reordering the columns there
                        // changes which field gets which value.
                        return Results.Ok(new AboutInfoDTO
                        {
                            Nombre = rd.GetString(0),
                            VersionLicencia = rd.GetString(1),
                            EstadoLicencia = rd.GetString(2)
                        });
                    }
                }
            });

            // -------------------- LICENCIA Y MÓDULOS --------------------
            app.MapGet("/api/sistema/licencia", () => Results.Ok(EmpresaConfigPos.ObtenerEstadoLicencia()));

            // Texto de solicitud de licencia.
            app.MapGet("/api/sistema/licencia/solicitud", () => Results.Ok(new SolicitudLicenciaDTO
            {
                Texto = LicenciaPos.CrearSolicitud()
            }));

            // Importa una licencia; requiere el permiso sisModulos.
            app.MapPost("/api/sistema/licencia/importar", (ImportarLicenciaRequestDTO req) =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();
                    // The permission check uses its own connection, which is closed before the
                    // import runs. A refusal comes back as a 403 with the same DTO shape a
                    // successful import uses.
                    if (!Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos"))
                        return Results.Json(new ImportacionLicenciaDTO
                        {
                            Exito = false, Mensaje = "No tiene permiso para cambiar la licencia."
                        }, statusCode: 403);
                }
                // The import result is always sent with 200, so the client must read its own
                // success flag.
                return Results.Ok(LicenciaPos.ImportarLicencia(req.Contenido));
            });

            app.MapGet("/api/sistema/modulos", () => Results.Ok(LicenciaPos.ObtenerModulos()));

            // Same permission gate as the import. Here, an exception from OtorgarDemo is also
            // turned into a 200 with Exito=false and the exception message.
            app.MapPost("/api/sistema/licencia/demo", (OtorgarDemoRequestDTO req) =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();
                    if (!Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos"))
                        return Results.Json(new ResultadoSimpleDTO
                        {
                            Exito = false, Mensaje = "No tiene permiso para activar la prueba."
                        }, statusCode: 403);
                }

                try
                {
                    return Results.Ok(LicenciaPos.OtorgarDemo(req.Modulos, req.Dias));
                }
                catch (Exception ex)
                {
                    return Results.Ok(new ResultadoSimpleDTO { Exito = false, Mensaje = ex.Message });
                }
            });

            // INTERRUPTOR DE PAQUETE: prende/apaga todos los modulos de un paquete de una sola vez
            app.MapPost("/api/sistema/paquetes/interruptor", (InterruptorModuloRequestDTO req) =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();
                    if (!Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos"))
                        return Results.Json(new ResultadoSimpleDTO
                        {
                            Exito = false, Mensaje = "No tiene permiso para cambiar los modulos."
                        }, statusCode: 403);
                }
                // Item1 carries success and Item2 the message to show; both are copied into the
                // response unchanged.
                var cambio = LicenciaPos.CambiarInterruptorPaquete(req.Codigo, req.Encendido);
                return Results.Ok(new ResultadoSimpleDTO { Exito = cambio.Item1, Mensaje = cambio.Item2 });
            });

            // Same gate and response shape as the package switch, but it acts on a single module
            // code.
            app.MapPost("/api/sistema/modulos/interruptor", (InterruptorModuloRequestDTO req) =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();
                    if (!Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos"))
                        return Results.Json(new ResultadoSimpleDTO
                        {
                            Exito = false, Mensaje = "No tiene permiso para cambiar los modulos."
                        }, statusCode: 403);
                }
                var cambio = LicenciaPos.CambiarInterruptor(req.Codigo, req.Encendido);
                return Results.Ok(new ResultadoSimpleDTO { Exito = cambio.Item1, Mensaje = cambio.Item2 });
            });

            // -------------------- SALUD (monitoreo) --------------------
            app.MapGet("/api/sistema/salud", () =>
            {
                // Any failure while opening the connection or running SELECT 1 leaves bdOk false.
                // The endpoint itself still answers 200, so monitors must read BdAlcanzable.
                bool bdOk = false;
                try
                {
                    using (var cn = Conexion.ObtenerConexion())
                    {
                        cn.Open();
                        using (var cmd = new NpgsqlCommand("SELECT 1", cn)) cmd.ExecuteScalar();
                    }
                    bdOk = true;
                }
                catch { bdOk = false; }

                // The version literal here also appears in the update endpoints and the audit
                // text, so all of them have to change together.
                return Results.Ok(new SaludDTO
                {
                    Estado = "activo",
                    Version = "3.194",
                    BdAlcanzable = bdOk,
                    BaseDatos = Conexion.BaseDatos,
                    HostBd = Conexion.Server
                });
            });

            // -------------------- AUTORIZAR SUPERVISOR --------------------
            app.MapPost("/api/sesion/autorizar-supervisor", (AutorizarSupervisorRequestDTO req) =>
            {
                using (var cn = Conexion.ObtenerConexion())
                {
                    cn.Open();
                    string passHash = null;

                    // Permission resolution is done in SQL. The user's own puede_abrir row wins
                    // over the profile's, and false is used when neither exists. A profile that
                    // allows it with a user row set to false is refused, because COALESCE takes
                    // that non-null false.
                    using (var cmd = new NpgsqlCommand(
                        @"SELECT u.id, u.nombre, u.password_hash FROM sis_usuarios u
WHERE u.usuario = @u::citext AND u.activo = true
AND COALESCE(
      (SELECT p.puede_abrir FROM sis_permisos p
         INNER JOIN sis_formularios f ON f.id = p.formulario_id
        WHERE p.usuario_id = u.id AND f.nombre_formulario = 'autorizaSupervisor'),
      (SELECT pp.puede_abrir FROM sis_perfil_permisos pp
         INNER JOIN sis_formularios f ON f.id = pp.formulario_id
        WHERE pp.perfil_id = u.perfil_id AND f.nombre_formulario = 'autorizaSupervisor'),
      false) = true", cn))
                    {
                        // Name normalization and the case-insensitive match work the same way as
                        // in login.
                        cmd.Parameters.AddWithValue("@u", (req.Usuario ?? "").Trim());
                        using (var rd = cmd.ExecuteReader())
                        {
                            // All three failures (no user, no permission, wrong password) return
                            // the same 400 message.
                            if (!rd.Read())
                                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Usuario, contrasena o permiso de autorizacion incorrectos." });
                            passHash = CompatibilidadPg.GetString(rd, "password_hash");
                            if (!PasswordPos.Verificar(req.Password, passHash))
                                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Usuario, contrasena o permiso de autorizacion incorrectos." });
                            // Ordinals 0 and 1 are id and nombre from the SELECT.
                            int supId = rd.GetInt32(0);
                            var resultado = new SupervisorAutorizadoDTO { UsuarioId = supId, UsuarioNombre = rd.GetString(1) };
                            // The reader is closed before the UPDATE in the rehash step and the
                            // ficha emission, because both reuse this connection. The ficha
                            // records the current session user as requester, the supervisor as
                            // authorizer, "PASSWORD" as the method, and the operation and entity
                            // from the request.
                            rd.Close();

                            // Migracion de hash viejo igual que en el login.
                            MigrarHashSiHaceFalta(cn, supId, req.Password, passHash);

                            // Emite la ficha de autorizacion: quien la pidio, quien autorizo y sobre que entidad.
                            resultado.Ficha = FichasAutorizacionPos.Emitir(
                                Sesion.UsuarioActualID, supId, "PASSWORD",
                                req.Operacion, req.Entidad, TELTAREL.JsonTextoFlexible.ATexto(req.EntidadId));

                            // Because the rehash helper swallows its own errors, a failed
                            // migration still lets the ficha be issued and returned.
                            return Results.Ok(resultado);
                        }
                    }
                }
            }).RequireRateLimiting("auth");

            // -------------------- EMPRESA ACTIVA + ACCESO POR ALMACEN --------------------
            // Empresa activa de la sesion; como minimo 1.
            app.MapGet("/api/sistema/empresa-activa", () =>
                Results.Ok(new EmpresaActivaDTO { EmpresaId = Math.Max(1, Sesion.EmpresaActivaId) }));

            // Comprueba si hay una versión más nueva publicada para este servidor.
            // Requiere el permiso sisModulos.
            app.MapGet("/api/sistema/actualizacion", () =>
            {
                // Denegado returns the refusal result to send, or null to continue.
                var denegado = PermisosApi.Denegado("sisModulos");
                if (denegado != null) return denegado;
                try
                {
                    // A null result means nothing is published for this server, which is reported
                    // as 200 with Hay=false rather than as an error.
                    ActualizacionPos.InfoActualizacion info = ActualizacionServidorPos.Consultar();
                    if (info == null)
                        return Results.Ok(new ActualizacionServidorDTO {
                            Producto = ActualizacionServidorPos.Producto, VersionInstalada = "3.194",
                            Hay = false, Mensaje = "No hay ninguna version publicada para este servidor."
                        });
                    // HayVersionNueva is evaluated twice, once for Hay and once for the message;
                    // both use the same info.
                    return Results.Ok(new ActualizacionServidorDTO {
                        Producto = info.Producto, VersionInstalada = "3.194",
                        VersionPublicada = info.Version, Titulo = info.Titulo, Notas = info.Notas,
                        Tamano = info.TamanoLegible, PublicadaEn = info.PublicadaEn,
                        Hay = ActualizacionServidorPos.HayVersionNueva(info),
                        Mensaje = ActualizacionServidorPos.HayVersionNueva(info)
                            ? "Hay una version nueva publicada." : "Este servidor ya esta al dia."
                    });
                }
                catch (Exception ex)
                {
                    // Any failure in the query is reported as 400 with the exception text after a
                    // fixed prefix.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No se pudo comprobar: " + ex.Message });
                }
            });

            // Descarga la version nueva, la registra en bitacora y la instala; el servidor se reinicia.
            app.MapPost("/api/sistema/actualizacion/instalar", () =>
            {
                var denegado = PermisosApi.Denegado("sisModulos");
                if (denegado != null) return denegado;
                try
                {
                    // Availability is checked again here instead of trusting the client, so a
                    // repeated or stale request cannot install the same or an older version.
                    ActualizacionPos.InfoActualizacion info = ActualizacionServidorPos.Consultar();
                    if (info == null || !ActualizacionServidorPos.HayVersionNueva(info))
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = "No hay ninguna version mas nueva que instalar." });
                    // The audit entry is written after the download succeeds but before Instalar,
                    // which the route's comment says restarts the server.
                    string zip = ActualizacionServidorPos.Descargar(info, null);
                    Bitacora.RegistrarBitacora("ACTUALIZAR_SERVIDOR", "sistema", 0,
                        "De 3.194 a " + info.Version);
                    ActualizacionServidorPos.Instalar(zip);
                    return Results.Ok(new ResultadoSimpleDTO {
                        Exito = true,
                        Mensaje = "Instalando la version " + info.Version
                            + ". El servidor se va a reiniciar; vuelve a entrar en un minuto."
                    });
                }
                catch (Exception ex)
                {
                    // Download or install errors return only the exception message.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Reading the configuration needs no permission; a missing configuration gives 404.
            app.MapGet("/api/sistema/empresa-configuracion", () =>
            {
                EmpresaConfiguracionDTO c = EmpresaConfigPos.ObtenerConfiguracion();
                return c == null ? Results.NotFound() : Results.Ok(c);
            });
            app.MapPost("/api/sistema/empresa-configuracion/guardar", (EmpresaConfiguracionDTO req) =>
            {
                // Saving needs "configuracionEmpresa" and always answers 200 with no body once
                // allowed.
                var denegado = PermisosApi.Denegado("configuracionEmpresa");
                if (denegado != null) return denegado;
                EmpresaConfigPos.GuardarConfiguracion(req);
                return Results.Ok();
            });

            // usuarioId and almacenId are bound from the query string; the result is wrapped in an
            // anonymous object with the single property "acceso".
            app.MapGet("/api/sesion/usuario-tiene-acceso-almacen",
                (int usuarioId, int almacenId) => Results.Ok(new { acceso = Sesion.UsuarioTieneAccesoAlmacen(usuarioId, almacenId) }));

            // Indica si la empresa permite vender sin existencia.
            app.MapGet("/api/sistema/permite-vender-sin-existencia",
                (int empresaId) => Results.Ok(new { permite = SistemaBootstrap.PermiteVenderSinExistencia(empresaId) }));

            // empresaId comes from the query string, and the limit is returned under the property
            // "limite".
            app.MapGet("/api/sistema/limite-diferencia-caja",
                (int empresaId) => Results.Ok(new { limite = SistemaBootstrap.ObtenerLimiteDiferenciaCaja(empresaId) }));
        }

        /// <summary>
        /// Used by both login and supervisor authorization after a password has been verified. It
        /// rewrites the stored hash from the plaintext only when PasswordPos reports that the
        /// stored format needs a rehash.
        /// </summary>
        private static void MigrarHashSiHaceFalta(NpgsqlConnection cn, int usuarioId, string password, string hashGuardado)
        {
            // Hashes that are already current skip the UPDATE entirely.
            if (!PasswordPos.NecesitaRehash(hashGuardado)) return;
            try
            {
                using (var upd = new NpgsqlCommand("UPDATE sis_usuarios SET password_hash=@p WHERE id=@id", cn))
                {
                    // The new hash is built from the password that was just checked against the
                    // old one, so the account keeps the same password.
                    upd.Parameters.AddWithValue("@p", PasswordPos.Hashear(password));
                    upd.Parameters.AddWithValue("@id", usuarioId);
                    upd.ExecuteNonQuery();
                }
            }
            catch { } // si no se puede migrar ahora, se descarta; el login de hoy ya fue válido.
        }
    }
}
