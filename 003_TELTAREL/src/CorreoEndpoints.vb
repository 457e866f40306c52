' Maps HTTP endpoints for the outgoing mail (SMTP) configuration and for delivering, printing and
' tracing CFDi documents. Each handler first asks PermisosApi for a denial result and returns it
' when it is not Nothing; otherwise it calls CorreoSalidaPos or ImpresionesCfdiPos and returns 200
' with the result. Mail configuration routes are scoped to the session's active company through
' EmpresaSesion, while CFDi routes use a permission check tied to the documentoId. Some handlers
' wrap the call so that an exception becomes a 400 with its message, and others let exceptions
' propagate.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Endpoints del correo de salida (SMTP) y del envío de CFDi.</summary>
Public Module CorreoEndpoints

    ''' <summary>
    ''' Clamps the active company id to at least 1, so a session value of 0 or a negative value
    ''' resolves to company 1.
    ''' </summary>
    Private Function EmpresaSesion() As Integer
        Return Math.Max(1, Sesion.EmpresaActivaId)
    End Function

    ''' <summary>
    ''' Shared error mapping that turns a caught exception into a 400 whose body carries only the
    ''' exception message.
    ''' </summary>
    Private Function Malo(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ''' <summary>
    ''' Registers every route on app. Each lambda reads Sesion when a request arrives, not when the
    ''' routes are mapped, so the current user and company come from the calling session.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Configuración del correo de salida.
        app.MapGet("/api/correo-salida",
            Function() As IResult
                ' Denegado returns a ready-made IResult when access is refused, or Nothing when
                ' the user may proceed.
                Dim permiso = PermisosApi.Denegado("sisCorreoSalida")
                If permiso IsNot Nothing Then Return permiso
                Try
                    Return Results.Ok(CorreoSalidaPos.ObtenerConfig(EmpresaSesion()))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Presets de proveedor de correo.
        app.MapGet("/api/correo-salida/presets",
            Function() As IResult
                Dim permiso = PermisosApi.Denegado("sisCorreoSalida")
                If permiso IsNot Nothing Then Return permiso
                ' This call is not wrapped in Try, so an exception here is not converted into a
                ' 400.
                Return Results.Ok(CorreoSalidaPos.Presets())
            End Function)

        app.MapPost("/api/correo-salida",
            Function(req As CorreoSalidaPos.CorreoSalidaConfigDTO) As IResult
                Dim permiso = PermisosApi.Denegado("sisCorreoSalida")
                If permiso IsNot Nothing Then Return permiso
                Try
                    ' Stores the configuration for the session company and passes the acting user
                    ' id along with it.
                    Return Results.Ok(CorreoSalidaPos.GuardarConfig(EmpresaSesion(),
                                      req, Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Correo de prueba.
        app.MapPost("/api/correo-salida/probar",
            Function(req As CorreoSalidaPos.ProbarCorreoRequestDTO) As IResult
                Dim permiso = PermisosApi.Denegado("sisCorreoSalida")
                If permiso IsNot Nothing Then Return permiso
                Try
                    ' A missing body or a missing Para is sent as an empty string instead of
                    ' Nothing, so EnviarPrueba is left to reject an empty recipient.
                    Return Results.Ok(CorreoSalidaPos.EnviarPrueba(EmpresaSesion(),
                                                                  If(req?.Para, "")))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Datos del CFDi para el envío por correo.
        app.MapGet("/api/facturacion/{documentoId}/correo",
            Function(documentoId As Long) As IResult
                ' The permission key is evaluated together with the documentoId, unlike the plain
                ' Denegado used for the mail configuration.
                Dim permiso = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisEnviarCfdiCorreo")
                If permiso IsNot Nothing Then Return permiso
                Try
                    Return Results.Ok(CorreoSalidaPos.ObtenerDatosCfdi(documentoId))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Envío manual; puede corregir el contacto si tiene permiso de clientes.
        app.MapPost("/api/facturacion/{documentoId}/enviar-correo",
            Function(documentoId As Long, req As CorreoSalidaPos.EnviarCfdiCorreoRequestDTO) As IResult
                Dim permiso = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisEnviarCfdiCorreo")
                If permiso IsNot Nothing Then Return permiso
                Try
                    ' The user may correct the contact when holding either client permission. The
                    ' flag is only passed down, and EnviarCfdi decides what actually changes.
                    Dim puedeCorregirContacto = Sesion.TienePermiso("posClientes") OrElse
                                                Sesion.TienePermiso("posCatalogoClientes")
                    Return Results.Ok(CorreoSalidaPos.EnviarCfdi(
                        documentoId, req, Sesion.UsuarioActualID, Sesion.LoginActual,
                        puedeCorregirContacto))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Envío automático del CFDi.
        app.MapPost("/api/facturacion/{documentoId}/enviar-automatico",
            Function(documentoId As Long) As IResult
                Dim permiso = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisEnviarCfdiCorreo")
                If permiso IsNot Nothing Then Return permiso
                ' There is no Try here, so a failed automatic send propagates instead of becoming
                ' a 400.
                Return Results.Ok(CorreoSalidaPos.EnviarAutomatico(documentoId, Sesion.UsuarioActualID))
            End Function)

        ' Historial de envíos de correo del CFDi.
        app.MapGet("/api/facturacion/{documentoId}/envios-correo",
            Function(documentoId As Long) As IResult
                Dim permiso = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisEnviarCfdiCorreo")
                If permiso IsNot Nothing Then Return permiso
                Return Results.Ok(CorreoSalidaPos.ObtenerEnvios(documentoId))
            End Function)

        ' Registra una impresión del CFDi.
        app.MapPost("/api/facturacion/{documentoId}/impreso",
            Function(documentoId As Long, req As ImpresionesCfdiPos.RegistrarImpresionRequestDTO) As IResult
                Dim permiso = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisFacturarCapturados")
                If permiso IsNot Nothing Then Return permiso
                Try
                    ' Wraps the count returned by Registrar in an object with a single Veces
                    ' field. A body without Formato records "CARTA", and a missing Equipo records
                    ' an empty string.
                    Return Results.Ok(New With {
                        .Veces = ImpresionesCfdiPos.Registrar(
                            documentoId, If(req?.Formato, "CARTA"), Sesion.UsuarioActualID,
                            Sesion.LoginActual, If(req?.Equipo, ""))})
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Rastro completo del CFDi (la bitácora del rastro de facturas).
        app.MapGet("/api/facturacion/{documentoId}/rastro",
            Function(documentoId As Long) As IResult
                Dim permiso = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, "fisConsultaCfdi", "fisEnviarCfdiCorreo")
                If permiso IsNot Nothing Then Return permiso
                Return Results.Ok(ImpresionesCfdiPos.ObtenerRastro(documentoId))
            End Function)

        ' Archivo del envío (zip).
        app.MapGet("/api/facturacion/envio-correo/{envioId}/archivo",
            Function(envioId As Long) As IResult
                ' Access is granted if the user holds either permission, and the fisConsultaCfdi
                ' denial is returned only when both are missing. The check is not tied to a
                ' document because only the envío id is known.
                If Not Sesion.TienePermiso("fisConsultaCfdi") AndAlso
                   Not Sesion.TienePermiso("fisEnviarCfdiCorreo") Then
                    Return PermisosApi.Denegado("fisConsultaCfdi")
                End If
                Dim archivo = CorreoSalidaPos.ObtenerArchivoEnvio(envioId)
                ' A Nothing from ObtenerArchivoEnvio gives a 404. Otherwise the bytes are returned
                ' as a zip file with archivo.Nombre as the download name.
                If archivo Is Nothing Then Return Results.NotFound()
                Return Results.File(archivo.Bytes, "application/zip", archivo.Nombre)
            End Function)

    End Sub

End Module
End Namespace
