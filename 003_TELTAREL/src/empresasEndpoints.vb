' Registers the company HTTP routes on the web application as minimal-API handlers. Read routes
' turn the DataTables returned by EmpresasPos into JSON through DataTableJson.AJson and make no
' permission check here. Each write route first calls PermisosApi.Denegado with "posEmpresas" and
' returns that result unchanged when it is not Nothing. Mapear must run during startup, before the
' application starts serving requests.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module EmpresasEndpoints

    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/empresas/grid", Function() Results.Ok(DataTableJson.AJson(EmpresasPos.ObtenerEmpresasParaGrid())))

        ' The {empresaId} route segment binds to the Integer parameter by name.
        app.MapGet("/api/empresas/{empresaId}/detalle",
            Function(empresaId As Integer) Results.Ok(DataTableJson.AJson(EmpresasPos.ObtenerEmpresaDetalle(empresaId))))

        app.MapGet("/api/empresas/corte-secciones", Function()
                                                        ' Each section tuple is sent as clave from Item1 and
                                                        ' nombre from Item2, and ocultasDeFabrica is a fixed
                                                        ' single section key.
                                                        Dim secciones = CorteTicketConfigPos.Secciones
                                                        Return Results.Ok(New With {
                                                            .secciones = secciones.Select(Function(s) New With {.clave = s.Item1, .nombre = s.Item2}).ToList(),
                                                            .ocultasDeFabrica = "AUTORIZACIONES"
                                                        })
                                                    End Function)

        app.MapGet("/api/empresas/{empresaId}/listas-precio",
            Function(empresaId As Integer) Results.Ok(DataTableJson.AJson(EmpresasPos.ObtenerListasPrecioEmpresa(empresaId))))

        app.MapPost("/api/empresas/guardar", Function(dto As EmpresaGuardarDTO)
                                                 ' A non-Nothing result means the caller is refused;
                                                 ' it becomes the response, and nothing is saved.
                                                 Dim rechazado = PermisosApi.Denegado("posEmpresas")
                                                 If Not rechazado Is Nothing Then Return rechazado
                                                 Try
                                                     Dim id = EmpresasPos.GuardarEmpresa(dto)
                                                     ' The two caches are cleared only after a successful
                                                     ' save, so later reads reload them; if
                                                     ' GuardarEmpresa throws, both are skipped.
                                                     SistemaBootstrap.InvalidarCachePermiteVenderSinExistencia()
                                                     SistemaBootstrap.InvalidarCacheLimiteDiferenciaCaja()
                                                     Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                                                 Catch ex As Exception
                                                     ' Any exception becomes a 400 response that carries
                                                     ' only its message.
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        app.MapPost("/api/empresas/guardar-logo", Function(req As GuardarLogoEmpresaRequestDTO)
                                                      Dim rechazado = PermisosApi.Denegado("posEmpresas")
                                                      If Not rechazado Is Nothing Then Return rechazado
                                                      ' Contenido is passed through exactly as received,
                                                      ' and nothing is invalidated afterwards.
                                                      EmpresasPos.GuardarLogo(req.EmpresaId, req.Contenido)
                                                      Return Results.Ok()
                                                  End Function)

        app.MapPost("/api/empresas/{empresaId}/desactivar",
            Function(empresaId As Integer)
                Dim rechazado = PermisosApi.Denegado("posEmpresas")
                If Not rechazado Is Nothing Then Return rechazado
                ' Returns an empty 200 once DesactivarEmpresa returns; no cache is cleared here.
                EmpresasPos.DesactivarEmpresa(empresaId)
                Return Results.Ok()
            End Function)

    End Sub

End Module
End Namespace
