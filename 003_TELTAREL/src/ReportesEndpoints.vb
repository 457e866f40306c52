' Exposes the report engine over HTTP: Mapear registers minimal-API routes on the WebApplication,
' and each handler delegates to ReportesPos and turns the outcome into an IResult. Only the
' catalog and execution routes check the session per report, using Sesion.TienePermiso and, for
' execution, Sesion.EsSuperAdmin. Every other route first calls SoloSuperadmin and returns its 403
' if one comes back. Exceptions from ReportesPos are caught inside each handler and returned as
' 400 with the exception message in an ErrorResponseDTO. The nested DTO classes are the request
' and response bodies for execution, testing, import and export.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Endpoints del motor de reportes. Cualquier sesion puede ver y ejecutar los
''' reportes para los que tiene permiso (EsSuperAdmin o
''' Sesion.TienePermiso(reporte.Permiso)). Editar la definicion del reporte
''' (importar/guardar/adoptar) sigue siendo superadmin-only.
''' </summary>
Public Module ReportesEndpoints

    ''' <summary>
    ''' Returns Nothing to mean access is allowed, so each caller checks `acceso IsNot Nothing` and
    ''' returns the result as is. Any session that is not superadmin gets a bare 403 with no body.
    ''' </summary>
    Private Function SoloSuperadmin() As IResult
        If Sesion.EsSuperAdmin Then Return Nothing
        Return Results.StatusCode(403)
    End Function

    Public Sub Mapear(app As WebApplication)
        ' The catalog checks only Sesion.TienePermiso on each report's Permiso, with no
        ' EsSuperAdmin short-circuit as in ejecutar. The anonymous projection fixes which fields
        ' reach the client: anything on the report not listed here is not serialized.
        app.MapGet("/api/reportes", Function() As IResult
                                        ' Catalogo base: filtrado por el permiso real
                                        ' de cada reporte.
                                        Return Results.Ok(ReportesPos.ObtenerLista(False) _
                                            .Where(Function(r) Sesion.TienePermiso(r.Permiso)) _
                                            .Select(Function(r) New With {.id = r.Id, .codigo = r.Codigo, .nombre = r.Nombre, .descripcion = r.Descripcion, .grupo = r.Grupo, .permiso = r.Permiso, .tope = r.Tope, .sustantivo = r.Sustantivo, .firmas = r.Firmas, .parametros = r.Parametros, .columnas = r.Columnas}) _
                                            .ToList())
                                    End Function)

        ' Runs a saved report. Lookup and authorization are split into two Try blocks so that a
        ' failed lookup can be answered differently depending on who is asking.
        app.MapPost("/api/reportes/{id:int}/ejecutar", Function(id As Integer, dto As EjecutarReporteDTO) As IResult
                                                           Dim reporte As ReportesPos.ReporteDTO = Nothing
                                                           Try
                                                               ' The lookup result is needed before the permission
                                                               ' check, because the required permission is stored
                                                               ' on the report itself.
                                                               reporte = ReportesPos.Obtener(id)
                                                           Catch ex As InvalidOperationException
                                                               ' A non-superadmin whose lookup fails gets 403, not
                                                               ' the exception message. Only superadmins see why
                                                               ' the lookup failed.
                                                               If Not Sesion.EsSuperAdmin Then Return Results.StatusCode(403)
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try

                                                           Try
                                                               ' Superadmins skip the per-report permission.
                                                               ' Everyone else needs Sesion.TienePermiso on this
                                                               ' report's Permiso.
                                                               If Not Sesion.EsSuperAdmin AndAlso Not Sesion.TienePermiso(reporte.Permiso) Then
                                                                   Return Results.StatusCode(403)
                                                               End If
                                                               ' With no body, dto is Nothing and `dto?.Valores`
                                                               ' passes Nothing as the values. The DataTable
                                                               ' returned by Ejecutar is converted by
                                                               ' DataTableJson.AJson before being wrapped in 200.
                                                               Return Results.Ok(DataTableJson.AJson(ReportesPos.Ejecutar(id, dto?.Valores)))
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' Superadmin-only. Returns whatever ReportesPos.ObtenerEntorno yields, unchanged.
        app.MapGet("/api/reportes/entorno", Function() As IResult
                                                Dim acceso = SoloSuperadmin()
                                                If acceso IsNot Nothing Then Return acceso
                                                Return Results.Ok(ReportesPos.ObtenerEntorno())
                                            End Function)

        ' Superadmin-only list from ObtenerTodas, returned without the field projection or
        ' permission filter that the base catalog applies.
        app.MapGet("/api/reportes/todas", Function() As IResult
                                              Dim acceso = SoloSuperadmin()
                                              If acceso IsNot Nothing Then Return acceso
                                              Return Results.Ok(ReportesPos.ObtenerTodas())
                                          End Function)

        ' The `{id:int}` constraint means non-integer ids do not match this route. The full
        ' definition from Obtener is returned, and any failure becomes 400 with its message.
        app.MapGet("/api/reportes/{id:int}", Function(id As Integer) As IResult
                                                 Dim acceso = SoloSuperadmin()
                                                 If acceso IsNot Nothing Then Return acceso
                                                 Try
                                                     Return Results.Ok(ReportesPos.Obtener(id))
                                                 Catch ex As Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' Saves a definition and returns the Id from Guardar inside
        ' GuardarCatalogoSimpleResponseDTO.
        app.MapPost("/api/reportes/guardar", Function(dto As ReportesPos.ReporteDTO) As IResult
                                                 Dim acceso = SoloSuperadmin()
                                                 If acceso IsNot Nothing Then Return acceso
                                                 Try
                                                     Dim id = ReportesPos.Guardar(dto)
                                                     Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                                                 Catch ex As Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' Returns an empty 200 on success. Errors from Eliminar become 400 with the message.
        app.MapPost("/api/reportes/{id:int}/eliminar", Function(id As Integer) As IResult
                                                           Dim acceso = SoloSuperadmin()
                                                           If acceso IsNot Nothing Then Return acceso
                                                           Try
                                                               ReportesPos.Eliminar(id)
                                                               Return Results.Ok()
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' Runs ad-hoc SQL from the body with its own Tope and Parametros, so a definition can be
        ' tried before saving. If dto is Nothing, dereferencing it happens inside the Try and ends
        ' as 400.
        app.MapPost("/api/reportes/probar", Function(dto As ProbarReporteDTO) As IResult
                                                Dim acceso = SoloSuperadmin()
                                                If acceso IsNot Nothing Then Return acceso
                                                Try
                                                    Return Results.Ok(DataTableJson.AJson(ReportesPos.EjecutarSql(dto.Sql, dto.Valores, dto.Tope, dto.Parametros)))
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        ' Descarta la version editada de un reporte y vuelve a la version de
        ' fabrica leida de la carpeta database/reportes junto al servidor.
        ' Solo superadmin -- igual que el resto de endpoints que editan la
        ' definicion.
        app.MapPost("/api/reportes/{id:int}/adoptar-fabrica", Function(id As Integer) As IResult
                                                                  Dim acceso = SoloSuperadmin()
                                                                  If acceso IsNot Nothing Then Return acceso
                                                                  Try
                                                                      ' The folder is built from AppContext.BaseDirectory,
                                                                      ' so it depends on where the server binaries sit,
                                                                      ' not on the process working directory.
                                                                      Dim carpeta = System.IO.Path.Combine(System.AppContext.BaseDirectory, "database", "reportes")
                                                                      ' A False result means the factory file was not
                                                                      ' found and gets a fixed message. Exceptions thrown
                                                                      ' by AdoptarVersionDeFabrica still fall to the Catch
                                                                      ' below.
                                                                      If Not ReportesPos.AdoptarVersionDeFabrica(id, carpeta) Then
                                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No se encontro el archivo de fabrica de ese reporte junto al servidor."})
                                                                      End If
                                                                      Return Results.Ok()
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        ' Serializa una definicion existente al formato canonico para
        ' llevarsela a otra instalacion.
        app.MapGet("/api/reportes/{id:int}/exportar", Function(id As Integer) As IResult
                                                          Dim acceso = SoloSuperadmin()
                                                          If acceso IsNot Nothing Then Return acceso
                                                          Try
                                                              ' The string from Exportar is wrapped in
                                                              ' ExportarReporteDTO, so the response is a JSON
                                                              ' object with a Contenido property rather than a
                                                              ' bare string.
                                                              Return Results.Ok(New ExportarReporteDTO With {.Contenido = ReportesPos.Exportar(id)})
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        ' Importa un reporte del formato canonico, con el EmpresaId opcional
        ' del pedido. Devuelve el Id del reporte importado.
        app.MapPost("/api/reportes/importar", Function(dto As ImportarReporteDTO) As IResult
                                                  Dim acceso = SoloSuperadmin()
                                                  If acceso IsNot Nothing Then Return acceso
                                                  Try
                                                      ' EmpresaId is nullable and is passed through
                                                      ' unchanged. Only the Id of the returned report goes
                                                      ' back to the client.
                                                      Dim reporte = ReportesPos.Importar(dto.Contenido, dto.EmpresaId)
                                                      Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = reporte.Id})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

    End Sub

    ''' <summary>
    ''' Body for ejecutar. Valores maps parameter names to their values as strings.
    ''' </summary>
    Public Class EjecutarReporteDTO
        Public Property Valores As Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' Body for probar. It carries the SQL and parameter definitions inline because nothing is read
    ''' from a saved report.
    ''' </summary>
    Public Class ProbarReporteDTO
        Public Property Sql As String
        ''' <summary>
        ''' An Integer, so a body that omits it leaves 0, and that is what reaches EjecutarSql.
        ''' </summary>
        Public Property Tope As Integer
        Public Property Valores As Dictionary(Of String, String)
        Public Property Parametros As List(Of ReportesPos.ReporteParametroDTO)
    End Class

    ''' <summary>
    ''' Body for importar. Contenido is the text in the format that exportar produces.
    ''' </summary>
    Public Class ImportarReporteDTO
        Public Property Contenido As String
        Public Property EmpresaId As Integer?
    End Class

    ''' <summary>
    ''' Response for exportar. Its Contenido can be sent back as ImportarReporteDTO.Contenido on
    ''' another installation.
    ''' </summary>
    Public Class ExportarReporteDTO
        Public Property Contenido As String
    End Class

End Module
End Namespace
