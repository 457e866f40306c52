' Serves the withholding-rule endpoints for listing, saving and evaluating rules, all under the
' same "fisReglasRetencion" permission check, and each hands the work to RetencionesPos. Any
' exception thrown inside a handler becomes a 400 response whose ErrorResponseDTO carries the
' exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
#Region "Retenciones"
Public Module RetencionesEndpoints

    ''' <summary>Mapea los endpoints de retenciones (ISR sobre Honorarios).</summary>
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/fiscal/retenciones", Function()
                                                  ' When Denegado returns a non-Nothing result, that
                                                  ' result goes back as is and ends the request; only
                                                  ' Nothing lets the handler go on.
                                                  Dim d = PermisosApi.Denegado("fisReglasRetencion") : If d IsNot Nothing Then Return d
                                                  Try
                                                      ' The table from Listar goes through
                                                      ' DataTableJson.AJson before it is wrapped in a 200
                                                      ' response.
                                                      Return Results.Ok(DataTableJson.AJson(RetencionesPos.Listar()))
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        app.MapPost("/api/fiscal/retenciones/guardar", Function(req As RetencionesPos.ReglaRetencionDTO)
                                                           Dim d = PermisosApi.Denegado("fisReglasRetencion") : If d IsNot Nothing Then Return d
                                                           Try
                                                               ' Guardar receives the current session user's id
                                                               ' with the rule, and the id it returns comes back
                                                               ' inside an IdResponseDTO.
                                                               Return Results.Ok(New IdResponseDTO With {.Id = RetencionesPos.Guardar(req, Sesion.UsuarioActualID)})
                                                           Catch ex As InvalidOperationException
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        app.MapPost("/api/fiscal/retenciones/evaluar", Function(req As RetencionesPos.ConsultaRetencionDTO)
                                                           Dim d = PermisosApi.Denegado("fisReglasRetencion") : If d IsNot Nothing Then Return d
                                                           ' This check runs after the permission check, so a
                                                           ' caller without the permission gets the denial even
                                                           ' with no body, and Evaluar is never called with
                                                           ' Nothing.
                                                           If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la consulta."})
                                                           Try
                                                               Return Results.Ok(RetencionesPos.Evaluar(req))
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

    End Sub

End Module
#End Region
End Namespace
