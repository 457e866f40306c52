/*
 * Registers the payroll HTTP API under /api/nomina as minimal-API routes. The routes cover
 * catalogs, employees, concepts and rules, pre-payroll calculation and closing, loans, advances,
 * vacations and leaves, reports, receipts, and CFDI fiscal data and stamping. Every handler starts
 * the same way: it asks PermisosApi.Denegado for a denial result and returns it unchanged when it
 * is not null, and only then delegates to NominaPos, NominaPrenominaPos, NominaMovimientosPos,
 * NominaReportesPos or NominaFiscalPos. Tabular results pass through DataTableJson.AJson before
 * being wrapped in a 200 response. Handlers wrapped in try/catch turn any exception into a 400
 * carrying its message, and the rest let exceptions reach the framework.
 */
using System;
using System.Data;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;
using Npgsql;

namespace TELTAREL
{
    /// <summary>
    /// Holds no state and has only a static member, so it is never instantiated; all routing is
    /// done through Mapear.
    /// </summary>
    public sealed class NominaEndpoints
    {
        /// <summary>
        /// Registers every route on the given app and must run before the app starts serving
        /// requests. Calling it twice would register each route twice, which makes matching
        /// requests ambiguous for the endpoint router.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // The nullable bool binds from the query string, so the parameter is optional; a value
            // that cannot be parsed as bool is rejected by the framework before the handler runs.
            app.MapGet("/api/nomina/periodos", (bool? incluirInactivos) =>
            {
                // The permission codes are handed to PermisosApi.Denegado, which yields null when
                // the caller may proceed. Any non-null result is returned as the response, so
                // nothing after this line runs for a denied caller. The same two-line guard opens
                // every handler in this method.
                var check = PermisosApi.Denegado("nomCatalogos", "nomEmpleados");
                if (!(check is null)) return check;
                // An omitted incluirInactivos becomes false before the catalog query. The
                // resulting table goes through DataTableJson.AJson so it can be serialized in the
                // 200 body.
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerPeriodos(incluirInactivos ?? false)));
            });

            // The body is bound from JSON into PeriodoNominaRequestDTO; there is no route id, so
            // the target record is identified only by dto.Id.
            app.MapPost("/api/nomina/periodos", (PeriodoNominaRequestDTO dto) =>
            {
                // Saving needs only nomCatalogos, while listing periods also names nomEmpleados,
                // so some callers can read this catalog without being able to change it.
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                try
                {
                    // dto.Id is passed through as received, and whatever id GuardarPeriodo returns
                    // is echoed in IdResponseDTO. How a new id versus an existing one is handled
                    // is decided inside GuardarPeriodo.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarPeriodo(dto.Id, dto.Descripcion, dto.Dias, dto.Activo) });
                }
                catch (Exception ex)
                {
                    // Any exception from the save, including validation thrown by NominaPos,
                    // becomes a 400, and its message text reaches the client verbatim in
                    // ErrorResponseDTO.Mensaje.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Positions follow the same read shape as periods: optional inactive flag, same pair
            // of permission codes, table converted by DataTableJson.AJson.
            app.MapGet("/api/nomina/puestos", (bool? incluirInactivos) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos", "nomEmpleados");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerPuestos(incluirInactivos ?? false)));
            });

            // CatalogoDescripcionRequestDTO is shared with the contract-type save below; only Id,
            // Descripcion and Activo are read from it.
            app.MapPost("/api/nomina/puestos", (CatalogoDescripcionRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                try
                {
                    // GuardarPuesto receives the three DTO fields directly, and its returned id is
                    // sent back in IdResponseDTO.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarPuesto(dto.Id, dto.Descripcion, dto.Activo) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Contract types mirror the positions endpoints, with the route segment
            // tipos-contrato.
            app.MapGet("/api/nomina/tipos-contrato", (bool? incluirInactivos) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos", "nomEmpleados");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerTiposContrato(incluirInactivos ?? false)));
            });

            app.MapPost("/api/nomina/tipos-contrato", (CatalogoDescripcionRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                try
                {
                    // Same save-and-return-id flow as positions, routed to GuardarTipoContrato.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarTipoContrato(dto.Id, dto.Descripcion, dto.Activo) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // anio is a required int from the query string; a missing or non-numeric value makes
            // the framework answer 400 before this body runs.
            app.MapGet("/api/nomina/dias-festivos", (int anio) =>
            {
                // Holidays are gated by nomCatalogos alone, unlike the other catalog reads that
                // also name nomEmpleados.
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerDiasFestivos(anio)));
            });

            // The holiday body carries a date plus a description, bound into DiaFestivoRequestDTO.
            app.MapPost("/api/nomina/dias-festivos", (DiaFestivoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                try
                {
                    // Fecha and Descripcion go to GuardarDiaFestivo together with dto.Id, and the
                    // stored id comes back to the client.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarDiaFestivo(dto.Id, dto.Fecha, dto.Descripcion) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Deletion is exposed as a POST on an eliminar sub-route, the pattern used for every
            // removal in this method. There is no try/catch here, so an exception from the removal
            // is not turned into a 400 with a message.
            app.MapPost("/api/nomina/dias-festivos/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                // The call's outcome is not inspected; the client receives an empty 200 once it
                // returns.
                NominaPos.EliminarDiaFestivo(id);
                return Results.Ok();
            });

            // The branch id comes from the route and must parse as int or routing will not reach
            // this handler.
            app.MapGet("/api/nomina/config-sucursal/{sucursalId}", (int sucursalId) =>
            {
                var check = PermisosApi.Denegado("nomConfigSucursal", "nomPrenomina");
                if (!(check is null)) return check;
                // The configuration object is returned directly rather than through
                // DataTableJson.AJson, so its JSON shape is whatever the returned type serializes
                // to.
                return Results.Ok(NominaPos.ObtenerConfigSucursal(sucursalId));
            });

            app.MapPost("/api/nomina/config-sucursal", (ConfigNominaSucursalDTO dto) =>
            {
                // Writing branch configuration needs nomConfigSucursal, while reading it also
                // names nomPrenomina.
                var check = PermisosApi.Denegado("nomConfigSucursal");
                if (!(check is null)) return check;
                try
                {
                    // The whole DTO is handed to GuardarConfigSucursal, and the route answers with
                    // an empty 200 since nothing is returned.
                    NominaPos.GuardarConfigSucursal(dto);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // === EMPLEADOS ===
            app.MapGet("/api/nomina/empleados", (int? sucursalId, string filtroTexto, bool? incluirInactivos) =>
            {
                // Employee listing accepts an optional branch, free text and inactive flag, all
                // from the query string.
                var check = PermisosApi.Denegado("nomEmpleados", "nomPrenomina");
                if (!(check is null)) return check;
                // A missing branch becomes 0 and a missing flag becomes false. Salary visibility
                // is not enforced by a guard here; instead Sesion.TienePermiso("nomVerSueldos") is
                // passed down so ObtenerEmpleados receives the caller's salary permission as a
                // flag.
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerEmpleados(sucursalId ?? 0, filtroTexto, incluirInactivos ?? false, Sesion.TienePermiso("nomVerSueldos"))));
            });

            app.MapGet("/api/nomina/empleados/{id}", (int id) =>
            {
                var check = PermisosApi.Denegado("nomEmpleados", "nomPrenomina");
                if (!(check is null)) return check;
                // As in the list, the nomVerSueldos flag is passed along rather than used to
                // refuse the request.
                var dto = NominaPos.ObtenerEmpleado(id, Sesion.TienePermiso("nomVerSueldos"));
                // A null employee maps to 404, so callers can tell an unknown id from an empty
                // result.
                if (dto is null) return Results.NotFound();
                return Results.Ok(dto);
            });

            app.MapPost("/api/nomina/empleados", (EmpleadoNominaDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomEmpleados");
                if (!(check is null)) return check;
                try
                {
                    // Saving also receives the salary-permission flag, so the same DTO can be
                    // stored by callers with and without nomVerSueldos.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarEmpleado(dto, Sesion.TienePermiso("nomVerSueldos")) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/empleados/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomEmpleados");
                if (!(check is null)) return check;
                try
                {
                    // The string returned by EliminarOdarDeBajaEmpleado is sent back unchanged in
                    // TextoResponseDTO.Valor, so the client learns from the response which outcome
                    // the removal took.
                    string modo = NominaPos.EliminarOdarDeBajaEmpleado(id);
                    return Results.Ok(new TextoResponseDTO { Valor = modo });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/empleados/{id}/foto", (int id) =>
            {
                // Only nomEmpleados is checked; nomPrenomina, accepted for reading employee data,
                // is not listed for the photo.
                var check = PermisosApi.Denegado("nomEmpleados");
                if (!(check is null)) return check;
                byte[] foto = NominaPos.ObtenerFotoEmpleado(id);
                // Both a null array and a zero-length array count as no photo and produce 404.
                if (foto is null || foto.Length == 0) return Results.NotFound();
                // The bytes are always served with the image/jpeg content type; the stored format
                // is not inspected.
                return Results.File(foto, "image/jpeg");
            });

            app.MapPost("/api/nomina/empleados/{id}/foto", (int id, FotoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomEmpleados");
                if (!(check is null)) return check;
                // An empty or null ContenidoBase64 stores null, which lets the client clear the
                // photo. Convert.FromBase64String throws FormatException on malformed input, and
                // since this handler has no try/catch that exception is not turned into a 400 with
                // a message.
                NominaPos.GuardarFotoEmpleado(id, string.IsNullOrEmpty(dto.ContenidoBase64) ? null : Convert.FromBase64String(dto.ContenidoBase64));
                return Results.Ok();
            });

            app.MapGet("/api/nomina/empleados/{id}/conceptos", (int id) =>
            {
                // Per-employee concepts are guarded only by nomVerSueldos, not by nomEmpleados,
                // since they expose pay amounts.
                var check = PermisosApi.Denegado("nomVerSueldos");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerConceptosDeEmpleado(id)));
            });

            app.MapPost("/api/nomina/empleado-conceptos", (AsignarConceptoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomVerSueldos");
                if (!(check is null)) return check;
                try
                {
                    // EmpleadoId and ConceptoId identify the assignment; ValorOverride, the date
                    // range and Activo are forwarded as given. The returned id identifies the
                    // assignment record, which is the id the removal route below expects.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.AsignarConceptoAEmpleado(dto.EmpleadoId, dto.ConceptoId, dto.ValorOverride, dto.FechaInicio, dto.FechaFin, dto.Activo) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/empleado-conceptos/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomVerSueldos");
                if (!(check is null)) return check;
                // The id removed here is the assignment id, not the concept id and not the
                // employee id.
                NominaPos.QuitarConceptoDeEmpleado(id);
                return Results.Ok();
            });

            // === JEFES DE ÁREA por sucursal ===
            app.MapGet("/api/nomina/jefes", (int? sucursalId) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                // A missing branch becomes 0 before ObtenerJefes is called; what 0 selects is
                // decided there.
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerJefes(sucursalId ?? 0)));
            });

            app.MapPost("/api/nomina/jefes", (JefeRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                try
                {
                    // A head-of-area record links an employee to a branch; dto.Id, EmpleadoId,
                    // SucursalId and Activo are forwarded unchanged.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarJefe(dto.Id, dto.EmpleadoId, dto.SucursalId, dto.Activo) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/jefes/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                // No try/catch, so a failure while removing a head-of-area record is not reported
                // as a 400 with a message.
                NominaPos.EliminarJefe(id);
                return Results.Ok();
            });

            // === CONCEPTOS de nómina y variables del sistema ===
            app.MapGet("/api/nomina/conceptos", (bool? incluirInactivos) =>
            {
                // Concepts can be read with nomConceptos or nomPrenomina codes listed, while
                // saving and deleting them list only nomConceptos.
                var check = PermisosApi.Denegado("nomConceptos", "nomPrenomina");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerConceptos(incluirInactivos ?? false)));
            });

            app.MapPost("/api/nomina/conceptos", (ConceptoNominaDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomConceptos");
                if (!(check is null)) return check;
                try
                {
                    // The whole ConceptoNominaDTO is passed to GuardarConcepto, which returns the
                    // stored concept's id.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarConcepto(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/conceptos/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomConceptos");
                if (!(check is null)) return check;
                // As with other removals, the call is not wrapped, and the client receives an
                // empty 200 after it returns.
                NominaPos.EliminarConcepto(id);
                return Results.Ok();
            });


            // Takes no parameters; the full variable list comes from ObtenerVariables.
            app.MapGet("/api/nomina/variables", () =>
            {
                // Reading variables lists nomCatalogos and nomConceptos, but saving one below
                // lists only nomCatalogos.
                var check = PermisosApi.Denegado("nomCatalogos", "nomConceptos");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerVariables()));
            });

            app.MapPost("/api/nomina/variables", (VariableNominaRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomCatalogos");
                if (!(check is null)) return check;
                try
                {
                    // Nombre, Descripcion, TipoDato, Origen and Activo are forwarded field by
                    // field, with dto.Id deciding which record GuardarVariable targets.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarVariable(dto.Id, dto.Nombre, dto.Descripcion, dto.TipoDato, dto.Origen, dto.Activo) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // === REGLAS de nómina ===
            app.MapGet("/api/nomina/reglas", (bool? incluirInactivas) =>
            {
                // The query key here is incluirInactivas, not incluirInactivos as on the other
                // lists, so a client sending the other spelling gets the default false.
                var check = PermisosApi.Denegado("nomConceptos");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerReglas(incluirInactivas ?? false)));
            });

            app.MapGet("/api/nomina/reglas/{id}", (int id) =>
            {
                var check = PermisosApi.Denegado("nomConceptos");
                if (!(check is null)) return check;
                // ObtenerRegla returns a DTO rather than a table, and a null result becomes 404 on
                // the next line.
                var dto = NominaPos.ObtenerRegla(id);
                if (dto is null) return Results.NotFound();
                return Results.Ok(dto);
            });

            app.MapPost("/api/nomina/reglas", (ReglaNominaDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomConceptos");
                if (!(check is null)) return check;
                try
                {
                    // The full ReglaNominaDTO goes to GuardarRegla and its returned id is echoed.
                    return Results.Ok(new IdResponseDTO { Id = NominaPos.GuardarRegla(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/reglas/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomConceptos");
                if (!(check is null)) return check;
                // Rule removal has no try/catch, unlike rule saving.
                NominaPos.EliminarRegla(id);
                return Results.Ok();
            });


            // === PRENÓMINA: cálculo, captura de periodo y cierre ===
            app.MapPost("/api/nomina/prenomina/calcular", (PrenominaRequestDTO dto) =>
            {
                // Calculating needs nomPrenomina, and the same request DTO is reused by the save
                // route below.
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // Calcular receives period id, branch and explicit start and end dates; its
                    // result object is returned as is, without DataTableJson.AJson.
                    return Results.Ok(NominaPrenominaPos.Calcular(dto.PeriodoId, dto.SucursalId, dto.FechaInicio, dto.FechaFin));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prenomina/guardar", (PrenominaRequestDTO dto) =>
            {
                // The permission depends on the body: when dto.Cerrar is true the caller needs
                // nomCerrarNomina, otherwise nomPrenomina. For example, a body with Cerrar = false
                // is checked only against nomPrenomina.
                var check = PermisosApi.Denegado(dto.Cerrar ? "nomCerrarNomina" : "nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // The same Cerrar flag that chose the permission is passed to Guardar, so the
                    // permission checked always matches the operation requested.
                    return Results.Ok(NominaPrenominaPos.Guardar(dto.PeriodoId, dto.SucursalId, dto.FechaInicio, dto.FechaFin, dto.Cerrar));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prenomina/{id}/reabrir", (int id, MotivoRequestDTO dto) =>
            {
                // Reopening requires its own permission, nomReabrirNomina, separate from both
                // saving and closing.
                var check = PermisosApi.Denegado("nomReabrirNomina");
                if (!(check is null)) return check;
                try
                {
                    // The prenomina id comes from the route and the reason from the
                    // MotivoRequestDTO body.
                    NominaPrenominaPos.Reabrir(id, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // desde and hasta are required DateTime query values; if either is missing or
            // unparsable the framework answers 400, while sucursalId is optional.
            app.MapGet("/api/nomina/prenominas", (int? sucursalId, DateTime desde, DateTime hasta) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                // A missing branch becomes 0 before the date-range query.
                return Results.Ok(DataTableJson.AJson(NominaPrenominaPos.ObtenerPrenominas(sucursalId ?? 0, desde, hasta)));
            });

            // sucursalId is required here, and referencia is optional.
            app.MapGet("/api/nomina/periodo-sugerido", (int sucursalId, DateTime? referencia) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                // The branch's period settings are read first, because the range calculation on
                // the next line depends on their tipoPeriodo and diaInicioSemana.
                var config = NominaPrenominaPos.ObtenerConfiguracionPeriodo(sucursalId);
                // The reference date defaults to DateTime.Today when absent, so a call without it
                // suggests the period that contains the current server date.
                var rango = NominaPrenominaPos.PeriodoQueContiene(referencia ?? DateTime.Today, config.tipoPeriodo, config.diaInicioSemana);
                // The response echoes the configuration used next to the computed range, so the
                // client can see which period type and week start produced those dates.
                return Results.Ok(new RangoPeriodoDTO
                {
                    TipoPeriodo = config.tipoPeriodo,
                    DiaInicioSemana = config.diaInicioSemana,
                    FechaInicio = rango.fechaInicio,
                    FechaFin = rango.fechaFin
                });
            });

            // === MOVIMIENTOS OPERATIVOS de la prenómina ===
            app.MapPost("/api/nomina/prenomina/captura", (PrenominaCapturaDTO dto) =>
            {
                // Captured movements for a pre-payroll are saved as a whole DTO, and an empty 200
                // confirms the save.
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    NominaPrenominaPos.GuardarCaptura(dto);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prenomina/autorizar-concepto", (AutorizarConceptoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // Authorization is per employee, concept and date range, with a free-text note
                    // stored alongside.
                    NominaPrenominaPos.AutorizarConcepto(dto.EmpleadoId, dto.ConceptoId, dto.FechaInicio, dto.FechaFin, dto.Nota);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Uses the same AutorizarConceptoRequestDTO as authorization; only the called method
            // differs.
            app.MapPost("/api/nomina/prenomina/baja-concepto", (AutorizarConceptoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    NominaPrenominaPos.DarDeBajaConcepto(dto.EmpleadoId, dto.ConceptoId, dto.FechaInicio, dto.FechaFin, dto.Nota);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Unlike most reads, this one is wrapped in try/catch, so an exception from
            // ConceptosParaUnicaVez reaches the client as a 400 with its message.
            app.MapGet("/api/nomina/prenomina/conceptos-unicos", (int empleadoId, int periodoId, DateTime inicio, DateTime fin) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // All four parameters are required query values; the result is returned
                    // without DataTableJson.AJson.
                    return Results.Ok(NominaPrenominaPos.ConceptosParaUnicaVez(empleadoId, periodoId, inicio, fin));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prenomina/concepto-unico", (ConceptoUnicoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // The DTO is passed whole to AgregarConceptoUnico.
                    NominaPrenominaPos.AgregarConceptoUnico(dto);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prenomina/justificacion", (JustificacionRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // A justification is keyed by employee and date, with a type and observations.
                    NominaPrenominaPos.GuardarJustificacion(dto.EmpleadoId, dto.Fecha, dto.Tipo, dto.Observaciones);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Although this is a POST, empleadoId and fecha bind from the query string, not a
            // body, and both are required. The call is not wrapped, so exceptions do not become a
            // 400 with a message.
            app.MapPost("/api/nomina/prenomina/justificacion/eliminar", (int empleadoId, DateTime fecha) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                // Removal is addressed by the same employee-and-date pair used when saving a
                // justification.
                NominaPrenominaPos.QuitarJustificacion(empleadoId, fecha);
                return Results.Ok();
            });

            app.MapPost("/api/nomina/prenomina/diferir-prestamo", (DiferirRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // Deferring a loan passes dto.PeriodoId as the second argument.
                    NominaPrenominaPos.DiferirPrestamo(dto.EmpleadoId, dto.PeriodoId, dto.FechaInicio, dto.FechaFin, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prenomina/diferir-adelantos", (DiferirRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrenomina");
                if (!(check is null)) return check;
                try
                {
                    // Deferring advances reads the same DiferirRequestDTO but passes
                    // dto.SucursalId instead of PeriodoId, so clients must fill different fields
                    // for the two routes.
                    NominaPrenominaPos.DiferirAdelantos(dto.EmpleadoId, dto.SucursalId, dto.FechaInicio, dto.FechaFin, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // === PRÉSTAMOS a empleado ===
            app.MapGet("/api/nomina/prestamos", (int? empleadoId, int? sucursalId, string estado) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                // Missing ids become 0 and a missing estado becomes "ACTIVO", so a bare request
                // asks ObtenerPrestamos for the ACTIVO state.
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerPrestamos(empleadoId ?? 0, sucursalId ?? 0, estado ?? "ACTIVO")));
            });

            app.MapGet("/api/nomina/prestamos/{id}/movimientos", (int id) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                // The route id is the loan's id, and its movements come back as a table.
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerMovimientosPrestamo(id)));
            });

            app.MapPost("/api/nomina/prestamos", (PrestamoEmpleadoDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                try
                {
                    // CrearPrestamo takes the whole DTO and returns the new loan's id.
                    return Results.Ok(new IdResponseDTO { Id = NominaMovimientosPos.CrearPrestamo(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prestamos/{id}/abonar", (int id, AbonoPrestamoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                try
                {
                    // The payment date, amount, reference and observations come from the body,
                    // while the loan id comes from the route.
                    NominaMovimientosPos.AbonarPrestamo(id, dto.Fecha, dto.Importe, dto.Referencia, dto.Observaciones);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prestamos/{id}/descuento", (int id, PrestamoEmpleadoDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                try
                {
                    // PrestamoEmpleadoDTO is reused as the body, but only MontoDescuento,
                    // PeriodoId and Periodicidad are read; any other fields sent are ignored.
                    NominaMovimientosPos.CambiarDescuentoPrestamo(id, dto.MontoDescuento, dto.PeriodoId, dto.Periodicidad);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/prestamos/{id}/cancelar", (int id, MotivoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                try
                {
                    // Cancellation records the reason from MotivoRequestDTO against the route id.
                    NominaMovimientosPos.CancelarPrestamo(id, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/prestamos-diferidos", (DateTime desde, DateTime hasta) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                // Both dates are required query values; the table of deferred loans for that range
                // is returned.
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerPrestamosDiferidos(desde, hasta)));
            });

            app.MapPost("/api/nomina/prestamos-diferidos/{id}/eliminar", (int id) =>
            {
                var check = PermisosApi.Denegado("nomPrestamos");
                if (!(check is null)) return check;
                // The id here is a deferral record's id; the call is not wrapped in try/catch.
                NominaMovimientosPos.QuitarPrestamoDiferido(id);
                return Results.Ok();
            });

            // === ADELANTOS a empleado ===
            app.MapGet("/api/nomina/adelantos", (int? empleadoId, int? sucursalId, string estado) =>
            {
                var check = PermisosApi.Denegado("nomAdelantos");
                if (!(check is null)) return check;
                // Same defaults as the loan list: missing ids become 0 and a missing estado
                // becomes "ACTIVO".
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerAdelantos(empleadoId ?? 0, sucursalId ?? 0, estado ?? "ACTIVO")));
            });

            app.MapGet("/api/nomina/adelantos/{id}/movimientos", (int id) =>
            {
                var check = PermisosApi.Denegado("nomAdelantos");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerMovimientosAdelanto(id)));
            });

            app.MapPost("/api/nomina/adelantos", (AdelantoEmpleadoDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomAdelantos");
                if (!(check is null)) return check;
                try
                {
                    // CrearAdelanto takes the whole DTO and returns the new advance's id.
                    return Results.Ok(new IdResponseDTO { Id = NominaMovimientosPos.CrearAdelanto(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/adelantos/{id}/cancelar", (int id, MotivoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomAdelantos");
                if (!(check is null)) return check;
                try
                {
                    // Cancellation passes the route id and the body's reason.
                    NominaMovimientosPos.CancelarAdelanto(id, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/adelantos/{id}/revertir-prorroga", (int id) =>
            {
                var check = PermisosApi.Denegado("nomAdelantos");
                if (!(check is null)) return check;
                try
                {
                    // Only the advance id is needed to revert its extension; the route takes no
                    // body.
                    NominaMovimientosPos.RevertirProrrogaAdelanto(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // === VACACIONES y PERMISOS ===
            app.MapGet("/api/nomina/vacaciones", (int? empleadoId, int? sucursalId, string estado) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                // Vacations use the same filter defaults as loans and advances, including estado
                // "ACTIVO".
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerVacaciones(empleadoId ?? 0, sucursalId ?? 0, estado ?? "ACTIVO")));
            });

            app.MapPost("/api/nomina/vacaciones", (VacacionEmpleadoDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                try
                {
                    // The vacation DTO goes whole to CrearVacacion, which returns the new record's
                    // id.
                    return Results.Ok(new IdResponseDTO { Id = NominaMovimientosPos.CrearVacacion(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // comoTomada is a required bool from the query string, since it is not part of the
            // route template. A request without it is refused by the framework with 400.
            app.MapPost("/api/nomina/vacaciones/{id}/marcar", (int id, bool comoTomada) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                // The bool is forwarded as received, so the same route serves both values of
                // comoTomada.
                try { NominaMovimientosPos.MarcarVacacion(id, comoTomada); return Results.Ok(); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            app.MapPost("/api/nomina/vacaciones/{id}/cancelar", (int id, MotivoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                try
                {
                    // Cancellation forwards the route id and the body's reason to
                    // CancelarVacacion.
                    NominaMovimientosPos.CancelarVacacion(id, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/permisos", (int? empleadoId, int? sucursalId, string estado) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                // Leaves share the filter defaults of the other movement lists.
                return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerPermisos(empleadoId ?? 0, sucursalId ?? 0, estado ?? "ACTIVO")));
            });

            app.MapGet("/api/nomina/permisos/tipos", () =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                // The leave types are projected into TipoPermisoDTO items carrying Codigo,
                // Descripcion and ConGoce, and ToList materializes them before serialization.
                return Results.Ok(NominaMovimientosPos.TiposDePermiso()
                    .Select(t => new TipoPermisoDTO { Codigo = t.Codigo, Descripcion = t.Descripcion, ConGoce = t.ConGoce })
                    .ToList());
            });

            app.MapPost("/api/nomina/permisos", (PermisoEmpleadoDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                try
                {
                    // CrearPermiso receives the whole DTO and returns the new leave's id.
                    return Results.Ok(new IdResponseDTO { Id = NominaMovimientosPos.CrearPermiso(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/permisos/{id}/cancelar", (int id, MotivoRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomVacacionesPermisos");
                if (!(check is null)) return check;
                try
                {
                    // Leave cancellation mirrors vacation cancellation: route id plus reason from
                    // the body.
                    NominaMovimientosPos.CancelarPermiso(id, dto.Motivo);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // === REPORTES y consultas de nómina ===
            app.MapGet("/api/nomina/reportes/asistencia", (DateTime desde, DateTime hasta, int? empleadoId, int? sucursalId, bool? soloIncidencias) =>
            {
                // Every report route needs nomReportes; those exposing amounts add nomVerSueldos.
                var check = PermisosApi.Denegado("nomReportes");
                if (!(check is null)) return check;
                try
                {
                    // Optional filters become 0 or false, and the report object is returned
                    // directly. The try/catch means report errors reach the client as a 400 with
                    // the message.
                    return Results.Ok(NominaReportesPos.ReporteAsistencia(desde, hasta, empleadoId ?? 0, sucursalId ?? 0, soloIncidencias ?? false));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/reportes/asistencia-sucursal", (DateTime fecha) =>
            {
                var check = PermisosApi.Denegado("nomReportes");
                if (!(check is null)) return check;
                // The single required date selects the day for the per-branch attendance table.
                return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteAsistenciaSucursal(fecha)));
            });

            app.MapGet("/api/nomina/reportes/conceptos-ganados", (DateTime desde, DateTime hasta, int? sucursalId, int? conceptoId) =>
            {
                var check = PermisosApi.Denegado("nomReportes");
                if (!(check is null)) return check;
                // A second guard runs only after nomReportes passed, so a caller lacking both
                // permissions receives the nomReportes denial first. Both checks must succeed
                // before the report is built.
                var denegado = PermisosApi.Denegado("nomVerSueldos");
                if (!(denegado is null)) return denegado;
                // Missing branch and concept filters become 0 before the earned-concepts report is
                // built.
                return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteConceptosGanados(desde, hasta, sucursalId ?? 0, conceptoId ?? 0)));
            });

            app.MapGet("/api/nomina/reportes/nomina-sucursal", (DateTime desde, DateTime hasta) =>
            {
                var check = PermisosApi.Denegado("nomReportes");
                if (!(check is null)) return check;
                // Payroll per branch reveals pay totals, so nomVerSueldos is required in addition
                // to nomReportes.
                var denegado = PermisosApi.Denegado("nomVerSueldos");
                if (!(denegado is null)) return denegado;
                return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteNominaPorSucursal(desde, hasta)));
            });

            app.MapGet("/api/nomina/reportes/saldos-empleados", (int? sucursalId) =>
            {
                var check = PermisosApi.Denegado("nomReportes");
                if (!(check is null)) return check;
                // Employee balances are also gated by nomVerSueldos as a hard requirement.
                var denegado = PermisosApi.Denegado("nomVerSueldos");
                if (!(denegado is null)) return denegado;
                return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteSaldosEmpleados(sucursalId ?? 0)));
            });

            app.MapGet("/api/nomina/reportes/plantilla", (int? sucursalId) =>
            {
                var check = PermisosApi.Denegado("nomReportes");
                if (!(check is null)) return check;
                // The headcount report is available with nomReportes alone; salary visibility is
                // passed as a flag rather than enforced with a denial.
                return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReportePlantilla(sucursalId ?? 0, Sesion.TienePermiso("nomVerSueldos"))));
            });

            app.MapGet("/api/nomina/prenomina/{id}/empleados", (int id) =>
            {
                // Receipts use their own permission, nomRecibos, not nomReportes.
                var check = PermisosApi.Denegado("nomRecibos");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaReportesPos.ObtenerEmpleadosDePrenomina(id)));
            });

            app.MapGet("/api/nomina/prenomina/{id}/recibo/{empleadoId}/pdf", (int id, int empleadoId) =>
            {
                var check = PermisosApi.Denegado("nomRecibos");
                if (!(check is null)) return check;
                // The PDF bytes are produced for one employee within one pre-payroll.
                byte[] pdf = NominaReportesPos.ObtenerReciboPdf(id, empleadoId);
                // A null or empty byte array is treated as no receipt and returns 404.
                if (pdf is null || pdf.Length == 0) return Results.NotFound();
                // Passing a file name makes the response a download; for prenomina 12 and employee
                // 5 the name is recibo-12-5.pdf.
                return Results.File(pdf, "application/pdf", $"recibo-{id}-{empleadoId}.pdf");
            });

            app.MapGet("/api/nomina/prenomina/{id}/recibo/{empleadoId}", (int id, int empleadoId) =>
            {
                var check = PermisosApi.Denegado("nomRecibos");
                if (!(check is null)) return check;
                // The non-PDF receipt is returned as JSON, with null mapped to 404 below.
                var recibo = NominaReportesPos.ObtenerRecibo(id, empleadoId);
                if (recibo is null) return Results.NotFound();
                return Results.Ok(recibo);
            });

            // === CFDI 4.0 / nómina: emisores, sucursales, datos fiscales y timbrado ===
            app.MapGet("/api/nomina/fiscal/emisores", () =>
            {
                // All fiscal routes, including reads, require nomFiscal.
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerEmisores()));
            });

            app.MapPost("/api/nomina/fiscal/emisores", (EmisorNominaDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // The issuer DTO goes whole to GuardarEmisor, which returns the stored id.
                    return Results.Ok(new IdResponseDTO { Id = NominaFiscalPos.GuardarEmisor(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/fiscal/emisor-sucursal", () =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // Returns the table of issuer assignments per branch.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerEmisorPorSucursal()));
            });

            app.MapPost("/api/nomina/fiscal/emisor-sucursal", (EmisorSucursalRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // Links a branch to an issuer configuration using SucursalId and ConfigId from
                    // the body.
                    NominaFiscalPos.AsignarEmisorASucursal(dto.SucursalId, dto.ConfigId);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/fiscal/empleados", () =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // The fiscal employee list takes no filters.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerEmpleadosFiscal()));
            });

            app.MapGet("/api/nomina/fiscal/empleados/{id}", (int id) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // A null fiscal record for the employee becomes 404.
                var dto = NominaFiscalPos.ObtenerFiscalEmpleado(id);
                if (dto is null) return Results.NotFound();
                return Results.Ok(dto);
            });

            app.MapPost("/api/nomina/fiscal/empleados", (FiscalEmpleadoDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // Saving fiscal employee data returns an empty 200, not an id.
                    NominaFiscalPos.GuardarFiscalEmpleado(dto);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/fiscal/sbc/{empleadoId}", (int empleadoId) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // The employee's SBC history is read by the route's empleadoId.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerHistorialSbc(empleadoId)));
            });

            app.MapPost("/api/nomina/fiscal/sbc", (SbcRequestDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // Each save passes an amount and its VigenteDesde date, and the returned id
                    // identifies the new history entry.
                    return Results.Ok(new IdResponseDTO { Id = NominaFiscalPos.GuardarSbc(dto.EmpleadoId, dto.Sbc, dto.VigenteDesde) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/fiscal/mapeo", () =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // Lists the existing mappings between payroll concepts and fiscal concepts.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerMapeoConceptos()));
            });

            app.MapGet("/api/nomina/fiscal/mapeo/pendientes", () =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // Lists concepts that still have no fiscal mapping, the set the mapping save below
                // is used to fill.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerConceptosSinMapeo()));
            });

            app.MapPost("/api/nomina/fiscal/mapeo", (MapeoConceptoFiscalDTO dto) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // The mapping DTO goes whole to GuardarMapeoConcepto, which returns its id.
                    return Results.Ok(new IdResponseDTO { Id = NominaFiscalPos.GuardarMapeoConcepto(dto) });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/fiscal/catalogo", (string catalogo) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // The catalogo query value is passed unchanged to ObtenerCatalogoSat, which
                // decides which SAT catalog it names.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerCatalogoSat(catalogo)));
            });

            app.MapGet("/api/nomina/fiscal/vigencia-tablas", () =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // The result object of the fiscal table check is returned directly, not as a
                // table.
                return Results.Ok(NominaFiscalPos.VerificarVigenciaTablasFiscales());
            });

            app.MapGet("/api/nomina/fiscal/calcular", (int prenominaId, int empleadoId) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // Unlike the stamping routes, this calculation is not wrapped in try/catch, so its
                // errors do not come back as a 400 with a message.
                return Results.Ok(NominaFiscalPos.CalcularParaTimbrar(prenominaId, empleadoId));
            });

            // Both ids are required query values on this POST, not a JSON body.
            app.MapPost("/api/nomina/fiscal/timbrar", (int prenominaId, int empleadoId) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // The stamping result for one employee is returned as is; any exception
                    // becomes a 400 with its message.
                    return Results.Ok(NominaFiscalPos.TimbrarEmpleado(prenominaId, empleadoId));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/nomina/fiscal/timbrar-prenomina/{id}", (int id) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                try
                {
                    // Stamps a whole pre-payroll by its route id and returns the result object
                    // from TimbrarPrenomina.
                    return Results.Ok(NominaFiscalPos.TimbrarPrenomina(id));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/nomina/fiscal/timbres/{prenominaId}", (int prenominaId) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // Lists the stamps recorded for the given pre-payroll.
                return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerTimbres(prenominaId)));
            });

            // The stamp id binds as long, unlike the int ids used elsewhere, so values beyond the
            // int range route here.
            app.MapGet("/api/nomina/fiscal/timbres/{id}/xml", (long id) =>
            {
                var check = PermisosApi.Denegado("nomFiscal");
                if (!(check is null)) return check;
                // The XML text is returned inside TextoResponseDTO.Valor as JSON, not as a file
                // download.
                return Results.Ok(new TextoResponseDTO { Valor = NominaFiscalPos.ObtenerXmlTimbre(id) });
            });
        }
    }
}
