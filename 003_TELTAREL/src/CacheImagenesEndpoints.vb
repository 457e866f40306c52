' Exposes the image cache kept by CacheImagenesServerPos over HTTP. The GET endpoint returns the
' stored bytes for a table and id, or 404 when the service returns Nothing. The POST endpoint
' first checks permissions through PermisosApi.Denegado and only then stores the image. Any
' exception while saving is returned as a 400 carrying the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CacheImagenesEndpoints

    Public Sub Mapear(app As WebApplication)

        ' The bytes are wrapped in ContenidoImagenResponseDTO. The standard JSON serializer writes
        ' a Byte() as a base64 string.
        app.MapGet("/api/cache-imagenes/contenido", Function(tabla As String, id As Integer) As IResult
                                                        Dim contenido As Byte() = CacheImagenesServerPos.DescargarContenidoImagen(tabla, id)
                                                        If contenido Is Nothing Then
                                                            Return Results.NotFound()
                                                        End If
                                                        Return Results.Ok(New ContenidoImagenResponseDTO With {.Contenido = contenido})
                                                    End Function)

        ' Permisos: posLineas (cat_lineas_articulo) o posArticulos (demás tablas), según la tabla, junto con posImportarImagenes.
        app.MapPost("/api/cache-imagenes/guardar", Function(req As GuardarImagenRequestDTO) As IResult
                                                       ' The first permission depends on the table. Tabla
                                                       ' "CAT_LINEAS_ARTICULO" requires posLineas, and any
                                                       ' other value, including Nothing, requires
                                                       ' posArticulos. Both names are passed along with
                                                       ' posImportarImagenes. A non-Nothing result from
                                                       ' Denegado is returned unchanged.
                                                       Dim denegado As IResult = PermisosApi.Denegado({If(String.Equals(req.Tabla, "cat_lineas_articulo", StringComparison.OrdinalIgnoreCase), "posLineas", "posArticulos"), "posImportarImagenes"})
                                                       If denegado IsNot Nothing Then
                                                           Return denegado
                                                       End If

                                                       ' Any failure in GuardarImagen becomes a 400
                                                       ' response carrying ex.Message, not an unhandled
                                                       ' server error.
                                                       Try
                                                           CacheImagenesServerPos.GuardarImagen(req.Tabla, req.Id, req.Contenido)
                                                           Return Results.Ok()
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

    End Sub

End Module

''' <summary>
''' Response body for the GET endpoint, which carries the raw image bytes.
''' </summary>
Public Class ContenidoImagenResponseDTO
    Public Property Contenido As Byte()
End Class
End Namespace
