' Registers the human-resources HTTP API on an ASP.NET Core minimal-API WebApplication. It covers
' incident types, shifts, workday calculation, employee files, meeting minutes, statutory
' vacations, employee credits, work history and authorizations. Mapear is the only public entry
' point: it maps the incident-type routes itself and then calls the four private mappers, so every
' route exists once it returns. Each handler first asks PermisosApi.Denegado about its permission
' keys, then binds route, query or body values, fills in defaults, and hands the work to the
' matching ...Pos member. Every POST handler turns any exception into a 400 carrying the exception
' message, while several GET handlers have no Try and leave failures to the framework. Optional
' date query strings go through FechaOpcional, and the acting user's id and name are read from
' Sesion at request time.
Imports System.Globalization
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Namespace TELTAREL
''' <summary>
''' The module keeps no fields. The handlers are lambdas that read only their bound parameters and
''' Sesion, so nothing is shared between requests inside this module.
''' </summary>
Public Module RhEndpoints

    ''' <summary>
    ''' Call once while building the app and before it runs. The four private mappers are reached
    ''' only through this call. Mapping the same route and verb twice would give routing two
    ''' matching endpoints.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Unlike the shift and document-type listings, an omitted soloActivos means False here.
        ' Listar's result is also returned as is instead of going through DataTableJson.AJson.
        app.MapGet("/api/rh/incidencia-tipos",
            Function(filtro As String, soloActivos As Boolean?) As IResult
                ' A Nothing result means the request may go on. Any other value is the finished
                ' response and is returned unchanged, so a denied call does no data work. Every
                ' handler in this module opens with this same two-line check.
                Dim denegado = PermisosApi.Denegado("rhTiposIncidencia")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing filtro is sent to Listar as the empty string, never as Nothing.
                    ' Listar therefore only has to handle text.
                    Return Results.Ok(RhIncidenciaTiposPos.Listar(If(filtro, ""), If(soloActivos, False)))
                Catch ex As Exception
                    ' Whatever Listar throws, including its own validation errors, reaches the
                    ' client only as ex.Message inside ErrorResponseDTO, with status 400.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/incidencia-tipos",
            Function(dto As RhIncidenciaTipoDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhTiposIncidencia")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Guardar's returned id is wrapped in IdResponseDTO, so the client receives an
                    ' object with an Id property rather than a bare number. The other save and
                    ' create routes below that yield an id use the same shape.
                    Return Results.Ok(New IdResponseDTO With {.Id = RhIncidenciaTiposPos.Guardar(dto)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' activo is not in the route template, so minimal-API binding reads it from the query
        ' string, as in .../incidencia-tipos/7/activo?activo=false. A non-integer id segment, or
        ' an activo value that is not a Boolean, fails binding before this code runs.
        app.MapPost("/api/rh/incidencia-tipos/{id}/activo",
            Function(id As Integer, activo As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhTiposIncidencia")
                If denegado IsNot Nothing Then Return denegado
                ' activo is nullable so that a missing value gets this explicit message instead of
                ' silently becoming False. The check sits outside the Try because it touches no
                ' data.
                If Not activo.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta activo."})
                Try
                    RhIncidenciaTiposPos.CambiarActivo(id, activo.Value)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Overlapping routes are separated by ASP.NET Core route precedence, not by this call
        ' order. For example, the literal /api/rh/expediente/empleados beats
        ' /api/rh/expediente/{empleadoId} wherever each is registered.
        MapearExpediente(app)
        MapearMinutas(app)
        MapearTurnos(app)
        MapearJornadas(app)

    End Sub

    ''' <summary>
    ''' Most read routes here pass rhJornadas as well as rhTurnos to Denegado. The assignment
    ''' listing and every route that changes data pass rhTurnos alone.
    ''' </summary>
    Private Sub MapearTurnos(app As WebApplication)

        app.MapGet("/api/rh/turnos",
            Function(soloActivos As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos", "rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                ' A bare GET passes True for soloActivos, the opposite of the incident-type
                ' listing. There is no Try, so an exception from ObtenerTurnos is not turned into
                ' a 400.
                Return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerTurnos(If(soloActivos, True))))
            End Function)

        app.MapPost("/api/rh/turnos",
            Function(dto As RhTurnoDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' GuardarTurno receives the whole DTO. Whether it inserts or updates, and any
                    ' rejection, are decided there, and a thrown error surfaces as a 400.
                    Return Results.Ok(New IdResponseDTO With {.Id = RhTurnosPos.GuardarTurno(dto)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Same shape as the incident-type toggle: id from the route, activo from the query, and a
        ' 400 with "Falta activo." when activo is omitted.
        app.MapPost("/api/rh/turnos/{id}/activo",
            Function(id As Integer, activo As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos")
                If denegado IsNot Nothing Then Return denegado
                If Not activo.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta activo."})
                Try
                    RhTurnosPos.CambiarActivoTurno(id, activo.Value)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/turnos/{turnoId}/dias",
            Function(turnoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos", "rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                ' turnoId must parse as an Integer, or binding rejects the request. Any value that
                ' parses is sent to ObtenerDetalleTurno without an existence check here.
                Return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerDetalleTurno(turnoId)))
            End Function)

        ' The day is identified only by the posted RhTurnoDiaDTO, since the route carries no shift
        ' id. The DTO itself must say which shift and day it belongs to.
        app.MapPost("/api/rh/turnos/dia",
            Function(dto As RhTurnoDiaDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Called as a statement, so a successful save answers with an empty 200 and
                    ' the client learns no new id.
                    RhTurnosPos.GuardarDia(dto)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/turnos/empleados",
            Function(sucursalId As Integer?) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos", "rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                ' A missing sucursalId becomes 0 before ObtenerEmpleadosConTurno runs. The handler
                ' never checks that the branch exists.
                Return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerEmpleadosConTurno(If(sucursalId, 0))))
            End Function)

        app.MapGet("/api/rh/turnos/empleado/{empleadoId}/asignaciones",
            Function(empleadoId As Integer) As IResult
                ' Only rhTurnos is checked here, unlike the other shift read routes, which also
                ' pass rhJornadas.
                Dim denegado = PermisosApi.Denegado("rhTurnos")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(RhTurnosPos.ObtenerAsignaciones(empleadoId)))
            End Function)

        app.MapPost("/api/rh/turnos/asignar",
            Function(req As AsignarTurnoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' EmpleadoId, TurnoId and Desde are forwarded unchecked. Any rejection has to
                    ' come from AsignarTurno as an exception, which becomes a 400, and the new
                    ' assignment's id is returned on success.
                    Return Results.Ok(New IdResponseDTO With {.Id =
                        RhTurnosPos.AsignarTurno(req.EmpleadoId, req.TurnoId, req.Desde)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The route id names an assignment row, not an employee or shift. Removing an employee's
        ' shift therefore takes that row's id.
        app.MapPost("/api/rh/turnos/asignacion/{id}/quitar",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhTurnos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    RhTurnosPos.QuitarAsignacion(id)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

    Private Sub MapearJornadas(app As WebApplication)

        ' Only rhJornadas guards all four workday routes, including both the calculation and the
        ' manual correction.
        app.MapPost("/api/rh/jornadas/calcular",
            Function(req As CalcularJornadasRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The branch and date range come from the JSON body and go to Procesar without
                    ' any checks here. This differs from the GET routes below, which reject a
                    ' missing bound before calling RhJornadasPos. Procesar's result is exposed as
                    ' Id.
                    Return Results.Ok(New IdResponseDTO With {.Id = RhJornadasPos.Procesar(
                        req.SucursalId, req.Desde, req.Hasta)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/jornadas",
            Function(sucursalId As Integer?, empleadoId As Integer?,
                     desde As String, hasta As String, estado As String) As IResult
                Dim denegado = PermisosApi.Denegado("rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                ' Both bounds are required. FechaOpcional returns Nothing for a missing date and
                ' for an unparseable one alike, so either case stops the request with the same
                ' 400. A malformed date is thus reported as an uncaptured range.
                Dim dDesde = FechaOpcional(desde)
                Dim dHasta = FechaOpcional(hasta)
                If Not dDesde.HasValue OrElse Not dHasta.HasValue Then Return Results.BadRequest(
                    New ErrorResponseDTO With {.Mensaje = "Captura el rango de fechas."})
                ' Absent sucursalId, empleadoId and estado become 0, 0 and the empty string. There
                ' is no Try, so exceptions from ObtenerJornadas are not mapped to 400.
                Return Results.Ok(DataTableJson.AJson(RhJornadasPos.ObtenerJornadas(
                    If(sucursalId, 0), If(empleadoId, 0), dDesde.Value, dHasta.Value, If(estado, ""))))
            End Function)

        app.MapGet("/api/rh/jornadas/resumen",
            Function(sucursalId As Integer?, desde As String, hasta As String) As IResult
                Dim denegado = PermisosApi.Denegado("rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                Dim dDesde = FechaOpcional(desde)
                Dim dHasta = FechaOpcional(hasta)
                If Not dDesde.HasValue OrElse Not dHasta.HasValue Then Return Results.BadRequest(
                    New ErrorResponseDTO With {.Mensaje = "Captura el rango de fechas."})
                ' Same date rule as the listing above, but with no employee or status filter and
                ' no Try.
                Return Results.Ok(DataTableJson.AJson(RhJornadasPos.ObtenerResumen(
                    If(sucursalId, 0), dDesde.Value, dHasta.Value)))
            End Function)

        app.MapPost("/api/rh/jornadas/{id}/corregir",
            Function(id As Integer, req As CorregirJornadaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhJornadas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The route id names the workday record. Entrada, Salida, Estado and Motivo
                    ' are forwarded exactly as posted, and no session user is passed to
                    ' CorregirJornada.
                    RhJornadasPos.CorregirJornada(id, req.Entrada, req.Salida, req.Estado, req.Motivo)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

    '----------------------
    ' EXPEDIENTE RH
    '----------------------
    Private Sub MapearExpediente(app As WebApplication)

        'Tipos de documento.
        app.MapGet("/api/rh/documento-tipos",
            Function(soloActivos As Boolean?) As IResult
                ' The document-type catalogue is read with three keys passed to Denegado. The two
                ' routes that change it pass rhDocumentoTipos alone.
                Dim denegado = PermisosApi.Denegado("rhDocumentoTipos", "rhExpediente",
                    "rhRequisitosPuesto")
                If denegado IsNot Nothing Then Return denegado
                ' soloActivos defaults to True when omitted, as in the shift listing.
                Return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerDocumentoTipos(If(soloActivos, True))))
            End Function)

        app.MapPost("/api/rh/documento-tipos",
            Function(dto As RhDocumentoTipoDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhDocumentoTipos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' GuardarDocumentoTipo's result is returned as the Id, and its exceptions
                    ' become 400s with their message.
                    Return Results.Ok(New IdResponseDTO With {.Id = RhExpedientePos.GuardarDocumentoTipo(dto)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/documento-tipos/{id}/activo",
            Function(id As Integer, activo As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhDocumentoTipos")
                If denegado IsNot Nothing Then Return denegado
                ' Same toggle pattern as shifts and incident types: the query-string activo is
                ' required, and an omitted value gets "Falta activo.".
                If Not activo.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta activo."})
                Try
                    RhExpedientePos.CambiarActivoDocumentoTipo(id, activo.Value)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Documentos que pide cada puesto.
        app.MapGet("/api/rh/puestos/{puestoId}/requisitos",
            Function(puestoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhRequisitosPuesto")
                If denegado IsNot Nothing Then Return denegado
                ' No Try: an unknown puestoId depends on ObtenerRequisitosDePuesto, and an
                ' exception there is not mapped to 400.
                Return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerRequisitosDePuesto(puestoId)))
            End Function)

        app.MapPost("/api/rh/puestos/requisito",
            Function(req As FijarRequisitoPuestoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhRequisitosPuesto")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' One route handles a PuestoId/DocumentoTipoId pair, and the Requerido flag is
                    ' forwarded as given. No separate route exists here to remove a pair.
                    RhExpedientePos.FijarRequisitoPuesto(req.PuestoId, req.DocumentoTipoId, req.Requerido)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Expediente de un empleado y sus documentos.
        app.MapGet("/api/rh/expediente/{empleadoId}",
            Function(empleadoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                ' Reads one employee's file. The literal route /expediente/empleados below is
                ' matched before this template by route precedence.
                Return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerExpediente(empleadoId)))
            End Function)

        app.MapGet("/api/rh/expediente/empleados",
            Function(sucursalId As Integer?) As IResult
                ' This list of employees is also passed rhMinutas, so the same employee picker is
                ' guarded under both keys.
                Dim denegado = PermisosApi.Denegado("rhExpediente", "rhMinutas")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(RhExpedientePos.ObtenerEmpleadosParaExpediente(If(sucursalId, 0))))
            End Function)

        app.MapPost("/api/rh/expediente/documento",
            Function(req As GuardarDocumentoExpedienteRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The acting user's id and name are read from Sesion, not from the body.
                    ' Documento and Archivo travel together in one JSON body, and the id
                    ' GuardarDocumento returns is sent back.
                    Dim id = RhExpedientePos.GuardarDocumento(req.Documento, req.Archivo,
                        Sesion.UsuarioActualID, Sesion.NombreUsuarioActual)
                    Return Results.Ok(New IdResponseDTO With {.Id = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/expediente/documento/{documentoId}/archivo",
            Function(documentoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                Dim archivo = RhExpedientePos.ObtenerArchivo(documentoId)
                ' A document without an attachment gets a 400 rather than a 404. When present, the
                ' file is serialised as JSON through Results.Ok, not streamed as a download like
                ' the minuta PDF.
                If archivo Is Nothing Then Return Results.BadRequest(
                    New ErrorResponseDTO With {.Mensaje = "Ese documento no tiene archivo adjunto."})
                Return Results.Ok(archivo)
            End Function)

        app.MapPost("/api/rh/expediente/documento/{documentoId}/baja",
            Function(documentoId As Integer, req As BajaConMotivoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A removal records the posted Motivo and only the session user's name, not
                    ' the user id.
                    RhExpedientePos.DarDeBajaDocumento(documentoId, req.Motivo, Sesion.NombreUsuarioActual)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/expediente/pasar-a-base",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado("rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Takes no body and no filter. Whatever PasarArchivosABase returns is
                    ' serialised as is, and both the session user id and name are passed to it.
                    Return Results.Ok(RhExpedientePos.PasarArchivosABase(
                        Sesion.UsuarioActualID, Sesion.NombreUsuarioActual))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Lo que se vence o falta.
        app.MapGet("/api/rh/documentos-por-vencer",
            Function(sucursalId As Integer?, dias As Integer?, faltantes As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhDocumentosPorVencer")
                If denegado IsNot Nothing Then Return denegado
                ' Omitted filters become branch 0, dias 30 and faltantes True. A bare GET
                ' therefore sends a 30-day window with faltantes switched on.
                Return Results.Ok(DataTableJson.AJson(
                    RhExpedientePos.ObtenerDocumentosPorVencer(If(sucursalId, 0), If(dias, 30),
                    If(faltantes, True))))
            End Function)

    End Sub

    '----------------------
    ' MINUTAS
    '----------------------
    Private Sub MapearMinutas(app As WebApplication)

        app.MapGet("/api/rh/minutas",
            Function(empleadoId As Integer?, sucursalId As Integer?, desde As String,
                     hasta As String) As IResult
                ' The listing is passed rhMinutas and rhExpediente to Denegado, while the
                ' single-minuta GET below passes rhMinutas alone.
                Dim denegado = PermisosApi.Denegado("rhMinutas", "rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                ' Unlike the workday routes, the dates are optional here. A missing or unparseable
                ' desde or hasta reaches ObtenerMinutas as Nothing, so a typo in a date is
                ' indistinguishable from leaving it out.
                Return Results.Ok(DataTableJson.AJson(RhMinutasPos.ObtenerMinutas(
                    If(empleadoId, 0), If(sucursalId, 0), FechaOpcional(desde), FechaOpcional(hasta))))
            End Function)

        app.MapGet("/api/rh/minutas/{id}",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas")
                If denegado IsNot Nothing Then Return denegado
                Dim minuta = RhMinutasPos.ObtenerMinuta(id)
                ' A missing minuta is answered with 400 here, but with 404 on the PDF route below,
                ' so clients must expect different statuses for the same case.
                If minuta Is Nothing Then Return Results.BadRequest(
                    New ErrorResponseDTO With {.Mensaje = "No se encontro la minuta."})
                Return Results.Ok(minuta)
            End Function)

        app.MapGet("/api/rh/minutas/{id}/pdf",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas", "rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Loads the saved minuta first and renders that copy. A missing record and a
                    ' renderer returning Nothing both give the same 404 text.
                    Dim minuta = RhMinutasPos.ObtenerMinuta(id)
                    If minuta Is Nothing Then Return Results.NotFound(
                        New ErrorResponseDTO With {.Mensaje = "No se encontró la minuta."})
                    Dim pdf = FormatoImpresoPos.PdfMinuta(minuta)
                    If pdf Is Nothing Then Return Results.NotFound(
                        New ErrorResponseDTO With {.Mensaje = "No se encontró la minuta."})
                    ' Results.File sends the bytes as application/pdf with a download name built
                    ' from the id. For example, id 42 gives minuta-42.pdf, because VB's & turns
                    ' the Integer into text.
                    Return Results.File(pdf, "application/pdf", "minuta-" & id & ".pdf")
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/minutas/pdf",
            Function(m As RhMinutaDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Renders straight from the posted DTO and never calls GuardarMinuta, so the
                    ' minuta is not stored by printing it. OrElse stops before EmpleadoId is read
                    ' when the body is Nothing, and an EmpleadoId of 0 or less is refused. The
                    ' thrown ArgumentException is caught below and its text becomes the 400
                    ' message.
                    If m Is Nothing OrElse m.EmpleadoId <= 0 Then Throw New ArgumentException("Elige el empleado.")
                    If String.IsNullOrWhiteSpace(m.Asunto) Then Throw New ArgumentException("Captura al menos el asunto antes de imprimir.")
                    Dim pdf = FormatoImpresoPos.PdfMinuta(m)
                    ' Here PdfMinuta returning Nothing is reported as the employee not being
                    ' found, not as the minuta missing.
                    If pdf Is Nothing Then Return Results.NotFound(
                        New ErrorResponseDTO With {.Mensaje = "No se encontró el empleado."})
                    Return Results.File(pdf, "application/pdf", "minuta.pdf")
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/minutas",
            Function(m As RhMinutaDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Unlike the print route, the handler runs no EmpleadoId or Asunto check.
                    ' Validation of the stored minuta is left to GuardarMinuta, which also
                    ' receives the session user.
                    Return Results.Ok(New IdResponseDTO With {.Id = RhMinutasPos.GuardarMinuta(
                        m, Sesion.UsuarioActualID, Sesion.NombreUsuarioActual)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/minutas/{id}/escaneo",
            Function(id As Integer, archivo As RhArchivoDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The scan arrives as an RhArchivoDTO JSON body for an existing minuta id.
                    ' Whether a second upload replaces the first is decided by AdjuntarEscaneo.
                    RhMinutasPos.AdjuntarEscaneo(id, archivo)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/minutas/{id}/escaneo",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas", "rhExpediente")
                If denegado IsNot Nothing Then Return denegado
                ' Reads of the signed scan pass rhExpediente too, like the PDF route, while
                ' uploading and removal pass rhMinutas only.
                Dim archivo = RhMinutasPos.ObtenerEscaneo(id)
                If archivo Is Nothing Then Return Results.BadRequest(
                    New ErrorResponseDTO With {.Mensaje = "Esa minuta todavia no tiene el escaneo firmado adjunto."})
                Return Results.Ok(archivo)
            End Function)

        app.MapPost("/api/rh/minutas/{id}/baja",
            Function(id As Integer, req As BajaConMotivoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhMinutas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The route id names the minuta. The Motivo from the body and the session
                    ' user's name are recorded by DarDeBajaMinuta.
                    RhMinutasPos.DarDeBajaMinuta(id, req.Motivo, Sesion.NombreUsuarioActual)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Vacaciones de ley.
        app.MapGet("/api/rh/vacaciones/periodos",
            Function(empleadoId As Integer?, sucursalId As Integer?, soloConSaldo As Boolean?,
                     incluirBajas As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' GetValueOrDefault turns every omitted filter into 0 or False. A bare GET
                    ' passes no employee, no branch, soloConSaldo False and incluirBajas False.
                    Return Results.Ok(DataTableJson.AJson(RhVacacionesLeyPos.ObtenerPeriodos(
                        empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(),
                        soloConSaldo.GetValueOrDefault(), incluirBajas.GetValueOrDefault())))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/vacaciones/periodos/{id}/movimientos",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                ' The route id names a vacation period, not an employee, and there is no Try
                ' around ObtenerMovimientos.
                Return Results.Ok(DataTableJson.AJson(RhVacacionesLeyPos.ObtenerMovimientos(id)))
            End Function)

        app.MapGet("/api/rh/vacaciones/tabla",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                ' Takes no parameters and returns the whole days table that GuardarDiasDeTabla
                ' edits row by row.
                Return Results.Ok(DataTableJson.AJson(RhVacacionesLeyPos.ObtenerTablaDias()))
            End Function)

        app.MapPost("/api/rh/vacaciones/tabla/{id}",
            Function(id As Integer, req As DiasTablaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The route id picks the table row, and only Dias is taken from the body.
                    RhVacacionesLeyPos.GuardarDiasDeTabla(id, req.Dias)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/vacaciones/generar",
            Function(req As GenerarPeriodosRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' GenerarPeriodos receives SucursalId and Corte from the body, and whatever
                    ' count it returns is sent as ConteoResponseDTO.Total.
                    Return Results.Ok(New ConteoResponseDTO With {.Total =
                        RhVacacionesLeyPos.GenerarPeriodos(req.SucursalId, req.Corte)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/vacaciones/prescripciones",
            Function(req As GenerarPeriodosRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' This route shares GenerarPeriodosRequestDTO with the one above but uses only
                    ' Corte. Any SucursalId in the body is ignored here.
                    Return Results.Ok(New ConteoResponseDTO With {.Total =
                        RhVacacionesLeyPos.AplicarPrescripciones(req.Corte, Sesion.NombreUsuarioActual)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/vacaciones/consumir",
            Function(req As ConsumirVacacionesRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhVacacionesLey")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' All request fields, including VacacionEmpleadoId, are forwarded as given,
                    ' together with the session user's name. The value ConsumirDias returns is
                    ' exposed to the caller as DiasSinAplicar.
                    Return Results.Ok(New DiasRestantesResponseDTO With {.DiasSinAplicar =
                        RhVacacionesLeyPos.ConsumirDias(req.EmpleadoId, req.Dias, req.Fecha, req.Tipo,
                        req.Observaciones, Sesion.NombreUsuarioActual, req.VacacionEmpleadoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Creditos de empleados.
        app.MapGet("/api/rh/creditos",
            Function(sucursalId As Integer?, filtro As String, soloActivos As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("rhCreditos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' soloActivos defaults to False through GetValueOrDefault, and a missing
                    ' filtro becomes the empty string before Listar runs.
                    Return Results.Ok(DataTableJson.AJson(RhCreditosPos.Listar(
                        sucursalId.GetValueOrDefault(), If(filtro, ""), soloActivos.GetValueOrDefault())))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/creditos/total",
            Function(sucursalId As Integer?) As IResult
                Dim denegado = PermisosApi.Denegado("rhCreditos")
                If denegado IsNot Nothing Then Return denegado
                ' There is no Try, so an exception from ContarTodos is not turned into a 400. An
                ' omitted sucursalId is passed as 0.
                Return Results.Ok(New ConteoResponseDTO With {.Total = RhCreditosPos.ContarTodos(sucursalId.GetValueOrDefault())})
            End Function)

        app.MapPost("/api/rh/creditos",
            Function(dto As RhCreditoDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhCreditos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Guardar receives the DTO and the session user's name, and its result is
                    ' returned as the Id.
                    Return Results.Ok(New IdResponseDTO With {.Id = RhCreditosPos.Guardar(dto, Sesion.NombreUsuarioActual)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/creditos/{id}/movimientos",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhCreditos")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(RhCreditosPos.ObtenerMovimientos(id)))
            End Function)

        app.MapPost("/api/rh/creditos/{id}/retencion",
            Function(id As Integer, req As RetencionCreditoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhCreditos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The route id names the credit. Fecha, Importe, Observaciones and PrenominaId
                    ' come from the body, and the value RegistrarRetencion returns is sent as
                    ' Saldo.
                    Return Results.Ok(New SaldoResponseDTO With {.Saldo = RhCreditosPos.RegistrarRetencion(
                        id, req.Fecha, req.Importe, req.Observaciones, Sesion.NombreUsuarioActual, req.PrenominaId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/creditos/{id}/eliminar",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhCreditos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Eliminar is reached by POST to /eliminar rather than an HTTP DELETE. On
                    ' success it answers with an empty 200.
                    RhCreditosPos.Eliminar(id)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Historial laboral.
        app.MapGet("/api/rh/historial/salarios",
            Function(empleadoId As Integer) As IResult
                ' empleadoId has no route segment, so it must come from the query string. A
                ' missing or non-integer value fails binding before this check.
                Dim denegado = PermisosApi.Denegado("rhHistorialLaboral")
                If denegado IsNot Nothing Then Return denegado
                ' This is a second, independent gate: salary data needs nomVerSueldos as well as
                ' rhHistorialLaboral. The first denial found is the one returned.
                Dim sinSueldos = PermisosApi.Denegado("nomVerSueldos")
                If sinSueldos IsNot Nothing Then Return sinSueldos
                Return Results.Ok(DataTableJson.AJson(RhHistorialLaboralPos.ObtenerSalarios(empleadoId)))
            End Function)

        app.MapPost("/api/rh/historial/salarios",
            Function(dto As RhSalarioDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhHistorialLaboral")
                If denegado IsNot Nothing Then Return denegado
                Dim sinSueldos = PermisosApi.Denegado("nomVerSueldos")
                ' Writing a salary is gated exactly like reading one, so rhHistorialLaboral alone
                ' is not enough to record a salary.
                If sinSueldos IsNot Nothing Then Return sinSueldos
                Try
                    Return Results.Ok(New IdResponseDTO With {.Id = RhHistorialLaboralPos.GuardarSalario(dto, Sesion.NombreUsuarioActual)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/historial/adscripciones",
            Function(empleadoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhHistorialLaboral")
                If denegado IsNot Nothing Then Return denegado
                ' Only rhHistorialLaboral is checked. Adscription routes skip the nomVerSueldos
                ' gate that the salary and IMSS routes add.
                Return Results.Ok(DataTableJson.AJson(RhHistorialLaboralPos.ObtenerAdscripciones(empleadoId)))
            End Function)

        app.MapPost("/api/rh/historial/adscripciones",
            Function(dto As RhAdscripcionDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhHistorialLaboral")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(New IdResponseDTO With {.Id = RhHistorialLaboralPos.GuardarAdscripcion(dto, Sesion.NombreUsuarioActual)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' IMSS movements sit behind the same double gate as salaries.
        app.MapGet("/api/rh/historial/imss",
            Function(empleadoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhHistorialLaboral")
                If denegado IsNot Nothing Then Return denegado
                Dim sinSueldos = PermisosApi.Denegado("nomVerSueldos")
                If sinSueldos IsNot Nothing Then Return sinSueldos
                Return Results.Ok(DataTableJson.AJson(RhHistorialLaboralPos.ObtenerMovimientosImss(empleadoId)))
            End Function)

        app.MapPost("/api/rh/historial/imss/{empleadoId}",
            Function(empleadoId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("rhHistorialLaboral")
                If denegado IsNot Nothing Then Return denegado
                Dim sinSueldos = PermisosApi.Denegado("nomVerSueldos")
                If sinSueldos IsNot Nothing Then Return sinSueldos
                Try
                    ' There is no body, so everything beyond the employee id has to come from
                    ' GenerarMovimientoModificacionSalario itself. Its result is returned as the
                    ' new Id.
                    Return Results.Ok(New IdResponseDTO With {.Id =
                        RhHistorialLaboralPos.GenerarMovimientoModificacionSalario(empleadoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Autorizaciones.
        app.MapGet("/api/rh/autorizaciones",
            Function(estado As String, sucursalId As Integer?) As IResult
                Dim denegado = PermisosApi.Denegado("rhAutorizaciones")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing estado becomes the empty string and a missing sucursalId becomes 0
                    ' before Listar runs.
                    Return Results.Ok(DataTableJson.AJson(RhAutorizacionesPos.Listar(
                        If(estado, ""), sucursalId.GetValueOrDefault())))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/rh/autorizaciones/pendientes",
            Function(sucursalId As Integer?) As IResult
                Dim denegado = PermisosApi.Denegado("rhAutorizaciones")
                If denegado IsNot Nothing Then Return denegado
                ' Unlike the listing, this count has no Try, so an exception from ContarPendientes
                ' reaches the framework.
                Return Results.Ok(New ConteoResponseDTO With {.Total =
                    RhAutorizacionesPos.ContarPendientes(sucursalId.GetValueOrDefault())})
            End Function)

        app.MapPost("/api/rh/autorizaciones/solicitar",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado("rhAutorizaciones")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Takes no body or filter. The number CrearSolicitudesPendientes returns is
                    ' sent as Total.
                    Return Results.Ok(New ConteoResponseDTO With {.Total = RhAutorizacionesPos.CrearSolicitudesPendientes()})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/rh/autorizaciones/{id}/resolver",
            Function(id As Integer, req As ResolverAutorizacionRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("rhAutorizaciones")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Estado and Comentario come from the body. The resolving user's id and name
                    ' come from Sesion, and the route id names the authorization.
                    RhAutorizacionesPos.Resolver(id, req.Estado, req.Comentario,
                        Sesion.UsuarioActualID, Sesion.NombreUsuarioActual)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

    ''' <summary>
    ''' Turns an optional query string into Date? so callers can tell "no usable date" apart from a
    ''' real one. Nothing, empty or whitespace-only text, and text Date.TryParse cannot read all
    ''' give Nothing instead of an exception.
    ''' </summary>
    Private Function FechaOpcional(valor As String) As Date?
        If String.IsNullOrWhiteSpace(valor) Then Return Nothing
        Dim fecha As Date
        ' InvariantCulture keeps parsing independent of the server's regional settings. A
        ' year-month-day string reads the same on any machine, while slash-separated text written
        ' day first is read month first and fails whenever the day is above 12.
        If Date.TryParse(valor, CultureInfo.InvariantCulture, DateTimeStyles.None, fecha) Then Return fecha
        Return Nothing
    End Function

End Module

End Namespace
