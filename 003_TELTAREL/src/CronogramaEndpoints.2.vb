' Registers four routes that read, trace, discard and reschedule pending documents for a module
' taken from the URL. Every handler answers 401 when UsuarioActualID is 0. It then checks a
' permission whose name CronogramaPos derives from the module: PermisoVer for reads and
' PermisoReprogramar for changes. Any exception from CronogramaPos becomes a 400 carrying its
' message. The two write routes also reject a missing body or a DocumentoId of zero or below
' before touching CronogramaPos.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
''' <summary>
''' Cronograma de pendientes: lectura, reprogramación y descarte de los
''' documentos pendientes de las distintas áreas. Las reglas de negocio viven
''' en <see cref="CronogramaPos"/>; aquí sólo se transporta y se gobierna el
''' permiso.
''' </summary>

Public Module CronogramaEndpoints

    Public Sub Mapear(app As WebApplication)

        ' Lectura del cronograma de un área. El rango por defecto es de hoy a los
        ' próximos 30 días.
        app.MapGet("/api/cronograma/{modulo}",
            Function(modulo As String, desde As Date?, hasta As Date?) As IResult
                ' A user id of 0 means no signed-in user, so the request is refused before any
                ' permission lookup.
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                ' The permission name comes from the route's module, so how an unknown module is
                ' handled rests on PermisoVer.
                Dim f = PermisosApi.Denegado(New String() {CronogramaPos.PermisoVer(modulo)})
                If f IsNot Nothing Then Return f
                Try
                    ' Without hasta the end is today plus 30 days, and without desde the start is
                    ' today. On day D with no query string the range is D to D+30. A desde later
                    ' than hasta is passed through unchanged.
                    Dim fechaHasta = If(hasta, Date.Today.AddDays(30))
                    Return Results.Ok(CronogramaPos.Obtener(modulo, If(desde, Date.Today), fechaHasta))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Trazabilidad de las movidas de un documento en el cronograma.
        app.MapGet("/api/cronograma/{modulo}/{documentoId:long}/historial",
            Function(modulo As String, documentoId As Long) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Dim f = PermisosApi.Denegado(New String() {CronogramaPos.PermisoVer(modulo)})
                If f IsNot Nothing Then Return f
                Try
                    Return Results.Ok(CronogramaPos.Historial(modulo, documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/cronograma/{modulo}/descartar",
            Function(modulo As String, req As DescartarRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Dim f = PermisosApi.Denegado(New String() {CronogramaPos.PermisoReprogramar(modulo)})
                If f IsNot Nothing Then Return f
                ' A null body or DocumentoId 0 gives "Falta el documento." as a 400 outside the
                ' Try.
                If req Is Nothing OrElse req.DocumentoId <= 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el documento."})
                End If
                Try
                    ' The Descartar flag and Nota reach CronogramaPos unchanged.
                    Return Results.Ok(CronogramaPos.Descartar(modulo, req.DocumentoId, req.Descartar, req.Nota))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/cronograma/{modulo}/reprogramar",
            Function(modulo As String, req As ReprogramarRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Dim f = PermisosApi.Denegado(New String() {CronogramaPos.PermisoReprogramar(modulo)})
                If f IsNot Nothing Then Return f
                If req Is Nothing OrElse req.DocumentoId <= 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el documento."})
                End If
                Try
                    ' Fecha is passed without any check here, so judging the date is up to
                    ' Reprogramar.
                    Return Results.Ok(CronogramaPos.Reprogramar(modulo, req.DocumentoId, req.Fecha, req.Nota))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module
End Namespace
