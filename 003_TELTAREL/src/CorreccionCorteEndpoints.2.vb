' Exposes two endpoints for a saved cash-register cut, identified by its session id. One applies a
' correction through CorreccionCortePos.Corregir on behalf of the current session user and returns
' its result. The other lists the corrections recorded for that session, converted to JSON by
' DataTableJson.AJson.
Option Strict On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

    ''' <summary>Endpoints para corregir/anular un corte (retiro o cierre de caja) guardado.</summary>
    Public Module CorreccionCorteEndpoints

        Public Sub Mapear(app As WebApplication)
            app.MapPost("/api/caja/cortes/{cajaSesionId}/corregir",
                Function(cajaSesionId As Long, req As CorregirCorteRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posCorregirCorte")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        Return Results.Ok(CorreccionCortePos.Corregir(cajaSesionId, Sesion.UsuarioActualID, req))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapGet("/api/caja/cortes/{cajaSesionId}/correcciones",
                Function(cajaSesionId As Long) As IResult
                    ' Listing requires posCortesCaja, a different permission from the
                    ' posCorregirCorte needed to correct. This handler catches no exception, so a
                    ' failure in ObtenerCorrecciones leaves the handler instead of becoming a 400.
                    Dim denegado = PermisosApi.Denegado("posCortesCaja")
                    If denegado IsNot Nothing Then Return denegado
                    Return Results.Ok(DataTableJson.AJson(CorreccionCortePos.ObtenerCorrecciones(cajaSesionId)))
                End Function)
        End Sub

    End Module

End Namespace
