Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Endpoints de corrección y reapertura de cortes de caja:
''' corregir un corte cerrado, reabrirlo, consultar su estado y
''' volverlo a cerrar.
''' </summary>
Public Module CorreccionCorteEndpoints

    ''' <summary>
    ''' Mapea los endpoints de corrección y reapertura de cortes.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Corregir un corte cerrado.
        app.MapPost("/api/caja/cortes/{cajaSesionId}/corregir",
            Function(cajaSesionId As Long, req As CorregirCorteRequestDTO) As IResult
                ' A non-Nothing result from Denegado is the ready denial response, and Nothing
                ' means the permission is held. The check runs before the Try, so a denial never
                ' turns into a 400.
                Dim permiso = PermisosApi.Denegado("posCorregirCorte")
                If permiso IsNot Nothing Then Return permiso
                Try
                    Return Results.Ok(CorreccionCortePos.Corregir(cajaSesionId,
                                                                  Sesion.UsuarioActualID, req))
                Catch ex As Exception
                    ' Any failure, including a rejected correction, is answered as 400 with the
                    ' exception message as the body.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Reabrir un corte cerrado.
        app.MapPost("/api/caja/cortes/{cajaSesionId}/reabrir",
            Function(cajaSesionId As Long, req As ReabrirCorteRequestDTO) As IResult
                Dim permiso = PermisosApi.Denegado("posReabrirCorte")
                If permiso IsNot Nothing Then Return permiso
                Try
                    Return Results.Ok(CorteReabiertoPos.Reabrir(cajaSesionId,
                                                                Sesion.UsuarioActualID, req))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Estado del corte reabierto de la sesión de caja.
        app.MapGet("/api/caja/cortes/{cajaSesionId}/reabierto",
            Function(cajaSesionId As Long) As IResult
                ' Reading the reopen state needs the same permission as reopening, not a read-only
                ' one.
                Dim permiso = PermisosApi.Denegado("posReabrirCorte")
                If permiso IsNot Nothing Then Return permiso
                Try
                    Return Results.Ok(CorteReabiertoPos.Estado(cajaSesionId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' El corte reabierto que quedó del usuario.
        ' Devuelve 204 si no tiene ninguno.
        app.MapGet("/api/caja/cortes/reabierto-mio",
            Function() As IResult
                ' There is no permission check here, because the lookup only covers the current
                ' user's own reopened closing.
                Dim reabierto = CorteReabiertoPos.DelUsuario(Sesion.UsuarioActualID)
                If reabierto Is Nothing Then Return Results.NoContent()
                Return Results.Ok(reabierto)
            End Function)

        ' Volver a cerrar el corte reabierto.
        app.MapPost("/api/caja/cortes/{cajaSesionId}/cerrar-de-nuevo",
            Function(cajaSesionId As Long, req As CerrarDeNuevoCorteRequestDTO) As IResult
                ' Closing again uses the reopen permission; there is no separate one.
                Dim permiso = PermisosApi.Denegado("posReabrirCorte")
                If permiso IsNot Nothing Then Return permiso
                Try
                    Return Results.Ok(CorteReabiertoPos.CerrarDeNuevo(cajaSesionId,
                                                                      Sesion.UsuarioActualID, req))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Historial de correcciones de una sesión de caja.
        app.MapGet("/api/caja/cortes/{cajaSesionId}/correcciones",
            Function(cajaSesionId As Long) As IResult
                ' This query has no Try, so a failure is not mapped to 400 as on the other routes.
                Dim permiso = PermisosApi.Denegado("posCortesCaja")
                If permiso IsNot Nothing Then Return permiso
                Return Results.Ok(DataTableJson.AJson(
                    CorreccionCortePos.ObtenerCorrecciones(cajaSesionId)))
            End Function)

    End Sub

End Module
End Namespace
