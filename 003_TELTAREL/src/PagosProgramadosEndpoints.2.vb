' Registers the routes for the catalog of scheduled payments and for the per-day payments view.
' The catalog can be read with either "tesPagosProgramados" or "tesPagosDelDia". Saving needs
' "tesPagosProgramados", and the day view and marking need "tesPagosDelDia". Write routes also
' check that the body's UsuarioId matches the caller through UsuarioNoCoincide before handing off
' to PagosProgramadosPos. Exceptions from the service calls inside Try blocks become 400 responses
' with the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Pagos Programados (Mayor) + Pagos del Día.</summary>
Public Module PagosProgramadosEndpoints

    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/pagos-programados",
            Function(sucursalId As Integer?) As IResult
                Dim d = PermisosApi.Denegado({"tesPagosProgramados", "tesPagosDelDia"})
                If d IsNot Nothing Then Return d
                Return Results.Ok(PagosProgramadosPos.Catalogo(If(sucursalId, 0)))
            End Function)

        app.MapPost("/api/pagos-programados/guardar",
            Function(req As PagoProgramadoDTO) As IResult
                Dim d = PermisosApi.Denegado({"tesPagosProgramados"})
                If d IsNot Nothing Then Return d
                Dim dU = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If dU IsNot Nothing Then Return dU
                Try
                    Return Results.Ok(New IdResponseDTO With {.Id = PagosProgramadosPos.Guardar(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/pagos-programados/dia",
            Function(fecha As DateTime?, sucursalId As Integer?, descartados As Boolean?) As IResult
                Dim d = PermisosApi.Denegado({"tesPagosDelDia"})
                If d IsNot Nothing Then Return d
                Try
                    ' Omitted query values fall back to today's date, branch 0 and no discarded
                    ' entries, and the third argument is always True here. For example, GET
                    ' /api/pagos-programados/dia with no query calls DelDia(DateTime.Today, 0,
                    ' True, False).
                    Return Results.Ok(PagosProgramadosPos.DelDia(
                        If(fecha, DateTime.Today), If(sucursalId, 0), True,
                        If(descartados, False)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/pagos-programados/dia/marcar",
            Function(req As MarcarPagoDiaRequestDTO) As IResult
                Dim d = PermisosApi.Denegado({"tesPagosDelDia"})
                If d IsNot Nothing Then Return d
                Dim dU = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If dU IsNot Nothing Then Return dU
                Try
                    PagosProgramadosPos.Marcar(req)
                    ' After marking, the route returns the day list for req.Fecha so the client
                    ' gets fresh data in the same response. That list always uses branch 0 and
                    ' hides discarded entries, whatever filters the client used before.
                    Return Results.Ok(PagosProgramadosPos.DelDia(req.Fecha, 0, True, False))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
