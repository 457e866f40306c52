' Exposes the direct agricultural inventory adjustments over HTTP as routes to list, look up lots,
' read one, save and delete, each a thin wrapper around AjustesAgricolaPos. Every handler first
' calls PermisosApi.Denegado with the same "agrAjustes" key and returns that result unchanged when
' it is not Nothing, so no data call runs for a denied request. Any exception from the data layer
' becomes a 400 through Falla, which carries only the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Endpoints de ajustes directos al inventario agrícola. Chip 07.</summary>
Public Module AjustesAgricolaEndpoints

    ''' <summary>
    ''' Shared error mapping for the handlers below. The exception message becomes Mensaje of an
    ''' ErrorResponseDTO inside a 400 Bad Request, so clients receive the data layer's error text
    ''' directly.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)

        ' desde and hasta are nullable and bound from the query string, so either bound can be
        ' left out and Listar receives Nothing for it. The listing passes through
        ' DataTableJson.AJson before it is returned.
        app.MapGet("/api/agricola/ajustes", Function(desde As DateTime?,
                                                     hasta As DateTime?) As IResult
                                                ' The permission check sits outside the Try, so
                                                ' anything it throws is not mapped by Falla.
                                                Dim d = PermisosApi.Denegado("agrAjustes")
                                                If d IsNot Nothing Then Return d
                                                Try
                                                    Return Results.Ok(DataTableJson.AJson(AjustesAgricolaPos.Listar(desde, hasta)))
                                                Catch ex As Exception
                                                    Return Falla(ex)
                                                End Try
                                            End Function)

        app.MapGet("/api/agricola/ajustes/lotes", Function() As IResult
                                                      Dim d = PermisosApi.Denegado("agrAjustes")
                                                      If d IsNot Nothing Then Return d
                                                      Try
                                                          Return Results.Ok(AjustesAgricolaPos.Lotes())
                                                      Catch ex As Exception
                                                          Return Falla(ex)
                                                      End Try
                                                  End Function)

        ' The int constraint means a non-numeric id does not match this route at all, instead of
        ' reaching Obtener.
        app.MapGet("/api/agricola/ajustes/{id:int}", Function(id As Integer) As IResult
                                                         Dim d = PermisosApi.Denegado("agrAjustes")
                                                         If d IsNot Nothing Then Return d
                                                         Try
                                                             Return Results.Ok(AjustesAgricolaPos.Obtener(id))
                                                         Catch ex As Exception
                                                             Return Falla(ex)
                                                         End Try
                                                     End Function)

        app.MapPost("/api/agricola/ajustes", Function(req As AjustesAgricolaPos.AjusteAgricolaDTO) As IResult
                                                 Dim d = PermisosApi.Denegado("agrAjustes")
                                                 If d IsNot Nothing Then Return d
                                                 Try
                                                     ' The name from Sesion.NombreUsuarioActual is passed
                                                     ' to Guardar alongside the request body, and
                                                     ' whatever Guardar returns is sent back as the 200
                                                     ' body.
                                                     Return Results.Ok(AjustesAgricolaPos.Guardar(req, Sesion.NombreUsuarioActual))
                                                 Catch ex As Exception
                                                     Return Falla(ex)
                                                 End Try
                                             End Function)

        ' Deletion uses POST on an eliminar sub-path. Eliminar returns no value, so success is
        ' reported as a fixed {ok = true} object.
        app.MapPost("/api/agricola/ajustes/{id:int}/eliminar", Function(id As Integer) As IResult
                                                                   Dim d = PermisosApi.Denegado("agrAjustes")
                                                                   If d IsNot Nothing Then Return d
                                                                   Try
                                                                       AjustesAgricolaPos.Eliminar(id)
                                                                       Return Results.Ok(New With {.ok = True})
                                                                   Catch ex As Exception
                                                                       Return Falla(ex)
                                                                   End Try
                                                               End Function)
    End Sub
End Module
End Namespace
