/*
 * Registers the HTTP routes of the human-resources area on an ASP.NET Core WebApplication. Mapear
 * maps the incidence-type routes itself, then calls MapearExpediente, MapearMinutas, MapearTurnos
 * and MapearJornadas in that order. Every handler is an anonymous delegate that first asks
 * PermisosApi.Denegado about the permission names it lists, and returns that result unchanged when
 * it is not null. After that it calls one static *Pos class and wraps the outcome. Reads fill
 * missing query values with defaults, while writes take a JSON body and several also pass the
 * session user from Sesion. Every write, and a few reads, turn any exception into a 400 with
 * ErrorResponseDTO carrying the exception message; date strings from the query go through
 * FechaOpcional.
 */
using System;
using System.Globalization;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    /// <summary>
    /// Los puntos de acceso del area de Recursos Humanos (RH): tipos de incidencia, turnos, jornadas,
    /// expediente del empleado, minutas, vacaciones, creditos, historial laboral y autorizaciones.
    /// GET para leer, POST para escribir; las consultas salen con DataTableJson.AJson, las altas con
    /// IdResponseDTO y los errores con ErrorResponseDTO. Cada punto revisa antes sus permisos.
    /// </summary>
    public static class RhEndpoints
    {
        /// <summary>
        /// Entry point for the whole area, meant to be called on the built WebApplication before it
        /// starts serving. Registration order does not decide which handler wins a request, because
        /// endpoint routing picks by template precedence. Each delegate's parameter names are the
        /// names the client must use in the query string or route, so renaming a parameter changes
        /// the public contract of that route.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // --------------------------- tipos de incidencia ---------------------------

            app.MapGet("/api/rh/incidencia-tipos", new Func<string, bool?, IResult>(delegate (string filtro, bool? soloActivos)
            {
                // Denegado hands back null when the request may go on; any other value is already
                // a complete response and is returned as it is. The check sits outside the try
                // block, so a denial is never rewritten as a 400 by the catch below.
                IResult incidencia = PermisosApi.Denegado("rhTiposIncidencia");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // The query keys are literally filtro and soloActivos. A null filtro is passed
                    // on as an empty string. A missing soloActivos becomes false here, whereas the
                    // turnos and documento-tipos reads default the same flag to true.
                    IResult result = Results.Ok(RhIncidenciaTiposPos.Listar(filtro ?? "", soloActivos.GetValueOrDefault(false)));
                    return result;
                }
                catch (Exception ex)
                {
                    // Only ex.Message reaches the client, inside ErrorResponseDTO.Mensaje, always
                    // with status 400 whatever the exception type was. The exception type and
                    // stack trace are not sent back.
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // The DTO is read from the JSON request body. The int returned by
            // RhIncidenciaTiposPos.Guardar is sent back as IdResponseDTO.Id.
            app.MapPost("/api/rh/incidencia-tipos", new Func<RhIncidenciaTipoDTO, IResult>(delegate (RhIncidenciaTipoDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhTiposIncidencia");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhIncidenciaTiposPos.Guardar(dto)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // id comes from the route. activo does not appear in the template, so it is read from
            // the query string. Because it is a non-nullable bool, a request without a parseable
            // activo value is rejected during binding, before this delegate runs.
            app.MapPost("/api/rh/incidencia-tipos/{id}/activo", new Func<int, bool, IResult>(delegate (int id, bool activo)
            {
                IResult incidencia = PermisosApi.Denegado("rhTiposIncidencia");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhIncidenciaTiposPos.CambiarActivo(id, activo);
                    // Results.Ok() with no argument answers 200 with an empty body. The client
                    // only learns that CambiarActivo did not throw.
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Despues de los tipos de incidencia: el expediente, las minutas (con vacaciones, creditos,
            // historial laboral y autorizaciones), los turnos y las jornadas.
            MapearExpediente(app);
            // The minutas helper also registers vacaciones, creditos, historial laboral and
            // autorizaciones, so those routes exist only if this call stays.
            MapearMinutas(app);
            MapearTurnos(app);
            MapearJornadas(app);
        }

        /// <summary>
        /// Los turnos (el horario planeado por dia), sus dias, los empleados con su turno y las
        /// asignaciones de turno de cada empleado.
        /// </summary>
        private static void MapearTurnos(WebApplication app)
        {
            // Los turnos

            app.MapGet("/api/rh/turnos", new Func<bool?, IResult>(delegate (bool? soloActivos)
            {
                // The list of turnos accepts two permission names, so it is reachable from the
                // jornadas side as well. The writes below name only rhTurnos. How several names
                // combine is decided inside Denegado.
                IResult incidencia = PermisosApi.Denegado("rhTurnos", "rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // Unlike the write routes, this read has no try/catch. An exception from
                // ObtenerTurnos or AJson leaves the handler and is handled by the ASP.NET Core
                // pipeline instead of becoming an ErrorResponseDTO. A missing soloActivos is
                // treated as true.
                return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerTurnos(soloActivos.GetValueOrDefault(true))));
            }));
            // The body is bound as RhTurnoDTO, and the int from GuardarTurno becomes
            // IdResponseDTO.Id. Only rhTurnos is checked, even though reading turnos also admits
            // rhJornadas.
            app.MapPost("/api/rh/turnos", new Func<RhTurnoDTO, IResult>(delegate (RhTurnoDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhTurnos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhTurnosPos.GuardarTurno(dto)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // Same shape as the incidence-type toggle: id from the route, a required bool activo
            // from the query string, and an empty 200 when CambiarActivoTurno returns.
            app.MapPost("/api/rh/turnos/{id}/activo", new Func<int, bool, IResult>(delegate (int id, bool activo)
            {
                IResult incidencia = PermisosApi.Denegado("rhTurnos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhTurnosPos.CambiarActivoTurno(id, activo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Los dias del turno (un dia a la vez)

            app.MapGet("/api/rh/turnos/{turnoId}/dias", new Func<int, IResult>(delegate (int turnoId)
            {
                // The day detail uses the same two permission names as the turno list, so any
                // caller who can see the list can also open its days.
                IResult incidencia = PermisosApi.Denegado("rhTurnos", "rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerDetalleTurno(turnoId)));
            }));
            // Each call saves a single day from the body and returns nothing to the client. Saving
            // a full week takes one request per day. The literal segment dia does not clash with
            // /turnos/{id}/activo, since the segment counts differ.
            app.MapPost("/api/rh/turnos/dia", new Func<RhTurnoDiaDTO, IResult>(delegate (RhTurnoDiaDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhTurnos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhTurnosPos.GuardarDia(dto);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Los empleados con su turno

            app.MapGet("/api/rh/turnos/empleados", new Func<int?, IResult>(delegate (int? sucursalId)
            {
                // The literal route /turnos/empleados takes precedence over any parameter segment
                // at that position. It is readable under the same two permission names as the
                // turno list.
                IResult incidencia = PermisosApi.Denegado("rhTurnos", "rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // A missing sucursalId reaches ObtenerEmpleadosConTurno as 0. What 0 selects is
                // decided there, not here.
                return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerEmpleadosConTurno(sucursalId.GetValueOrDefault(0))));
            }));

            // Las asignaciones de turno del empleado (con su fecha desde)

            app.MapGet("/api/rh/turnos/empleado/{empleadoId}/asignaciones", new Func<int, IResult>(delegate (int empleadoId)
            {
                // Reading one employee's assignment history needs rhTurnos only; rhJornadas alone
                // is not enough here.
                IResult incidencia = PermisosApi.Denegado("rhTurnos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerAsignaciones(empleadoId)));
            }));
            app.MapPost("/api/rh/turnos/asignar", new Func<AsignarTurnoRequestDTO, IResult>(delegate (AsignarTurnoRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhTurnos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhTurnosPos.AsignarTurno(req.EmpleadoId, req.TurnoId, req.Desde)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // The route id is the assignment's own id, as returned by the asignar route and listed
            // by the asignaciones read, not an employee or turno id.
            app.MapPost("/api/rh/turnos/asignacion/{id}/quitar", new Func<int, IResult>(delegate (int id)
            {
                IResult incidencia = PermisosApi.Denegado("rhTurnos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhTurnosPos.QuitarAsignacion(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
        }

        /// <summary>
        /// Las jornadas (el detalle por empleado y dia): calcularlas para un rango, consultarlas,
        /// resumirlas y corregirlas a mano con su motivo.
        /// </summary>
        private static void MapearJornadas(WebApplication app)
        {
            // Calculation is a POST with SucursalId, Desde and Hasta in the JSON body, so those
            // dates are bound by the JSON serializer and never pass through FechaOpcional.
            app.MapPost("/api/rh/jornadas/calcular", new Func<CalcularJornadasRequestDTO, IResult>(delegate (CalcularJornadasRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhJornadasPos.Procesar(req.SucursalId, req.Desde, req.Hasta)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // desde and hasta arrive as raw strings and are parsed here. A bad value therefore
            // produces the Spanish message below instead of a framework binding failure.
            app.MapGet("/api/rh/jornadas", new Func<int?, int?, string, string, string, IResult>(delegate (int? sucursalId, int? empleadoId, string desde, string hasta, string estado)
            {
                IResult incidencia = PermisosApi.Denegado("rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                DateTime? dateTime = RhEndpoints.FechaOpcional(desde);
                DateTime? dateTime2 = RhEndpoints.FechaOpcional(hasta);
                // Both ends of the range are required. For example, desde empty and hasta valid
                // gives a null first value, so the request gets a 400 with "Captura el rango de
                // fechas." The minutas list, by contrast, accepts either end missing.
                if (!dateTime.HasValue || !dateTime2.HasValue)
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = "Captura el rango de fechas."
                    });
                }
                // A missing sucursalId or empleadoId is passed on as 0, and a null estado as an
                // empty string. There is no try/catch, so an exception from ObtenerJornadas leaves
                // the handler.
                return Results.Ok(DataTableJson.AJson(RhJornadasPos.ObtenerJornadas(sucursalId.GetValueOrDefault(0), empleadoId.GetValueOrDefault(0), dateTime.Value, dateTime2.Value, estado ?? "")));
            }));
            // The summary repeats the same range check but takes neither empleadoId nor estado. A
            // missing sucursalId still reaches ObtenerResumen as 0.
            app.MapGet("/api/rh/jornadas/resumen", new Func<int?, string, string, IResult>(delegate (int? sucursalId, string desde, string hasta)
            {
                IResult incidencia = PermisosApi.Denegado("rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                DateTime? dateTime = RhEndpoints.FechaOpcional(desde);
                DateTime? dateTime2 = RhEndpoints.FechaOpcional(hasta);
                if (!dateTime.HasValue || !dateTime2.HasValue)
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = "Captura el rango de fechas."
                    });
                }
                return Results.Ok(DataTableJson.AJson(RhJornadasPos.ObtenerResumen(sucursalId.GetValueOrDefault(0), dateTime.Value, dateTime2.Value)));
            }));
            // id comes from the route and the correction from the body. Entrada, Salida, Estado
            // and Motivo are forwarded unchanged, and the session user is not passed to
            // CorregirJornada.
            app.MapPost("/api/rh/jornadas/{id}/corregir", new Func<int, CorregirJornadaRequestDTO, IResult>(delegate (int id, CorregirJornadaRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhJornadas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhJornadasPos.CorregirJornada(id, req.Entrada, req.Salida, req.Estado, req.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
        }

        /// <summary>
        /// El expediente digital del empleado y los requisitos que pide cada puesto. El catalogo de
        /// que papeles se manejan (y lo que requiere cada puesto), el expediente de un empleado,
        /// darlo de alta o de baja (dejando constancia del usuario que lo hizo). Y lo que vence o lo
        /// que falta y todavia lo necesita su puesto.
        /// </summary>
        private static void MapearExpediente(WebApplication app)
        {
            // El catalogo de documentos y los requisitos por puesto

            app.MapGet("/api/rh/documento-tipos", new Func<bool?, IResult>(delegate (bool? soloActivos)
            {
                // The document-type catalogue is needed by three screens, so its read accepts
                // three permission names. Creating or toggling a type below checks
                // rhDocumentoTipos only.
                IResult incidencia = PermisosApi.Denegado("rhDocumentoTipos", "rhExpediente", "rhRequisitosPuesto");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // A missing soloActivos defaults to true here, the opposite of the incidence-type
                // list.
                return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerDocumentoTipos(soloActivos.GetValueOrDefault(true))));
            }));
            app.MapPost("/api/rh/documento-tipos", new Func<RhDocumentoTipoDTO, IResult>(delegate (RhDocumentoTipoDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhDocumentoTipos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhExpedientePos.GuardarDocumentoTipo(dto)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // Same toggle shape: a route id plus a required query bool activo, and an empty 200 on
            // success.
            app.MapPost("/api/rh/documento-tipos/{id}/activo", new Func<int, bool, IResult>(delegate (int id, bool activo)
            {
                IResult incidencia = PermisosApi.Denegado("rhDocumentoTipos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhExpedientePos.CambiarActivoDocumentoTipo(id, activo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Que documentos pide cada puesto

            app.MapGet("/api/rh/puestos/{puestoId}/requisitos", new Func<int, IResult>(delegate (int puestoId)
            {
                IResult incidencia = PermisosApi.Denegado("rhRequisitosPuesto");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // puestoId comes from the route. This read has no try/catch, so errors are not
                // turned into ErrorResponseDTO.
                return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerRequisitosDePuesto(puestoId)));
            }));
            app.MapPost("/api/rh/puestos/requisito", new Func<FijarRequisitoPuestoRequestDTO, IResult>(delegate (FijarRequisitoPuestoRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhRequisitosPuesto");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // PuestoId, DocumentoTipoId and the Requerido flag all come from the body. One
                    // call handles a single position and document-type pair.
                    RhExpedientePos.FijarRequisitoPuesto(req.PuestoId, req.DocumentoTipoId, req.Requerido);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // El expediente del empleado

            app.MapGet("/api/rh/expediente/{empleadoId}", new Func<int, IResult>(delegate (int empleadoId)
            {
                // A request to /api/rh/expediente/empleados does not land here, because the
                // literal route below takes precedence over this parameter segment. Any other
                // non-integer segment fails int binding.
                IResult incidencia = PermisosApi.Denegado("rhExpediente");
                if (incidencia != null)
                {
                    return incidencia;
                }
                return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerExpediente(empleadoId)));
            }));
            app.MapGet("/api/rh/expediente/empleados", new Func<int?, IResult>(delegate (int? sucursalId)
            {
                // The employee picker is shared with the minutas screen, hence the second
                // permission name.
                IResult incidencia = PermisosApi.Denegado("rhExpediente", "rhMinutas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerEmpleadosParaExpediente(sucursalId.GetValueOrDefault(0))));
            }));
            app.MapPost("/api/rh/expediente/documento", new Func<GuardarDocumentoExpedienteRequestDTO, IResult>(delegate (GuardarDocumentoExpedienteRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhExpediente");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // The session user's id and name are read while the request is handled and
                    // passed along with the document metadata and the file. The returned int is
                    // the Id sent back.
                    int id = RhExpedientePos.GuardarDocumento(req.Documento, req.Archivo, Sesion.UsuarioActualID, Sesion.NombreUsuarioActual);
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = id
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/expediente/documento/{documentoId}/archivo", new Func<int, IResult>(delegate (int documentoId)
            {
                IResult incidencia = PermisosApi.Denegado("rhExpediente");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // A null from ObtenerArchivo means there is no attachment. It is answered with a
                // 400 and a message, not a 404, so clients must read Mensaje to tell this case
                // apart.
                RhArchivoDTO rhArchivoDTO = RhExpedientePos.ObtenerArchivo(documentoId);
                if (rhArchivoDTO == null)
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = "Ese documento no tiene archivo adjunto."
                    });
                }
                // The whole RhArchivoDTO is serialized as JSON, so the file travels inside the
                // JSON response rather than as a raw download.
                return Results.Ok(rhArchivoDTO);
            }));
            // The baja needs a body with Motivo even though the document id is in the route. The
            // session user name is recorded by DarDeBajaDocumento, but the user id is not passed.
            app.MapPost("/api/rh/expediente/documento/{documentoId}/baja", new Func<int, BajaConMotivoRequestDTO, IResult>(delegate (int documentoId, BajaConMotivoRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhExpediente");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhExpedientePos.DarDeBajaDocumento(documentoId, req.Motivo, Sesion.NombreUsuarioActual);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Lo que esta pidiendo a los empleados - ya vencido o por vencer, o lo que le falta y su
            // puesto lo necesita

            app.MapGet("/api/rh/documentos-por-vencer", new Func<int?, int?, bool?, IResult>(delegate (int? sucursalId, int? dias, bool? faltantes)
            {
                IResult incidencia = PermisosApi.Denegado("rhDocumentosPorVencer");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // With no query values this call becomes (0, 30, true): sucursal 0, a 30-day
                // window and faltantes on. Sending faltantes=false switches that flag off
                // explicitly.
                return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerDocumentosPorVencer(sucursalId.GetValueOrDefault(0), dias.GetValueOrDefault(30), faltantes.GetValueOrDefault(true))));
            }));
        }

        /// <summary>
        /// Las minutas del empleado (listado, captura, escaneo firmado y baja con motivo), y despues
        /// las vacaciones de ley, los creditos, el historial laboral y las autorizaciones.
        /// </summary>
        private static void MapearMinutas(WebApplication app)
        {
            // Las fechas del periodo son opcionales: vacias o no validas, no filtran ese lado.
            app.MapGet("/api/rh/minutas", new Func<int?, int?, string, string, IResult>(delegate (int? empleadoId, int? sucursalId, string desde, string hasta)
            {
                // Shared with rhExpediente so the expediente screen can show minutas as well.
                IResult incidencia = PermisosApi.Denegado("rhMinutas", "rhExpediente");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // The dates are passed as nullable values, unlike jornadas. For example, desde
                // "abc" and hasta empty both become null, and the request still succeeds with no
                // date bounds from this side.
                return Results.Ok(DataTableJson.AJson(RhMinutasPos.ObtenerMinutas(empleadoId.GetValueOrDefault(0), sucursalId.GetValueOrDefault(0), RhEndpoints.FechaOpcional(desde), RhEndpoints.FechaOpcional(hasta))));
            }));
            app.MapGet("/api/rh/minutas/{id}", new Func<int, IResult>(delegate (int id)
            {
                IResult incidencia = PermisosApi.Denegado("rhMinutas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // A null minuta is answered with a 400 and "No se encontro la minuta.", not a 404.
                RhMinutaDTO rhMinutaDTO = RhMinutasPos.ObtenerMinuta(id);
                if (rhMinutaDTO == null)
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = "No se encontro la minuta."
                    });
                }
                return Results.Ok(rhMinutaDTO);
            }));
            app.MapPost("/api/rh/minutas", new Func<RhMinutaDTO, IResult>(delegate (RhMinutaDTO m)
            {
                IResult incidencia = PermisosApi.Denegado("rhMinutas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // GuardarMinuta receives the body plus both the session user id and name. The
                    // int it returns is sent as Id.
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhMinutasPos.GuardarMinuta(m, Sesion.UsuarioActualID, Sesion.NombreUsuarioActual)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // The scan is uploaded as an RhArchivoDTO in the JSON body, the same type the GET
            // below sends back, so one DTO shape serves both directions.
            app.MapPost("/api/rh/minutas/{id}/escaneo", new Func<int, RhArchivoDTO, IResult>(delegate (int id, RhArchivoDTO archivo)
            {
                IResult incidencia = PermisosApi.Denegado("rhMinutas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhMinutasPos.AdjuntarEscaneo(id, archivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/minutas/{id}/escaneo", new Func<int, IResult>(delegate (int id)
            {
                // Downloading the scan also admits rhExpediente, while uploading it above checks
                // rhMinutas only.
                IResult incidencia = PermisosApi.Denegado("rhMinutas", "rhExpediente");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // A null means no signed scan has been attached yet, and the client gets a 400
                // with that message.
                RhArchivoDTO rhArchivoDTO = RhMinutasPos.ObtenerEscaneo(id);
                if (rhArchivoDTO == null)
                {
                    return Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = "Esa minuta todavia no tiene el escaneo firmado adjunto."
                    });
                }
                return Results.Ok(rhArchivoDTO);
            }));
            app.MapPost("/api/rh/minutas/{id}/baja", new Func<int, BajaConMotivoRequestDTO, IResult>(delegate (int id, BajaConMotivoRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhMinutas");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // As with expediente documents, the baja takes Motivo from the body and
                    // records only the session user name.
                    RhMinutasPos.DarDeBajaMinuta(id, req.Motivo, Sesion.NombreUsuarioActual);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Las vacaciones de ley

            app.MapGet("/api/rh/vacaciones/periodos", new Func<int?, int?, bool?, IResult>(delegate (int? empleadoId, int? sucursalId, bool? soloConSaldo)
            {
                // The vacaciones routes all check the single name rhVacacionesLey. There is no
                // split between reading and writing.
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // GetValueOrDefault() with no argument yields 0, 0 and false, so a bare
                    // request asks for empleado 0, sucursal 0 and soloConSaldo false. This read is
                    // wrapped in try/catch, unlike most others.
                    IResult result = Results.Ok(DataTableJson.AJson(RhVacacionesLeyPos.ObtenerPeriodos(empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), soloConSaldo.GetValueOrDefault())));
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/vacaciones/periodos/{id}/movimientos", new Func<int, IResult>(delegate (int id)
            {
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // id is the period id taken from the periodos list, not an employee id.
                return Results.Ok(DataTableJson.AJson(RhVacacionesLeyPos.ObtenerMovimientos(id)));
            }));
            app.MapGet("/api/rh/vacaciones/tabla", new Func<IResult>(delegate ()
            {
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // The days table takes no input and has no try/catch.
                return Results.Ok(DataTableJson.AJson(RhVacacionesLeyPos.ObtenerTablaDias()));
            }));
            app.MapPost("/api/rh/vacaciones/tabla/{id}", new Func<int, DiasTablaRequestDTO, IResult>(delegate (int id, DiasTablaRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // The route id selects the table row and req.Dias carries the new value. The
                    // answer is an empty 200.
                    RhVacacionesLeyPos.GuardarDiasDeTabla(id, req.Dias);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapPost("/api/rh/vacaciones/generar", new Func<GenerarPeriodosRequestDTO, IResult>(delegate (GenerarPeriodosRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // GenerarPeriodos returns a count, which is sent as ConteoResponseDTO.Total
                    // rather than as an id. SucursalId and Corte come from the body.
                    IResult result = Results.Ok(new ConteoResponseDTO
                    {
                        Total = RhVacacionesLeyPos.GenerarPeriodos(req.SucursalId, req.Corte)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // This route reuses GenerarPeriodosRequestDTO but reads only Corte from it. A
            // SucursalId in the body has no effect on AplicarPrescripciones, which receives Corte
            // and the session user name.
            app.MapPost("/api/rh/vacaciones/prescripciones", new Func<GenerarPeriodosRequestDTO, IResult>(delegate (GenerarPeriodosRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new ConteoResponseDTO
                    {
                        Total = RhVacacionesLeyPos.AplicarPrescripciones(req.Corte, Sesion.NombreUsuarioActual)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapPost("/api/rh/vacaciones/consumir", new Func<ConsumirVacacionesRequestDTO, IResult>(delegate (ConsumirVacacionesRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhVacacionesLey");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // Arguments go to ConsumirDias in this order: EmpleadoId, Dias, Fecha, Tipo,
                    // Observaciones, the session user name and VacacionEmpleadoId. Its return
                    // value is sent as DiasSinAplicar.
                    IResult result = Results.Ok(new DiasRestantesResponseDTO
                    {
                        DiasSinAplicar = RhVacacionesLeyPos.ConsumirDias(req.EmpleadoId, req.Dias, req.Fecha, req.Tipo, req.Observaciones, Sesion.NombreUsuarioActual, req.VacacionEmpleadoId)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Los creditos

            app.MapGet("/api/rh/creditos", new Func<int?, string, bool?, IResult>(delegate (int? sucursalId, string filtro, bool? soloActivos)
            {
                IResult incidencia = PermisosApi.Denegado("rhCreditos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // Missing sucursalId becomes 0, a null filtro becomes "", and a missing
                    // soloActivos becomes false.
                    IResult result = Results.Ok(DataTableJson.AJson(RhCreditosPos.Listar(sucursalId.GetValueOrDefault(), filtro ?? "", soloActivos.GetValueOrDefault())));
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/creditos/total", new Func<int?, IResult>(delegate (int? sucursalId)
            {
                IResult incidencia = PermisosApi.Denegado("rhCreditos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // The count endpoint has no try/catch and always answers with ConteoResponseDTO. A
                // missing sucursalId is passed as 0.
                return Results.Ok(new ConteoResponseDTO
                {
                    Total = RhCreditosPos.ContarTodos(sucursalId.GetValueOrDefault())
                });
            }));
            app.MapPost("/api/rh/creditos", new Func<RhCreditoDTO, IResult>(delegate (RhCreditoDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhCreditos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // Guardar receives the body plus the session user name. The int it returns is
                    // the Id in the answer.
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhCreditosPos.Guardar(dto, Sesion.NombreUsuarioActual)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/creditos/{id}/movimientos", new Func<int, IResult>(delegate (int id)
            {
                IResult incidencia = PermisosApi.Denegado("rhCreditos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                return Results.Ok(DataTableJson.AJson(RhCreditosPos.ObtenerMovimientos(id)));
            }));
            app.MapPost("/api/rh/creditos/{id}/retencion", new Func<int, RetencionCreditoRequestDTO, IResult>(delegate (int id, RetencionCreditoRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhCreditos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // The route id selects the credit, and the body supplies Fecha, Importe,
                    // Observaciones and PrenominaId. Whatever RegistrarRetencion returns is sent
                    // back as SaldoResponseDTO.Saldo.
                    IResult result = Results.Ok(new SaldoResponseDTO
                    {
                        Saldo = RhCreditosPos.RegistrarRetencion(id, req.Fecha, req.Importe, req.Observaciones, Sesion.NombreUsuarioActual, req.PrenominaId)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // Deletion is a POST carrying only the route id, with no body. Any refusal from
            // Eliminar comes back as a 400 with its message.
            app.MapPost("/api/rh/creditos/{id}/eliminar", new Func<int, IResult>(delegate (int id)
            {
                IResult incidencia = PermisosApi.Denegado("rhCreditos");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    RhCreditosPos.Eliminar(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // El historial laboral (los sueldos piden ademas el permiso de ver sueldos)

            app.MapGet("/api/rh/historial/salarios", new Func<int, IResult>(delegate (int empleadoId)
            {
                IResult incidencia = PermisosApi.Denegado("rhHistorialLaboral");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // The second check runs only after rhHistorialLaboral has passed. A caller lacking
                // both names therefore gets the first denial, and salary data also needs
                // nomVerSueldos.
                IResult sueldos = PermisosApi.Denegado("nomVerSueldos");
                if (sueldos != null)
                {
                    return sueldos;
                }
                // empleadoId is a non-nullable int that is not in the route, so it is a required
                // query value. Binding rejects the request when it is missing.
                return Results.Ok(DataTableJson.AJson(RhHistorialLaboralPos.ObtenerSalarios(empleadoId)));
            }));
            app.MapPost("/api/rh/historial/salarios", new Func<RhSalarioDTO, IResult>(delegate (RhSalarioDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhHistorialLaboral");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // Writing a salary needs the same two permissions as reading one, checked in the
                // same order, before the try block starts.
                IResult sueldos = PermisosApi.Denegado("nomVerSueldos");
                if (sueldos != null)
                {
                    return sueldos;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhHistorialLaboralPos.GuardarSalario(dto, Sesion.NombreUsuarioActual)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            // Adscripciones need only rhHistorialLaboral. Unlike salaries and IMSS movements,
            // nomVerSueldos is not checked here.
            app.MapGet("/api/rh/historial/adscripciones", new Func<int, IResult>(delegate (int empleadoId)
            {
                IResult incidencia = PermisosApi.Denegado("rhHistorialLaboral");
                if (incidencia != null)
                {
                    return incidencia;
                }
                return Results.Ok(DataTableJson.AJson(RhHistorialLaboralPos.ObtenerAdscripciones(empleadoId)));
            }));
            app.MapPost("/api/rh/historial/adscripciones", new Func<RhAdscripcionDTO, IResult>(delegate (RhAdscripcionDTO dto)
            {
                IResult incidencia = PermisosApi.Denegado("rhHistorialLaboral");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhHistorialLaboralPos.GuardarAdscripcion(dto, Sesion.NombreUsuarioActual)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/historial/imss", new Func<int, IResult>(delegate (int empleadoId)
            {
                IResult incidencia = PermisosApi.Denegado("rhHistorialLaboral");
                if (incidencia != null)
                {
                    return incidencia;
                }
                IResult sueldos = PermisosApi.Denegado("nomVerSueldos");
                if (sueldos != null)
                {
                    return sueldos;
                }
                // IMSS movements are treated like salaries and need both permission names before
                // ObtenerMovimientosImss runs.
                return Results.Ok(DataTableJson.AJson(RhHistorialLaboralPos.ObtenerMovimientosImss(empleadoId)));
            }));
            // The POST takes only the route empleadoId and no body.
            // GenerarMovimientoModificacionSalario works from that id alone, and the int it
            // returns is the Id in the answer.
            app.MapPost("/api/rh/historial/imss/{empleadoId}", new Func<int, IResult>(delegate (int empleadoId)
            {
                IResult incidencia = PermisosApi.Denegado("rhHistorialLaboral");
                if (incidencia != null)
                {
                    return incidencia;
                }
                IResult sueldos = PermisosApi.Denegado("nomVerSueldos");
                if (sueldos != null)
                {
                    return sueldos;
                }
                try
                {
                    IResult result = Results.Ok(new IdResponseDTO
                    {
                        Id = RhHistorialLaboralPos.GenerarMovimientoModificacionSalario(empleadoId)
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));

            // Las autorizaciones

            app.MapGet("/api/rh/autorizaciones", new Func<string, int?, IResult>(delegate (string estado, int? sucursalId)
            {
                IResult incidencia = PermisosApi.Denegado("rhAutorizaciones");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // A null estado becomes "" and a missing sucursalId becomes 0. Any exception
                    // becomes a 400 with its message.
                    IResult result = Results.Ok(DataTableJson.AJson(RhAutorizacionesPos.Listar(estado ?? "", sucursalId.GetValueOrDefault())));
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapGet("/api/rh/autorizaciones/pendientes", new Func<int?, IResult>(delegate (int? sucursalId)
            {
                IResult incidencia = PermisosApi.Denegado("rhAutorizaciones");
                if (incidencia != null)
                {
                    return incidencia;
                }
                // A missing sucursalId is passed as 0, and the answer is a bare count in
                // ConteoResponseDTO.Total.
                return Results.Ok(new ConteoResponseDTO
                {
                    Total = RhAutorizacionesPos.ContarPendientes(sucursalId.GetValueOrDefault())
                });
            }));
            app.MapPost("/api/rh/autorizaciones/solicitar", new Func<IResult>(delegate ()
            {
                IResult incidencia = PermisosApi.Denegado("rhAutorizaciones");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // The request carries no input at all. The count CrearSolicitudesPendientes
                    // returns is sent as Total.
                    IResult result = Results.Ok(new ConteoResponseDTO
                    {
                        Total = RhAutorizacionesPos.CrearSolicitudesPendientes()
                    });
                    return result;
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
            app.MapPost("/api/rh/autorizaciones/{id}/resolver", new Func<int, ResolverAutorizacionRequestDTO, IResult>(delegate (int id, ResolverAutorizacionRequestDTO req)
            {
                IResult incidencia = PermisosApi.Denegado("rhAutorizaciones");
                if (incidencia != null)
                {
                    return incidencia;
                }
                try
                {
                    // Resolver receives the route id, Estado and Comentario from the body, and
                    // both the session user id and name.
                    RhAutorizacionesPos.Resolver(id, req.Estado, req.Comentario, Sesion.UsuarioActualID, Sesion.NombreUsuarioActual);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    IResult result = Results.BadRequest(new ErrorResponseDTO
                    {
                        Mensaje = ex.Message
                    });
                    return result;
                }
            }));
        }

        /// <summary>
        /// Convierte un "yyyy-MM-dd" a fecha; si viene vacio o no parsea, regresa sin valor (== que no
        /// filtra ese lado del rango).
        /// </summary>
        private static DateTime? FechaOpcional(string valor)
        {
            // Null, empty and whitespace-only strings all count as no date, before any parsing is
            // tried.
            if (string.IsNullOrWhiteSpace(valor))
            {
                return null;
            }
            DateTime dateTime;
            // TryParse with the invariant culture accepts more than yyyy-MM-dd: a slash form is
            // read month first, and a time part is kept. A bad string returns false instead of
            // throwing, so no try/catch is needed.
            if (DateTime.TryParse(valor, CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime))
            {
                return dateTime;
            }
            // An unparseable string ends up the same as an empty one, so callers cannot tell an
            // omitted date from a malformed one.
            return null;
        }
    }
}
