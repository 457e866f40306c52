' Maps the HTTP routes under /api/checadores for time clocks, their synchronisation, download
' logs, linking clock IDs to employees, branch opening managers, openings, ADMS devices and
' reports. Each handler follows the same path. It first asks PermisosApi.Denegado whether the
' caller may proceed, then binds route, query or body values and delegates the work to one of the
' Pos classes. It returns the result as JSON, with DataTables converted through
' DataTableJson.AJson. Most write routes turn any exception into a 400 with ErrorResponseDTO,
' while the read routes leave errors to the host. Mapear must be called on the application during
' startup, before it begins serving requests.
Imports TELTAREL.Core
Imports TELTAREL.CoreDatos
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' The module declares no fields, and none of the lambdas registered by Mapear captures anything.
''' Each request therefore depends only on its own bound parameters and on the static Pos classes it
''' calls.
''' </summary>
Public Module ChecadoresEndpoints

    ''' <summary>
    ''' Endpoints de checadores: relojes, sincronización, bitácora, homologación,
    ''' encargados de apertura, aperturas y dispositivos ADMS; tablas como DataTableJsonDTO.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)


        ' Relojes de marcaje
        ' Lista de relojes de marcaje; incluirInactivos incluye los desactivados (por defecto false).
        app.MapGet("/api/checadores/relojes", Function(incluirInactivos As Boolean?) As IResult
                                                  ' This is the permission gate every handler opens
                                                  ' with. Denegado returns Nothing when the request
                                                  ' may go on, or a ready IResult that is handed back
                                                  ' unchanged. Here two keys are passed, and how
                                                  ' multiple keys combine is decided inside Denegado,
                                                  ' not in this module.
                                                  Dim denegado = PermisosApi.Denegado("chkRelojes", "chkDescargar")
                                                  If denegado IsNot Nothing Then Return denegado
                                                  ' An omitted incluirInactivos arrives as Nothing,
                                                  ' and GetValueOrDefault turns it into False before
                                                  ' ObtenerRelojes sees it. AJson then shapes the
                                                  ' DataTable into the JSON form shared by every table
                                                  ' route in this module.
                                                  Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerRelojes(incluirInactivos.GetValueOrDefault())))
                                              End Function)

        ' The JSON body is bound into RelojDTO. The integer GuardarReloj returns is echoed back as
        ' the Id of an IdResponseDTO, so the client learns the stored clock's id.
        app.MapPost("/api/checadores/relojes", Function(dto As RelojDTO) As IResult
                                                   Dim denegado = PermisosApi.Denegado("chkRelojes")
                                                   If denegado IsNot Nothing Then Return denegado
                                                   ' Any exception from saving becomes a 400 whose body
                                                   ' carries only ex.Message in Mensaje. This Try/Catch
                                                   ' shape repeats across most write routes below, so
                                                   ' clients read failures from that field.
                                                   Try
                                                       Return Results.Ok(New IdResponseDTO With {.Id = ChecadoresPos.GuardarReloj(dto)})
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)

        ' Elimina el reloj o lo marca inactivo; devuelve un texto con el resultado.
        app.MapPost("/api/checadores/relojes/{id}/eliminar", Function(id As Integer) As IResult
                                                                 Dim denegado = PermisosApi.Denegado("chkRelojes")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 Try
                                                                     ' The text EliminarOdesactivarReloj produces is
                                                                     ' passed through unchanged in Valor. That text is
                                                                     ' the only way the caller learns which of the two
                                                                     ' outcomes happened.
                                                                     Return Results.Ok(New TextoResponseDTO With {.Valor = ChecadoresPos.EliminarOdesactivarReloj(id)})
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                 End Try
                                                             End Function)

        ' Redes locales del servidor.
        app.MapGet("/api/checadores/redes-locales", Function() As IResult
                                                        Dim denegado = PermisosApi.Denegado("chkRelojes")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        ' String.Join places a comma and space between the
                                                        ' items RedesLocales yields, so entries A and B
                                                        ' become "A, B". An empty sequence yields an empty
                                                        ' Valor rather than an error.
                                                        Return Results.Ok(New TextoResponseDTO With {.Valor = String.Join(", ", BuscarRelojesRedPos.RedesLocales())})
                                                    End Function)

        ' Busca los relojes de marcaje en las subredes indicadas.
        app.MapPost("/api/checadores/buscar-red", Function(dto As BuscarRedRequestDTO) As IResult
                                                      Dim denegado = PermisosApi.Denegado("chkRelojes")
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' A null body is replaced by a new
                                                          ' BuscarRedRequestDTO, so reading .Redes cannot
                                                          ' raise a NullReferenceException. Buscar then
                                                          ' receives whatever Redes holds on a fresh instance,
                                                          ' and its result is returned without wrapping.
                                                          Return Results.Ok(BuscarRelojesRedPos.Buscar(If(dto, New BuscarRedRequestDTO).Redes))
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' Cambia la IP del reloj.
        app.MapPost("/api/checadores/relojes/{id}/aplicar-ip", Function(id As Integer, dto As AplicarIpRequestDTO) As IResult
                                                                   Dim denegado = PermisosApi.Denegado("chkRelojes")
                                                                   If denegado IsNot Nothing Then Return denegado
                                                                   Try
                                                                       ' AplicarIp's outcome is not used here, so success
                                                                       ' is reported by echoing the route id. The dto is
                                                                       ' forwarded whole, with no checks in this handler.
                                                                       BuscarRelojesRedPos.AplicarIp(id, dto)
                                                                       Return Results.Ok(New IdResponseDTO With {.Id = id})
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                   End Try
                                                               End Function)

        ' Sincronización: catálogo para el diálogo de descarga.
        app.MapGet("/api/checadores/relojes-para-lectura", Function() As IResult
                                                               Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               ' This read route has no Try block, like the other
                                                               ' plain GETs in the module. An exception from the
                                                               ' Pos call is therefore not turned into
                                                               ' ErrorResponseDTO and reaches the host's own error
                                                               ' handling.
                                                               Return Results.Ok(ChecadoresPos.ObtenerRelojesParaLectura())
                                                           End Function)

        ' Fecha de corte de un reloj.
        app.MapGet("/api/checadores/relojes/{id}/fecha-corte", Function(id As Integer) As IResult
                                                                   Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                                   If denegado IsNot Nothing Then Return denegado
                                                                   ' The cut-off date is wrapped in FechaResponseDTO,
                                                                   ' so the client always gets an object with a Fecha
                                                                   ' field instead of a bare value.
                                                                   Return Results.Ok(New FechaResponseDTO With {.Fecha = ChecadoresPos.FechaCorteReloj(id)})
                                                               End Function)

        ' Estado del agente de relojes.
        app.MapGet("/api/checadores/sincronizacion/estado", Function() As IResult
                                                                Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                ' The agent status object from RelojAgentePos.Estado
                                                                ' is serialised as-is, with no DataTable conversion.
                                                                Return Results.Ok(RelojAgentePos.Estado())
                                                            End Function)

        ' Sincroniza un reloj (relojId > 0, desde la fecha indicada) o todos los relojes.
        app.MapPost("/api/checadores/sincronizar", Function(relojId As Integer?, desde As DateTime?) As IResult
                                                       Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                       If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           ' GetValueOrDefault makes a missing relojId count as
                                                           ' 0, so null, zero and negative values all fall
                                                           ' through to SincronizarTodos, where desde is
                                                           ' ignored. For example, relojId=7 with a desde value
                                                           ' syncs only clock 7 from that date, while desde
                                                           ' alone syncs every clock.
                                                           If relojId.GetValueOrDefault() > 0 Then
                                                               ' The single-clock result is wrapped in the same
                                                               ' ResultadoSincronizacionDTO that SincronizarTodos
                                                               ' returns, so clients parse one response shape
                                                               ' either way. This relies on New leaving Relojes as
                                                               ' a list that Add can append to.
                                                               Dim resultado As New ResultadoSincronizacionDTO()
                                                               ' relojId.Value cannot throw here, because the test
                                                               ' above already proved a value is present. desde is
                                                               ' passed still nullable, so SincronizarReloj decides
                                                               ' what a missing start date means.
                                                               resultado.Relojes.Add(RelojAgentePos.SincronizarReloj(relojId.Value, desde))
                                                               Return Results.Ok(resultado)
                                                           End If
                                                           Return Results.Ok(RelojAgentePos.SincronizarTodos())
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        ' Lee la hora del reloj.
        app.MapGet("/api/checadores/relojes/{id}/hora", Function(id As Integer) As IResult
                                                            Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Try
                                                                ' Failures from LeerHoraReloj come back as a 400
                                                                ' with the exception text, the same way as the
                                                                ' adjust-time route below.
                                                                Return Results.Ok(RelojAgentePos.LeerHoraReloj(id))
                                                            Catch ex As Exception
                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        ' Pone la hora del servidor en el reloj.
        app.MapPost("/api/checadores/relojes/{id}/ajustar-hora", Function(id As Integer) As IResult
                                                                     Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                                     If denegado IsNot Nothing Then Return denegado
                                                                     Try
                                                                         ' Whatever AjustarHoraReloj returns is serialised
                                                                         ' directly, with no response DTO around it.
                                                                         Return Results.Ok(RelojAgentePos.AjustarHoraReloj(id))
                                                                     Catch ex As Exception
                                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                     End Try
                                                                 End Function)

        ' Guarda las checadas descargadas de los relojes.
        app.MapPost("/api/checadores/lecturas", Function(dto As RelojLecturaRequestDTO) As IResult
                                                    Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                    If denegado IsNot Nothing Then Return denegado
                                                    Try
                                                        ' Only dto.Lecturas is forwarded, and
                                                        ' GuardarLecturas's result is returned as-is. A dto
                                                        ' of Nothing would throw on the member access inside
                                                        ' the Try and end as a 400.
                                                        Return Results.Ok(ChecadoresPos.GuardarLecturas(dto.Lecturas))
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        ' Sincroniza el padrón de usuarios del reloj.
        app.MapPost("/api/checadores/padron", Function(dto As PadronRelojRequestDTO) As IResult
                                                  Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                  If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' The clock id and employee list come from the body.
                                                      ' The integer SincronizarPadronReloj returns is
                                                      ' reported as Total in ConteoResponseDTO.
                                                      Return Results.Ok(New ConteoResponseDTO With {.Total = ChecadoresPos.SincronizarPadronReloj(dto.RelojId, dto.Empleados)})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Registra una checada manual con su motivo.
        app.MapPost("/api/checadores/checada-manual", Function(dto As ChecadaManualRequestDTO) As IResult
                                                          ' Manual punches are gated by chkConsulta, the same
                                                          ' key as the punch listings, not by chkDescargar
                                                          ' like the download routes above.
                                                          Dim denegado = PermisosApi.Denegado("chkConsulta")
                                                          If denegado IsNot Nothing Then Return denegado
                                                          Try
                                                              ' The new record's id comes back in
                                                              ' IdLargoResponseDTO, matching the Long id taken by
                                                              ' the punch delete route below. All four body fields
                                                              ' are forwarded without checks in this handler.
                                                              Return Results.Ok(New IdLargoResponseDTO With {.Id = ChecadoresPos.RegistrarChecadaManual(dto.EmpleadoId, dto.FechaHora, dto.TipoMarca, dto.Motivo)})
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        ' Bitácora de descargas en el rango de fechas.
        app.MapGet("/api/checadores/bitacora-descargas", Function(desde As Date, hasta As Date) As IResult
                                                             ' desde and hasta are non-nullable Date parameters,
                                                             ' so ASP.NET Core rejects a request missing either
                                                             ' one before this lambda runs. The ADMS integrate
                                                             ' route instead takes nullable dates and checks them
                                                             ' itself.
                                                             Dim denegado = PermisosApi.Denegado("chkReportes")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerBitacoraDescargas(desde, hasta)))
                                                         End Function)

        ' Empleados de un reloj con los ID de checador (para homologar); soloSinHomologar filtra a los pendientes.
        app.MapGet("/api/checadores/empleados-reloj", Function(relojId As Integer?, soloSinHomologar As Boolean?) As IResult
                                                          Dim denegado = PermisosApi.Denegado("chkHomologar")
                                                          If denegado IsNot Nothing Then Return denegado
                                                          ' An omitted relojId becomes 0 and an omitted
                                                          ' soloSinHomologar becomes False before they reach
                                                          ' ObtenerEmpleadosReloj. What clock id 0 selects is
                                                          ' decided there.
                                                          Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerEmpleadosReloj(relojId.GetValueOrDefault(), soloSinHomologar.GetValueOrDefault())))
                                                      End Function)

        ' Homologación manual: vincula el ID de checador con el empleado; devuelve un conteo.
        app.MapPost("/api/checadores/homologar", Function(dto As HomologarRequestDTO) As IResult
                                                     Dim denegado = PermisosApi.Denegado("chkHomologar")
                                                     If denegado IsNot Nothing Then Return denegado
                                                     Try
                                                         ' EmpleadoRelojId and EmpleadoId from the body are
                                                         ' passed in that order to Homologar, and its integer
                                                         ' result is reported as Total.
                                                         Return Results.Ok(New ConteoResponseDTO With {.Total = ChecadoresPos.Homologar(dto.EmpleadoRelojId, dto.EmpleadoId)})
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        ' Deshace la homologación de un ID enrolado.
        app.MapPost("/api/checadores/deshomologar/{id}", Function(id As Integer) As IResult
                                                             Dim denegado = PermisosApi.Denegado("chkHomologar")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' DeshacerHomologacion returns nothing, so success
                                                                 ' is a bare 200 with no body, while failures still
                                                                 ' carry Mensaje.
                                                                 ChecadoresPos.DeshacerHomologacion(id)
                                                                 Return Results.Ok()
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        ' Homologaciones sugeridas para revisión.
        app.MapGet("/api/checadores/homologaciones-sugeridas", Function() As IResult
                                                                   Dim denegado = PermisosApi.Denegado("chkHomologar")
                                                                   If denegado IsNot Nothing Then Return denegado
                                                                   ' Suggestions are computed by SugerirHomologaciones
                                                                   ' on each request and take no parameters, so the
                                                                   ' whole suggestion table is returned every time.
                                                                   Return Results.Ok(DataTableJson.AJson(ChecadoresPos.SugerirHomologaciones()))
                                                               End Function)

        ' Homologación automática.
        app.MapPost("/api/checadores/homologar-automatico", Function(relojId As Integer?) As IResult
                                                                Dim denegado = PermisosApi.Denegado("chkHomologar")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' HomologarAutomatico returns a five-item tuple, and
                                                                    ' an omitted relojId reaches it as 0. The first four
                                                                    ' items are copied in order into Analizados,
                                                                    ' Vinculados, Creados and ChecadasDevueltas, so
                                                                    ' reordering the tuple would silently swap these
                                                                    ' counts.
                                                                    Dim r = ChecadoresPos.HomologarAutomatico(relojId.GetValueOrDefault())
                                                                    Dim res As New HomologacionAutomaticaResponseDTO With {.Analizados = r.Item1, .Vinculados = r.Item2, .Creados = r.Item3, .ChecadasDevueltas = r.Item4}
                                                                    ' The fifth item is a sequence of three-item tuples,
                                                                    ' each mapped to an EnrolamientoSinResolverDTO as
                                                                    ' number, name and reason. ToList materialises it,
                                                                    ' so two unresolved entries give a SinResolver list
                                                                    ' of two objects.
                                                                    res.SinResolver = r.Item5.Select(Function(s) New EnrolamientoSinResolverDTO With {.Numero = s.Item1, .Nombre = s.Item2, .Motivo = s.Item3}).ToList()
                                                                    Return Results.Ok(res)
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' Checadas del reloj; soloSinResolver trae las pendientes de homologar.
        app.MapGet("/api/checadores/checadas", Function(desde As Date, hasta As Date, empleadoId As Integer?, sucursalId As Integer?, soloSinResolver As Boolean?) As IResult
                                                   Dim denegado = PermisosApi.Denegado("chkConsulta")
                                                   If denegado IsNot Nothing Then Return denegado
                                                   ' The arguments reach ObtenerChecadas in this order:
                                                   ' dates, then employee, then branch, then the flag.
                                                   ' Every omitted nullable filter collapses to 0 or
                                                   ' False.
                                                   Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerChecadas(desde, hasta, empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), soloSinResolver.GetValueOrDefault())))
                                               End Function)

        ' Checadas por empleado, filtradas por estado.
        app.MapGet("/api/checadores/checadas-por-empleado", Function(desde As Date, hasta As Date, empleadoId As Integer?, sucursalId As Integer?, estado As String) As IResult
                                                                Dim denegado = PermisosApi.Denegado("chkConsulta")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                ' Only ArgumentException is caught, so just that
                                                                ' type becomes a 400 here, and any other exception
                                                                ' escapes the handler. estado arrives as a raw
                                                                ' string and is Nothing when omitted.
                                                                Try
                                                                    ' ObtenerChecadasPorEmpleado takes sucursalId before
                                                                    ' empleadoId, the reverse of ObtenerChecadas above.
                                                                    ' Keep that order when editing either call.
                                                                    Return Results.Ok(DataTableJson.AJson(ChecadasEmpleadoPos.ObtenerChecadasPorEmpleado(sucursalId.GetValueOrDefault(), empleadoId.GetValueOrDefault(), desde, hasta, estado)))
                                                                Catch ex As ArgumentException
                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' Elimina una checada con motivo.
        app.MapPost("/api/checadores/checadas/{id}/eliminar", Function(id As Long, dto As MotivoRequestDTO) As IResult
                                                                  Dim denegado = PermisosApi.Denegado("chkConsulta")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ChecadoresPos.EliminarChecada(id, dto.Motivo)
                                                                      Return Results.Ok()
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        ' Encargados de apertura de una sucursal.
        app.MapGet("/api/checadores/encargados-apertura/{sucursalId}", Function(sucursalId As Integer) As IResult
                                                                           ' The same two permission keys guard all three
                                                                           ' opening-manager routes, so read, save and remove
                                                                           ' share one access rule.
                                                                           Dim denegado = PermisosApi.Denegado("chkConsulta", "nomConfigSucursal")
                                                                           If denegado IsNot Nothing Then Return denegado
                                                                           Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerEncargadosApertura(sucursalId)))
                                                                       End Function)

        ' Guarda un encargado de apertura de la sucursal.
        app.MapPost("/api/checadores/encargados-apertura", Function(dto As EncargadoAperturaRequestDTO) As IResult
                                                               Dim denegado = PermisosApi.Denegado("chkConsulta", "nomConfigSucursal")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Try
                                                                   ' Activo is forwarded exactly as sent, so this one
                                                                   ' call stores a manager either as active or as
                                                                   ' inactive.
                                                                   ChecadoresPos.GuardarEncargadoApertura(dto.SucursalId, dto.EmpleadoId, dto.Activo)
                                                                   Return Results.Ok()
                                                               Catch ex As Exception
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)

        ' Quita un encargado de apertura.
        app.MapPost("/api/checadores/encargados-apertura/{id}/eliminar", Function(id As Integer) As IResult
                                                                             Dim denegado = PermisosApi.Denegado("chkConsulta", "nomConfigSucursal")
                                                                             If denegado IsNot Nothing Then Return denegado
                                                                             ' Unlike the neighbouring write routes, there is no
                                                                             ' Try here. An exception from
                                                                             ' QuitarEncargadoApertura is not mapped to
                                                                             ' ErrorResponseDTO, and success is a bare 200.
                                                                             ChecadoresPos.QuitarEncargadoApertura(id)
                                                                             Return Results.Ok()
                                                                         End Function)

        ' Aperturas por rango de fechas y sucursal.
        app.MapGet("/api/checadores/aperturas", Function(desde As Date, hasta As Date, sucursalId As Integer?) As IResult
                                                    Dim denegado = PermisosApi.Denegado("chkConsulta")
                                                    If denegado IsNot Nothing Then Return denegado
                                                    ' An omitted sucursalId reaches ObtenerAperturas as
                                                    ' 0. The dates are required and bound by the
                                                    ' framework.
                                                    Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerAperturas(desde, hasta, sucursalId.GetValueOrDefault())))
                                                End Function)

        ' Dispositivos ADMS.
        app.MapGet("/api/checadores/adms", Function() As IResult
                                               ' Three permission keys are passed, the widest set
                                               ' in the module, because the device list is shared
                                               ' by report, download and clock-admin screens as far
                                               ' as Denegado allows.
                                               Dim denegado = PermisosApi.Denegado("chkReportes", "chkDescargar", "chkRelojes")
                                               If denegado IsNot Nothing Then Return denegado
                                               Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerDispositivosAdms()))
                                           End Function)

        ' Vincula un dispositivo ADMS al reloj de marcaje.
        app.MapPost("/api/checadores/adms/vincular", Function(dto As VincularAdmsRequestDTO) As IResult
                                                         Dim denegado = PermisosApi.Denegado("chkRelojes")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             ChecadoresPos.VincularDispositivoAdms(dto.DispositivoId, dto.RelojId)
                                                             ' OlvidarEsquemas runs only after
                                                             ' VincularDispositivoAdms returned without throwing.
                                                             ' If linking fails, control jumps to the Catch and
                                                             ' this call is skipped.
                                                             AdmsReceptorPos.OlvidarEsquemas()
                                                             Return Results.Ok()
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        ' Integra a la tabla de checadas las marcas ADMS en el rango indicado.
        app.MapPost("/api/checadores/adms/integrar", Function(desde As Date?, hasta As Date?) As IResult
                                                         Dim denegado = PermisosApi.Denegado("chkDescargar")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         ' The dates are nullable, so this handler rather
                                                         ' than model binding reports their absence, using
                                                         ' its own message. Both are still required before
                                                         ' any integration runs.
                                                         If Not desde.HasValue OrElse Not hasta.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan desde y hasta."})
                                                         Try
                                                             ' .Value is read only after the check above has
                                                             ' ensured both dates exist. The integer
                                                             ' IntegrarChecadasAdms returns is reported as Total.
                                                             Return Results.Ok(New ConteoResponseDTO With {.Total = ChecadoresPos.IntegrarChecadasAdms(desde.Value, hasta.Value)})
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        ' Tipos de empleado para el catálogo.
        app.MapGet("/api/checadores/tipos-empleado", Function() As IResult
                                                         ' This catalogue is gated by a clock key and an
                                                         ' employee key, so it serves both areas under
                                                         ' whatever rule Denegado applies.
                                                         Dim denegado = PermisosApi.Denegado("chkRelojes", "nomEmpleados")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Return Results.Ok(DataTableJson.AJson(ChecadoresPos.ObtenerTiposEmpleado()))
                                                     End Function)

        ' Reportes de los checadores (solo lectura; comparten DataTableJson).
        ' Checadas por reloj en el rango de fechas.
        app.MapGet("/api/checadores/reportes/por-reloj", Function(desde As Date, hasta As Date) As IResult
                                                             Dim denegado = PermisosApi.Denegado("chkReportes")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             ' The report routes delegate to NominaReportesPos
                                                             ' rather than ChecadoresPos and all require
                                                             ' chkReportes. None of them has a Try, so their
                                                             ' errors are left to the host.
                                                             Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteChecadasPorReloj(desde, hasta)))
                                                         End Function)

        ' Checadas en otra sucursal en el rango de fechas.
        app.MapGet("/api/checadores/reportes/otra-sucursal", Function(desde As Date, hasta As Date) As IResult
                                                                 Dim denegado = PermisosApi.Denegado("chkReportes")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 ' As with the other dated reports, desde and hasta
                                                                 ' are required by binding, and the table is passed
                                                                 ' through AJson unchanged.
                                                                 Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteChecadasEnOtraSucursal(desde, hasta)))
                                                             End Function)

        ' Reporte de homologación de empleados.
        app.MapGet("/api/checadores/reportes/homologacion", Function() As IResult
                                                                Dim denegado = PermisosApi.Denegado("chkReportes")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                ' This report takes no parameters, so the full
                                                                ' homologation report is rebuilt and returned on
                                                                ' each call.
                                                                Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteHomologacion()))
                                                            End Function)

    End Sub

End Module
End Namespace
