Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
#Region "Respaldo en la nube"
''' <summary>
''' Endpoints para configurar el respaldo automatico de la base de datos. Solo el
''' servidor que integra administra el programador, el motor y el destino: los demas
''' acceden como cliente y no pueden cambiar ni ejecutar nada.
''' </summary>
Public Module RespaldoNubeEndpoints

    ''' <summary>
    ''' Shared 403 for the read endpoints that require bdConfig.
    ''' </summary>
    Private Function SinPermisoBdConfig() As IResult
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para administrar la base de datos."}, statusCode:=403)
    End Function

    ' Los cambios y ejecuciones del respaldo se hacen en el Panel del servidor, no por la API.
    Private Function SoloPanel() As IResult
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El respaldo es de la instalacion completa y se configura en el Panel del servidor: Implementacion > Respaldo de la instalacion."}, statusCode:=403)
    End Function

    ''' <summary>Registra los endpoints de administracion del respaldo. Las consultas requieren el
    ''' permiso bdConfig; los cambios y ejecuciones son solo para el servidor que integra.</summary>
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/admin/respaldo-nube/config", Function()
                                                          If Not Sesion.TienePermiso("bdConfig") Then Return SinPermisoBdConfig()
                                                          Return Results.Ok(RespaldoNubePos.ObtenerConfig())
                                                      End Function)

        app.MapPost("/api/admin/respaldo-nube/config", Function(req As RespaldoNubePos.RespaldoNubeConfigDTO)
                                                           ' Changing settings, testing and running backups
                                                           ' depend on EsIntegracion alone. Holding bdConfig
                                                           ' only allows reading config, status, log and alert.
                                                           If Not Sesion.EsIntegracion Then Return SoloPanel()
                                                           Try
                                                               RespaldoNubePos.GuardarConfig(req)
                                                               Return Results.Ok()
                                                           Catch ex As Exception
                                                               ' Any failure while saving becomes a 400 whose text
                                                               ' is the exception message, shown to the client as
                                                               ' is.
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        app.MapGet("/api/admin/respaldo-nube/estado", Function()
                                                          If Not Sesion.TienePermiso("bdConfig") Then Return SinPermisoBdConfig()
                                                          Return Results.Ok(RespaldoNubePos.ConsultarEstado(String.Empty, String.Empty))
                                                      End Function)

        app.MapPost("/api/admin/respaldo-nube/probar", Function(req As RespaldoNubePos.RespaldoNubeConfigDTO)
                                                           If Not Sesion.EsIntegracion Then Return SoloPanel()
                                                           Dim msg As String = String.Empty
                                                           ' A failed test still answers 200. The outcome is in
                                                           ' Exito and the text in msg, so clients must check
                                                           ' Exito, not the HTTP status.
                                                           Dim exito As Boolean = RespaldoNubePos.ProbarConexion(req, msg)
                                                           Return Results.Ok(New RespaldoNubePos.RespaldoNubeAccionResponseDTO With {.Exito = exito, .Mensaje = msg})
                                                       End Function)

        app.MapPost("/api/admin/respaldo-nube/ejecutar", Function()
                                                             If Not Sesion.EsIntegracion Then Return SoloPanel()
                                                             Dim msg As String = String.Empty
                                                             ' As with the test, a failed backup returns 200 with
                                                             ' Exito false.
                                                             Dim exito As Boolean = RespaldoNubePos.GenerarYSubirRespaldo(msg)
                                                             Return Results.Ok(New RespaldoNubePos.RespaldoNubeAccionResponseDTO With {.Exito = exito, .Mensaje = msg})
                                                         End Function)

        ' Ejecutar un respaldo AHORA desde fuera en vez de por programador: solo loopback
        ' (mismo patron que consultas-admin/ejecutar-local). Se registra como respaldo MANUAL.
        app.MapPost("/api/admin/respaldo-nube/ejecutar-local", Function(ctx As HttpContext) As IResult
                                                                   Dim ip = ctx.Connection.RemoteIpAddress
                                                                   ' Only local callers may trigger a backup here, and
                                                                   ' no session or permission is checked. Others get
                                                                   ' 404, not 403, so the route looks absent to them. A
                                                                   ' missing remote address counts as non-local.
                                                                   If ip Is Nothing OrElse Not Net.IPAddress.IsLoopback(ip) Then Return Results.NotFound()
                                                                   Dim msg As String = String.Empty
                                                                   Dim exito As Boolean = RespaldoNubePos.EjecutarRespaldo("MANUAL", String.Empty, msg)
                                                                   Return Results.Ok(New RespaldoNubePos.RespaldoNubeAccionResponseDTO With {.Exito = exito, .Mensaje = msg})
                                                               End Function)

        app.MapGet("/api/admin/respaldo-nube/bitacora", Function(desde As Date?, hasta As Date?)
                                                            If Not Sesion.TienePermiso("bdConfig") Then Return SinPermisoBdConfig()
                                                            ' Either bound may be omitted independently. With
                                                            ' neither given, the range is the last 30 days
                                                            ' through today, e.g. on the 31st it runs from the
                                                            ' 1st. The code does not check that d is not after
                                                            ' h.
                                                            Dim d As Date = If(desde, DateTime.Today.AddDays(-30))
                                                            Dim h As Date = If(hasta, DateTime.Today)
                                                            Return Results.Ok(DataTableJson.AJson(RespaldoNubePos.ObtenerBitacoraRespaldos(d, h)))
                                                        End Function)

        ' Aviso diario de respaldos para el guardia de sesion.
        ' A diferencia de los demas endpoints del bloque, NO exige bdConfig sino el permiso
        ' respAvisoDiario; sin ese permiso regresa un aviso vacio.
        app.MapGet("/api/respaldo-nube/aviso-diario", Function()
                                                          ' A user ID of 0 means no signed-in user. It gets
                                                          ' 401 before any permission check, so only signed-in
                                                          ' users get the empty-notice fallback.
                                                          If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                          ' The empty DTO lets the session guard treat a user
                                                          ' without the permission as having nothing to show.
                                                          If Not Sesion.TienePermiso("respAvisoDiario") Then Return Results.Ok(New RespaldoNubePos.AvisoRespaldoDiarioDTO())
                                                          Try
                                                              Return Results.Ok(RespaldoNubePos.AvisoDiario(Sesion.UsuarioActualID))
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        ' Marca el aviso diario de respaldos explicitamente revisado (MarcarAvisoDiarioVisto):
        ' solo si el usuario tiene el permiso respAvisoDiario; si no lo tiene, regresa 200
        ' sin tocar nada (el front no deberia explotar el fetch).
        app.MapPost("/api/respaldo-nube/aviso-diario/visto", Function()
                                                                 If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                                 If Not Sesion.TienePermiso("respAvisoDiario") Then Return Results.Ok()
                                                                 RespaldoNubePos.MarcarAvisoDiarioVisto(Sesion.UsuarioActualID)
                                                                 Return Results.Ok()
                                                             End Function)

        ' Aviso del ultimo respaldo. Exige el permiso "bdConfig" (la configuracion del
        ' respaldo); sin el permiso regresa un objeto vacio en vez de un error.
        app.MapGet("/api/admin/respaldo-nube/aviso", Function()
                                                         ' Unlike the other bdConfig reads, a missing
                                                         ' permission returns an empty 200 object instead of
                                                         ' the 403 from SinPermisoBdConfig.
                                                         If Not Sesion.TienePermiso("bdConfig") Then Return Results.Ok(New RespaldoNubePos.RespaldoNubeAvisoDTO())
                                                         Return Results.Ok(RespaldoNubePos.ObtenerAviso())
                                                     End Function)

    End Sub

End Module
#End Region
End Namespace
