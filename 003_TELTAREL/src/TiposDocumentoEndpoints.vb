' Registers the HTTP API for administering document types, all of it under the
' /api/tipos-documento-admin prefix. The GET routes read catalogue data from TiposDocumentoPos,
' and most of them pass the result through DataTableJson.AJson. The POST routes change types or
' policy template lines, and each first calls PermisosApi.Denegado with "posTiposDocumento",
' returning that result unchanged when it is not Nothing. Mapear must run once on the
' WebApplication during startup, before the app starts, so the routes exist. Only the
' key-suggestion and save routes turn exceptions into a 400 with ErrorResponseDTO; errors in the
' other routes propagate.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module TiposDocumentoEndpoints
    ''' <summary>
    ''' Route parameters typed Integer are bound from the path, so a non-numeric segment fails
    ''' binding and never reaches TiposDocumentoPos.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' The business process is taken as written from the path segment. The returned DataTable
        ' is converted by DataTableJson.AJson before being wrapped in a 200 response.
        app.MapGet("/api/tipos-documento-admin/por-proceso/{procesoNegocio}", Function(procesoNegocio As String)
                                                                                  Return Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerTiposPorProcesoNegocio(procesoNegocio)))
                                                                              End Function)

        ' Distinct genres are wrapped in GenerosResponseDTO instead of being returned as a bare
        ' value, in the same way as the processes and modules routes.
        app.MapGet("/api/tipos-documento-admin/generos", Function() Results.Ok(New GenerosResponseDTO With {
            .Generos = TiposDocumentoPos.ObtenerGenerosDistintos()
        }))

        app.MapGet("/api/tipos-documento-admin/procesos", Function() Results.Ok(New ProcesosResponseDTO With {
            .Procesos = TiposDocumentoPos.ObtenerProcesosNegocioDistintos()
        }))

        ' None of the three values is in the route template, so all three come from the query
        ' string. Any exception from SugerirClave, whatever its type, becomes a 400 whose body
        ' carries only the exception message.
        app.MapGet("/api/tipos-documento-admin/sugerir-clave", Function(letraModulo As String, direccion As String, procesoNegocio As String)
                                                                   Try
                                                                       Return Results.Ok(TiposDocumentoPos.SugerirClave(letraModulo, direccion, procesoNegocio))
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO With {
                                                                           .Mensaje = ex.Message
                                                                       })
                                                                   End Try
                                                               End Function)

        app.MapGet("/api/tipos-documento-admin/modulos", Function() Results.Ok(New ModulosResponseDTO With {
            .Modulos = TiposDocumentoPos.ObtenerModulosDistintos()
        }))

        ' The three filters come from the query string and are passed on unchanged, so how empty
        ' or missing filters behave depends on ObtenerGrid alone.
        app.MapGet("/api/tipos-documento-admin/grid", Function(filtroGenero As String, filtroModulo As String, filtroTexto As String)
                                                          Return Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerGrid(filtroGenero, filtroModulo, filtroTexto)))
                                                      End Function)

        app.MapGet("/api/tipos-documento-admin/{tipoDocumentoId}/detalle", Function(tipoDocumentoId As Integer)
                                                                               Return Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerPorId(tipoDocumentoId)))
                                                                           End Function)

        app.MapGet("/api/tipos-documento-admin/{tipoDocumentoId}/plantilla-poliza", Function(tipoDocumentoId As Integer)
                                                                                        Return Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerPlantillaPoliza(tipoDocumentoId)))
                                                                                    End Function)

        ' The line DTO is bound from the JSON request body. The permission check runs before
        ' AgregarLineaPoliza, so a denied caller writes nothing, and a permitted one gets back the
        ' new line's id.
        app.MapPost("/api/tipos-documento-admin/plantilla-poliza/agregar", Function(dto As LineaPolizaGuardarDTO)
                                                                               Dim denegado = PermisosApi.Denegado("posTiposDocumento")
                                                                               If denegado IsNot Nothing Then Return denegado
                                                                               Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {
                                                                                   .Id = TiposDocumentoPos.AgregarLineaPoliza(dto)
                                                                               })
                                                                           End Function)

        ' Once permission passes, the handler calls DesactivarLineaPoliza with the path id and
        ' answers with an empty 200. There is no error mapping, so any failure propagates.
        app.MapPost("/api/tipos-documento-admin/plantilla-poliza/{id}/quitar", Function(id As Integer)
                                                                                   Dim denegado = PermisosApi.Denegado("posTiposDocumento")
                                                                                   If denegado IsNot Nothing Then Return denegado
                                                                                   TiposDocumentoPos.DesactivarLineaPoliza(id)
                                                                                   Return Results.Ok()
                                                                               End Function)

        app.MapGet("/api/tipos-documento-admin/{tipoDocumentoId}/folios", Function(tipoDocumentoId As Integer)
                                                                              Return Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerFoliosPorTipo(tipoDocumentoId)))
                                                                          End Function)

        ' Unlike sugerir-clave, this route maps only InvalidOperationException to a 400 carrying
        ' its message. Any other exception from GuardarTipoDocumento propagates out of the
        ' handler. On success, the saved type's id is returned inside
        ' GuardarCatalogoSimpleResponseDTO.
        app.MapPost("/api/tipos-documento-admin/guardar", Function(dto As TipoDocumentoGuardarDTO)
                                                              Dim denegado = PermisosApi.Denegado("posTiposDocumento")
                                                              If denegado IsNot Nothing Then Return denegado
                                                              Try
                                                                  Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {
                                                                      .Id = TiposDocumentoPos.GuardarTipoDocumento(dto)
                                                                  })
                                                              Catch ex As InvalidOperationException
                                                                  Return Results.BadRequest(New ErrorResponseDTO With {
                                                                      .Mensaje = ex.Message
                                                                  })
                                                              End Try
                                                          End Function)

        ' Follows the same order as the template-line removal: a permission check, then
        ' DesactivarTipoDocumento, then an empty 200.
        app.MapPost("/api/tipos-documento-admin/{id}/desactivar", Function(id As Integer)
                                                                      Dim denegado = PermisosApi.Denegado("posTiposDocumento")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      TiposDocumentoPos.DesactivarTipoDocumento(id)
                                                                      Return Results.Ok()
                                                                  End Function)

        ' The flag is nullable so callers may omit it, and GetValueOrDefault turns a missing value
        ' into False. For example, /para-venta with no query passes False, while
        ' ?soloTicketMostrador=true passes True.
        app.MapGet("/api/tipos-documento-admin/para-venta", Function(soloTicketMostrador As Boolean?)
                                                                Return Results.Ok(DataTableJson.AJson(TiposDocumentoPos.ObtenerTiposParaVenta(soloTicketMostrador.GetValueOrDefault())))
                                                            End Function)

    End Sub
End Module
End Namespace
