' Reads and saves the single agricultural configuration record through ConfiguracionAgricolaPos,
' with no id in either route. Both handlers return the PermisosApi.Denegado result for
' "agrConfiguracion" when it is not Nothing, and map any exception to a 400 carrying the message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Endpoints de la Configuración agrícola (singleton). Chip 12.</summary>
Public Module ConfiguracionAgricolaEndpoints

    Public Sub Mapear(app As WebApplication)

        ' Obtener takes no arguments, so every caller with the permission gets the same record.
        app.MapGet("/api/agricola/configuracion", Function() As IResult
                                                      Dim d = PermisosApi.Denegado("agrConfiguracion")
                                                      If d IsNot Nothing Then Return d
                                                      Try
                                                          Return Results.Ok(ConfiguracionAgricolaPos.Obtener())
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        app.MapPost("/api/agricola/configuracion", Function(req As ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO) As IResult
                                                       Dim d = PermisosApi.Denegado("agrConfiguracion")
                                                       If d IsNot Nothing Then Return d
                                                       Try
                                                           ' The save receives the current session user name
                                                           ' from Sesion.NombreUsuarioActual together with the
                                                           ' posted DTO, and its return value becomes the 200
                                                           ' body.
                                                           Return Results.Ok(ConfiguracionAgricolaPos.Guardar(req, Sesion.NombreUsuarioActual))
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)
    End Sub
End Module
End Namespace
