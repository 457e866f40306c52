/*
 * Registers the time-clock HTTP API on a WebApplication, covering clocks, downloaded readings,
 * clock rosters, matching clock employees to payroll employees, manual and deleted punches, branch
 * opening supervisors, ADMS devices and reports. Every handler follows the same pattern. It first
 * calls PermisosApi.Denegado with the permission keys for its route, and if that returns a result,
 * it sends that result back unchanged. Otherwise it calls one static method of ChecadoresPos or
 * NominaReportesPos and answers 200, carrying the return value when there is one. Most POST
 * handlers catch any exception and turn its message into a 400 with ErrorResponseDTO, while every
 * GET handler and the supervisor removal let exceptions leave the handler. No state is kept here,
 * so Mapear only has to run once during startup.
 */
using System;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic.CompilerServices;
using TELTAREL;

namespace TELTAREL;

/// <summary>
/// Container for the static Mapear method only; it has no instance members, so nothing here ever
/// needs an instance.
/// </summary>
public sealed class ChecadoresEndpoints
{
    /// <summary>
    /// Maps 27 routes, all under /api/checadores, each as an inline lambda with its own permission
    /// check. Deletions use POST routes ending in /eliminar rather than the DELETE verb. Calling
    /// this twice would map every pattern twice.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // incluirInactivos binds from the query string; when the parameter is omitted it stays
        // null.
        app.MapGet("/api/checadores/relojes", (bool? incluirInactivos) =>
        {
            IResult num;
            // Both keys go to Denegado in one call; how the two keys combine is decided inside
            // PermisosApi, not here.
            IResult result = PermisosApi.Denegado(new[] { "chkRelojes", "chkDescargar" });
            // A non-null value is a finished response, so it is returned as is and the data call
            // below never runs. This guard sits at the top of every handler in the file.
            if (result is not null)
            {
                num = result;
            }
            else
            {
                // GetValueOrDefault turns an omitted flag into false. For example,
                // ?incluirInactivos=true passes true, and no parameter passes false.
                var dt = ChecadoresPos.ObtenerRelojes(incluirInactivos.GetValueOrDefault());
                // The DataTable is passed through DataTableJson.AJson, and whatever that returns
                // becomes the 200 body.
                num = Results.Ok(DataTableJson.AJson(dt));
            }

            return num;
        });
        // The RelojDTO comes from the JSON request body. The id that GuardarReloj returns is sent
        // back inside IdResponseDTO.Id.
        app.MapPost("/api/checadores/relojes",
            (RelojDTO dto) =>
            {
                IResult iResult;
                // checked only affects integer arithmetic written directly inside this block,
                // which contains none. It does not extend into ChecadoresPos methods.
                checked
                {
                    IResult result = PermisosApi.Denegado("chkRelojes");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        // Any exception from the save is caught here, so the client gets a 400
                        // instead of an unhandled error.
                        try
                        {
                            var id = ChecadoresPos.GuardarReloj(dto);
                            iResult = Results.Ok(new IdResponseDTO
                            {
                                Id = id
                            });
                        }
                        catch (Exception ex)
                        {
                            // SetProjectError stores the exception in the Visual Basic runtime's
                            // Err state. ClearProjectError below resets that state once the
                            // response has been built, so the state does not outlive the catch.
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            // The exception's own Message text, whatever layer raised it, becomes
                            // the Mensaje of the 400 body.
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // The {id} segment must parse as an int, otherwise binding fails before the handler runs.
        // The same write permission as the save route is required.
        app.MapPost("/api/checadores/relojes/{id}/eliminar",
            (int id) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkRelojes");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            // The string returned by EliminarOdesactivarReloj is passed through
                            // untouched in TextoResponseDTO.Valor, so the client receives the data
                            // layer's own wording.
                            var valor = ChecadoresPos.EliminarOdesactivarReloj(id);
                            iResult = Results.Ok(new TextoResponseDTO
                            {
                                Valor = valor
                            });
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // Unlike the table routes, this one does not go through DataTableJson.AJson. The object
        // from ObtenerRelojesParaLectura is serialized directly by the framework.
        app.MapGet("/api/checadores/relojes-para-lectura", () =>
        {
            IResult num;
            IResult result = PermisosApi.Denegado("chkDescargar");
            if (result is not null)
            {
                num = result;
            }
            else
            {
                num = Results.Ok(ChecadoresPos.ObtenerRelojesParaLectura());
            }

            return num;
        });
        // This route has no try block, so an exception from FechaCorteReloj leaves the handler
        // instead of becoming an ErrorResponseDTO.
        app.MapGet("/api/checadores/relojes/{id}/fecha-corte",
            (int id) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkDescargar");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    // The value from FechaCorteReloj is wrapped as FechaResponseDTO.Fecha rather
                    // than returned bare.
                    num = Results.Ok(new FechaResponseDTO
                    {
                        Fecha = ChecadoresPos.FechaCorteReloj(id)
                    });
                }

                return num;
            });
        // Only the Lecturas member of the request body is used. Whatever GuardarLecturas returns
        // is sent back unchanged as the 200 payload.
        app.MapPost("/api/checadores/lecturas",
            (RelojLecturaRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkDescargar");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            var payload = ChecadoresPos.GuardarLecturas(dto.Lecturas);
                            iResult = Results.Ok(payload);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // The roster sync takes the clock id and the employee list from the same body. The count
        // it returns comes back as ConteoResponseDTO.Total.
        app.MapPost("/api/checadores/padron",
            (PadronRelojRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkDescargar");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            var total = ChecadoresPos.SincronizarPadronReloj(dto.RelojId, dto.Empleados);
                            iResult = Results.Ok(new ConteoResponseDTO
                            {
                                Total = total
                            });
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // A manual punch is guarded by chkConsulta, not the download permission. The four DTO
        // fields are passed to the data layer in order: employee, timestamp, mark type, reason.
        app.MapPost("/api/checadores/checada-manual",
            (ChecadaManualRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkConsulta");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            var oidManual = ChecadoresPos.RegistrarChecadaManual(dto.EmpleadoId, dto.FechaHora, dto.TipoMarca, dto.Motivo);
                            // The id is wrapped in IdLargoResponseDTO, the long-id response shape,
                            // rather than IdResponseDTO.
                            iResult = Results.Ok(new IdLargoResponseDTO
                            {
                                Id = oidManual
                            });
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // desde and hasta are required DateTime query values, so a request missing either one, or
        // sending one that does not parse, is rejected by the framework before this lambda runs.
        app.MapGet("/api/checadores/bitacora-descargas",
            (DateTime desde, DateTime hasta) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkReportes");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var dt = ChecadoresPos.ObtenerBitacoraDescargas(desde, hasta);
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // Both filters are optional. An omitted relojId reaches ObtenerEmpleadosReloj as 0, and an
        // omitted soloSinHomologar reaches it as false.
        app.MapGet("/api/checadores/empleados-reloj",
            (int? relojId, bool? soloSinHomologar) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkHomologar");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    int valueOrDefault = relojId.GetValueOrDefault();
                    var dt = ChecadoresPos.ObtenerEmpleadosReloj(valueOrDefault, soloSinHomologar.GetValueOrDefault());
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // The body names a clock-side employee id and a payroll employee id. The count from
        // Homologar is returned as Total.
        app.MapPost("/api/checadores/homologar",
            (HomologarRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkHomologar");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            var total = ChecadoresPos.Homologar(dto.EmpleadoRelojId, dto.EmpleadoId);
                            iResult = Results.Ok(new ConteoResponseDTO
                            {
                                Total = total
                            });
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // Here the id is the final path segment, unlike the /{id}/eliminar routes. On success the
        // 200 has no body.
        app.MapPost("/api/checadores/deshomologar/{id}",
            (int id) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkHomologar");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            ChecadoresPos.DeshacerHomologacion(id);
                            iResult = Results.Ok();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // There are no inputs, so ChecadoresPos.SugerirHomologaciones decides the whole result on
        // its own.
        app.MapGet("/api/checadores/homologaciones-sugeridas",
            () =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkHomologar");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var dt = ChecadoresPos.SugerirHomologaciones();
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // relojId is read from the query string even though this is a POST, and an omitted value
        // becomes 0.
        app.MapPost("/api/checadores/homologar-automatico",
            (int? relojId) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkHomologar");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            // The five-element tuple is unpacked by position. The first four ints
                            // fill Analizados, Vinculados, Creados and ChecadasDevueltas in that
                            // order, so reordering the tuple in ChecadoresPos would silently
                            // mislabel the counts.
                            var (item, item2, item3, item4, collection) = ChecadoresPos.HomologarAutomatico(relojId.GetValueOrDefault());
                            var homologacionAutomaticaResponseDto = new HomologacionAutomaticaResponseDTO
                            {
                                Analizados = item,
                                Vinculados = item2,
                                Creados = item3,
                                ChecadasDevueltas = item4
                            };
                            var homologacionAutomaticaResponseDto2 = homologacionAutomaticaResponseDto;
                            var collection2 = collection;
                            // Each unresolved entry is an (int, string, string) tuple mapped by
                            // position. For example, an entry of (15, name, reason) becomes Numero
                            // 15, Nombre name and Motivo reason.
                            Func<ValueTuple<int, string, string>, EnrolamientoSinResolverDTO> func = s => new EnrolamientoSinResolverDTO
                            {
                                Numero = s.Item1,
                                Nombre = s.Item2,
                                Motivo = s.Item3
                            };

                            // ToList builds the list once, so SinResolver holds a concrete list
                            // when the response is serialized rather than a deferred query over
                            // the tuple collection.
                            homologacionAutomaticaResponseDto2.SinResolver = collection2.Select(func).ToList();
                            iResult = Results.Ok(homologacionAutomaticaResponseDto);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // Three filters are optional. An omitted empleadoId or sucursalId arrives as 0, and an
        // omitted soloSinResolver arrives as false. The date range is required.
        app.MapGet("/api/checadores/checadas",
            (DateTime desde, DateTime hasta, int? empleadoId, int? sucursalId, bool? soloSinResolver) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkConsulta");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    int valueOrDefault = empleadoId.GetValueOrDefault();
                    var valueOrDefault2 = sucursalId.GetValueOrDefault();
                    var dt = ChecadoresPos.ObtenerChecadas(desde, hasta, valueOrDefault, valueOrDefault2, soloSinResolver.GetValueOrDefault());
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // The punch id binds as a long from the path. The reason for the deletion comes from the
        // MotivoRequestDTO body, and both are passed to EliminarChecada.
        app.MapPost("/api/checadores/checadas/{id}/eliminar",
            (long id, MotivoRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkConsulta");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            ChecadoresPos.EliminarChecada(id, dto.Motivo);
                            iResult = Results.Ok();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // sucursalId is a required int path segment. This read uses the chkConsulta permission,
        // like the other supervisor routes.
        app.MapGet("/api/checadores/encargados-apertura/{sucursalId}",
            (int sucursalId) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkConsulta");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var dt = ChecadoresPos.ObtenerEncargadosApertura(sucursalId);
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // The body fields SucursalId, EmpleadoId and Activo are passed straight to
        // GuardarEncargadoApertura. On success the 200 has no body.
        app.MapPost("/api/checadores/encargados-apertura",
            (EncargadoAperturaRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkConsulta");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            ChecadoresPos.GuardarEncargadoApertura(dto.SucursalId, dto.EmpleadoId, dto.Activo);
                            iResult = Results.Ok();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // This is the only POST here without a try block, so an exception from
        // QuitarEncargadoApertura is not converted into a 400 with ErrorResponseDTO and leaves the
        // handler.
        app.MapPost("/api/checadores/encargados-apertura/{id}/eliminar",
            (int id) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkConsulta");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    ChecadoresPos.QuitarEncargadoApertura(id);
                    num = Results.Ok();
                }

                return num;
            });
        // The date range is required. An omitted sucursalId is passed to ObtenerAperturas as 0.
        app.MapGet("/api/checadores/aperturas",
            (DateTime desde, DateTime hasta, int? sucursalId) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkConsulta");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var valueOrDefault = sucursalId.GetValueOrDefault();
                    var dt = ChecadoresPos.ObtenerAperturas(desde, hasta, valueOrDefault);
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // Listing ADMS devices is guarded by chkReportes, while linking them below requires
        // chkRelojes.
        app.MapGet("/api/checadores/adms", () =>
        {
            IResult num;
            IResult result = PermisosApi.Denegado("chkReportes");
            if (result is not null)
            {
                num = result;
            }
            else
            {
                var dt = ChecadoresPos.ObtenerDispositivosAdms();
                num = Results.Ok(DataTableJson.AJson(dt));
            }

            return num;
        });
        // The body supplies a device id and a clock id. VincularDispositivoAdms receives them in
        // that order, and the 200 has no body.
        app.MapPost("/api/checadores/adms/vincular",
            (VincularAdmsRequestDTO dto) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkRelojes");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            ChecadoresPos.VincularDispositivoAdms(dto.DispositivoId, dto.RelojId);
                            iResult = Results.Ok();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // desde and hasta bind from the query string on this POST. The number returned by
        // IntegrarChecadasAdms is sent back as Total.
        app.MapPost("/api/checadores/adms/integrar",
            (DateTime desde, DateTime hasta) =>
            {
                IResult iResult;
                checked
                {
                    IResult result = PermisosApi.Denegado("chkDescargar");
                    if (result is not null)
                    {
                        iResult = result;
                    }
                    else
                    {
                        try
                        {
                            var total = ChecadoresPos.IntegrarChecadasAdms(desde, hasta);
                            iResult = Results.Ok(new ConteoResponseDTO
                            {
                                Total = total
                            });
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            var ex2 = ex;
                            iResult = Results.BadRequest(new ErrorResponseDTO
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }

                    return iResult;
                }
            });
        // Two keys are checked here, chkRelojes and nomEmpleados, and the combination rule is
        // again left to PermisosApi.
        app.MapGet("/api/checadores/tipos-empleado", () =>
        {
            IResult num;
            IResult result = PermisosApi.Denegado("chkRelojes", "nomEmpleados");
            if (result is not null)
            {
                num = result;
            }
            else
            {
                var dt = ChecadoresPos.ObtenerTiposEmpleado();
                num = Results.Ok(DataTableJson.AJson(dt));
            }

            return num;
        });
        // The three report routes call NominaReportesPos instead of ChecadoresPos but share the
        // chkReportes guard and the DataTableJson.AJson output.
        app.MapGet("/api/checadores/reportes/por-reloj",
            (DateTime desde, DateTime hasta) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkReportes");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var dt = NominaReportesPos.ReporteChecadasPorReloj(desde, hasta);
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // This has the same shape as the per-clock report. Only the NominaReportesPos method
        // differs, and the date range is required.
        app.MapGet("/api/checadores/reportes/otra-sucursal",
            (DateTime desde, DateTime hasta) =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkReportes");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var dt = NominaReportesPos.ReporteChecadasEnOtraSucursal(desde, hasta);
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
        // The homologation report takes no parameters, so no date range or clock filter reaches
        // ReporteHomologacion.
        app.MapGet("/api/checadores/reportes/homologacion",
            () =>
            {
                IResult num;
                IResult result = PermisosApi.Denegado("chkReportes");
                if (result is not null)
                {
                    num = result;
                }
                else
                {
                    var dt = NominaReportesPos.ReporteHomologacion();
                    num = Results.Ok(DataTableJson.AJson(dt));
                }

                return num;
            });
    }
}
