' Lists, reads and saves the per-cycle expense catalog through GastosCicloAgricolaPos, guarded by
' the "agrGastos" permission key. Each handler returns the result of PermisosApi.Denegado when
' present, before touching data. Any exception from the data layer becomes a 400 whose
' ErrorResponseDTO holds the message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Endpoints del catálogo de gastos por ciclo. Chip 12.</summary>
Public Module GastosCicloAgricolaEndpoints

    Public Sub Mapear(app As WebApplication)

        ' activos is an optional query value, and GetValueOrDefault(True) makes an absent value
        ' mean True. So /api/agricola/gastos calls Listar(True), while ?activos=false calls
        ' Listar(False). The listing then goes through DataTableJson.AJson.
        app.MapGet("/api/agricola/gastos", Function(activos As Boolean?) As IResult
                                               Dim d = PermisosApi.Denegado("agrGastos")
                                               If d IsNot Nothing Then Return d
                                               Try
                                                   Return Results.Ok(DataTableJson.AJson(GastosCicloAgricolaPos.Listar(activos.GetValueOrDefault(True))))
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        ' The int constraint keeps non-numeric ids from matching, and the result of Obtener is
        ' returned directly.
        app.MapGet("/api/agricola/gastos/{id:int}", Function(id As Integer) As IResult
                                                        Dim d = PermisosApi.Denegado("agrGastos")
                                                        If d IsNot Nothing Then Return d
                                                        Try
                                                            Return Results.Ok(GastosCicloAgricolaPos.Obtener(id))
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)

        app.MapPost("/api/agricola/gastos", Function(req As GastosCicloAgricolaPos.GastosCicloDTO) As IResult
                                                Dim d = PermisosApi.Denegado("agrGastos")
                                                If d IsNot Nothing Then Return d
                                                Try
                                                    ' The session user name is passed to Guardar with
                                                    ' the body, following the same pattern as the
                                                    ' adjustment and configuration saves.
                                                    Return Results.Ok(GastosCicloAgricolaPos.Guardar(req, Sesion.NombreUsuarioActual))
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)
    End Sub
End Module
End Namespace
