' Serves the unified agricultural catalog, where one set of routes handles several catalog kinds
' chosen by the {tipo} route segment and delegated to CatalogosAgricolaPos. All four handlers
' check the "agrCatalogos" permission first and return the result of PermisosApi.Denegado when it
' gives one. They then call the data layer inside a Try whose exceptions Falla turns into a 400
' with the message. The tipo string is passed through unchanged, so deciding which kinds are valid
' is left to CatalogosAgricolaPos.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Endpoints del catálogo agrícola unificado. Chip 12.</summary>
Public Module CatalogosAgricolaEndpoints

    ''' <summary>
    ''' Same error mapping as the other agricultural endpoint modules: a 400 whose ErrorResponseDTO
    ''' carries only ex.Message.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)

        ' A request for /api/agricola/catalogos/opciones reaches this handler and not the {tipo}
        ' route below, because ASP.NET Core routing ranks a literal segment above a parameter. As
        ' a result, "opciones" is never treated as a tipo value by the list route.
        app.MapGet("/api/agricola/catalogos/opciones", Function() As IResult
                                                           Dim d = PermisosApi.Denegado("agrCatalogos")
                                                           If d IsNot Nothing Then Return d
                                                           Try
                                                               Return Results.Ok(CatalogosAgricolaPos.Opciones())
                                                           Catch ex As Exception
                                                               Return Falla(ex)
                                                           End Try
                                                       End Function)

        app.MapGet("/api/agricola/catalogos/{tipo}", Function(tipo As String) As IResult
                                                         Dim d = PermisosApi.Denegado("agrCatalogos")
                                                         If d IsNot Nothing Then Return d
                                                         Try
                                                             ' Listar takes only the kind, and its result goes
                                                             ' through DataTableJson.AJson, while single reads
                                                             ' and saves are returned as they are.
                                                             Return Results.Ok(DataTableJson.AJson(CatalogosAgricolaPos.Listar(tipo)))
                                                         Catch ex As Exception
                                                             Return Falla(ex)
                                                         End Try
                                                     End Function)

        app.MapGet("/api/agricola/catalogos/{tipo}/{id:int}", Function(tipo As String, id As Integer) As IResult
                                                                  Dim d = PermisosApi.Denegado("agrCatalogos")
                                                                  If d IsNot Nothing Then Return d
                                                                  Try
                                                                      Return Results.Ok(CatalogosAgricolaPos.Obtener(tipo, id))
                                                                  Catch ex As Exception
                                                                      Return Falla(ex)
                                                                  End Try
                                                              End Function)

        ' Saves for the kind in the route using the posted body. Unlike the adjustment,
        ' configuration and expense saves, no session user name is passed here.
        app.MapPost("/api/agricola/catalogos/{tipo}", Function(tipo As String,
                                                               req As CatalogosAgricolaPos.CatalogoAgricolaDTO) As IResult
                                                          Dim d = PermisosApi.Denegado("agrCatalogos")
                                                          If d IsNot Nothing Then Return d
                                                          Try
                                                              Return Results.Ok(CatalogosAgricolaPos.Guardar(tipo, req))
                                                          Catch ex As Exception
                                                              Return Falla(ex)
                                                          End Try
                                                      End Function)
    End Sub
End Module
End Namespace
