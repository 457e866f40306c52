' Registers four HTTP routes under /api/cronograma/{modulo} that hand the work to CronogramaPos.
' Every handler runs the same checks in the same order: session, then permission, then body
' validation on the POST routes, then the CronogramaPos call. The two GET routes require
' CronogramaPos.PermisoVer. The two POST routes both require PermisoReprogramar, including the
' discard route. Successful results are returned as 200, and exceptions from the CronogramaPos
' data calls are returned as 400 with the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CronogramaEndpoints

    Public Sub Mapear(app As Microsoft.AspNetCore.Builder.WebApplication)

        ' Lista del cronograma vigente de un módulo.
        app.MapGet("/api/cronograma/{modulo}",
            Function(modulo As String, desde As Date?, hasta As Date?, atrasados As Boolean?) As IResult
                ' A UsuarioActualID of zero means there is no logged-in user, so the request gets
                ' 401 before any permission lookup.
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                ' Denegado returns a ready-made result when the permission is missing and Nothing
                ' otherwise. That result is returned unchanged, so its status code reaches the
                ' client.
                Dim denegado = PermisosApi.Denegado(CronogramaPos.PermisoVer(modulo))
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Omitted query values fall back to defaults. A bare request made on day D
                    ' covers D through D+30 with atrasados passed as True.
                    Return Results.Ok(CronogramaPos.Obtener(modulo, If(desde, Date.Today), If(hasta, Date.Today.AddDays(30)), If(atrasados, True)))
                Catch ex As Exception
                    ' Only exceptions thrown inside the Try become 400. PermisoVer and Denegado
                    ' run outside it.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Historial de movimientos del cronograma de un documento.
        app.MapGet("/api/cronograma/{modulo}/{documentoId:long}/historial",
            Function(modulo As String, documentoId As Long) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Dim denegado = PermisosApi.Denegado(CronogramaPos.PermisoVer(modulo))
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(CronogramaPos.Historial(modulo, documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Descarta (o reincluye) un documento del cronograma.
        app.MapPost("/api/cronograma/{modulo}/descartar",
            Function(modulo As String, req As DescartarRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Dim denegado = PermisosApi.Denegado(CronogramaPos.PermisoReprogramar(modulo))
                If denegado IsNot Nothing Then Return denegado
                ' A null body or an id of zero or less is rejected here, so CronogramaPos never
                ' receives an invalid document id.
                If req Is Nothing OrElse req.DocumentoId <= 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el documento."})
                Try
                    ' The same route both discards and re-includes a document, depending on
                    ' req.Descartar.
                    Return Results.Ok(CronogramaPos.Descartar(modulo, req.DocumentoId, req.Descartar, req.Nota))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cambia la fecha programada de un documento.
        app.MapPost("/api/cronograma/{modulo}/reprogramar",
            Function(modulo As String, req As ReprogramarRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Dim denegado = PermisosApi.Denegado(CronogramaPos.PermisoReprogramar(modulo))
                If denegado IsNot Nothing Then Return denegado
                If req Is Nothing OrElse req.DocumentoId <= 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el documento."})
                Try
                    ' Fecha is passed through without any check here, so any date validation
                    ' happens inside Reprogramar.
                    Return Results.Ok(CronogramaPos.Reprogramar(modulo, req.DocumentoId, req.Fecha, req.Nota))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
