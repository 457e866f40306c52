' Registers the HTTP routes for outgoing mail settings, test sends, sending a CFDI by mail, the
' send log, print registration, the audit trail and attachment download. All handlers except the
' attachment download first ask PermisosApi for a denial result. They return it when it is not
' Nothing, and otherwise delegate to CorreoSalidaPos or ImpresionesCfdiPos and wrap the result in
' 200 OK. Settings routes check global permissions and use the session company. Per-document
' routes check through DenegadoFacturarDesdeCaja with the document id. Most handlers turn
' exceptions into 400 through Malo, but presets, enviar-automatico, envios-correo, rastro and
' archivo have no Try, so their exceptions leave the handler.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
''' <summary>
''' Correo saliente institucional. La configuración y el envío viven en
''' <see cref="CorreoSalidaPos"/>; aquí sólo se transporta y se gobierna el
''' permiso.
''' </summary>

Public Module CorreoEndpoints
    ''' <summary>Empresa para la sesión (mínimo 1).</summary>
    Private Function EmpresaSesion() As Integer
        ' A company id of zero or below is raised to 1, so 0 gives 1 while 3 stays 3.
        Return Math.Max(1, Sesion.EmpresaActivaId)
    End Function

    ''' <summary>
    ''' Turns any exception into a 400 whose ErrorResponseDTO carries the exception message, so the
    ''' client sees the server's text.
    ''' </summary>
    Private Function Malo(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)

        ' Configuración actual, presets y guardado de la configuración global.
        app.MapGet("/api/correo-salida",
            Function()
                ' Denegado returns a ready response when access is refused and Nothing when it is
                ' allowed, which is why the handler returns f only when it is set.
                Dim f = PermisosApi.Denegado(New String() {"sisCorreoSalida"})
                If f IsNot Nothing Then Return f
                Try
                    Return Results.Ok(CorreoSalidaPos.ObtenerConfig(EmpresaSesion()))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        app.MapGet("/api/correo-salida/presets",
            Function()
                Dim f = PermisosApi.Denegado(New String() {"sisCorreoSalida"})
                If f IsNot Nothing Then Return f
                ' Presets take no company id and run outside any Try.
                Return Results.Ok(CorreoSalidaPos.Presets())
            End Function)

        app.MapPost("/api/correo-salida",
            Function(req As CorreoSalidaPos.CorreoSalidaConfigDTO)
                Dim f = PermisosApi.Denegado(New String() {"sisCorreoSalida"})
                If f IsNot Nothing Then Return f
                Try
                    ' The settings are saved for the session company, and the current user id is
                    ' passed along with them.
                    Return Results.Ok(CorreoSalidaPos.GuardarConfig(EmpresaSesion(), req, Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Envía un correo de prueba.
        app.MapPost("/api/correo-salida/probar",
            Function(req As CorreoSalidaPos.ProbarCorreoRequestDTO)
                Dim f = PermisosApi.Denegado(New String() {"sisCorreoSalida"})
                If f IsNot Nothing Then Return f
                Try
                    ' A null body or a missing Para becomes an empty string, so checking the
                    ' recipient is left to EnviarPrueba.
                    Return Results.Ok(CorreoSalidaPos.EnviarPrueba(EmpresaSesion(), If(req?.Para, "")))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Datos del CFDI para precargar el diálogo de envío (receptor de la factura).
        app.MapGet("/api/facturacion/{documentoId}/correo",
            Function(documentoId As Long)
                ' This check receives the document id as well as the permission list, so the
                ' outcome can depend on the document and not only on the user.
                Dim f = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, New String() {"fisEnviarCfdiCorreo"})
                If f IsNot Nothing Then Return f
                Try
                    Return Results.Ok(CorreoSalidaPos.ObtenerDatosCfdi(documentoId))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Envía el CFDI por correo.
        app.MapPost("/api/facturacion/{documentoId}/enviar-correo",
            Function(documentoId As Long, req As CorreoSalidaPos.EnviarCfdiCorreoRequestDTO)
                Dim f = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, New String() {"fisEnviarCfdiCorreo"})
                If f IsNot Nothing Then Return f
                Try
                    ' True when the user holds either client permission. It is handed to
                    ' EnviarCfdi together with the user id and login.
                    Dim esClientes = Sesion.TienePermiso("posClientes") OrElse Sesion.TienePermiso("posCatalogoClientes")
                    Return Results.Ok(CorreoSalidaPos.EnviarCfdi(documentoId, req, Sesion.UsuarioActualID, Sesion.LoginActual, esClientes))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        ' Envío automático tras facturar.
        app.MapPost("/api/facturacion/{documentoId}/enviar-automatico",
            Function(documentoId As Long)
                Dim f = PermisosApi.DenegadoFacturarDesdeCaja(documentoId, New String() {"fisEnviarCfdiCorreo"})
                If f IsNot Nothing Then Return f
                ' No Try here, so a failure is not converted to a 400 by Malo.
                Return Results.Ok(CorreoSalidaPos.EnviarAutomatico(documentoId, Sesion.UsuarioActualID))
            End Function)

        ' Bandeja de envíos: cada intento de correo del comprobante.
        app.MapGet("/api/facturacion/{documentoId}/envios-correo",
            Function(documentoId As Long)
                Dim f = PermisosApi.DenegadoFacturarDesdeCaja(documentoId,
                    New String() {"fisConsultaCfdi", "fisEnviarCfdiCorreo"})
                If f IsNot Nothing Then Return f
                Return Results.Ok(CorreoSalidaPos.ObtenerEnvios(documentoId))
            End Function)

        ' Impresiones del CFDI y rastro de auditoría.
        app.MapPost("/api/facturacion/{documentoId}/impreso",
            Function(documentoId As Long, req As ImpresionesCfdiPos.RegistrarImpresionRequestDTO)
                Dim f = PermisosApi.DenegadoFacturarDesdeCaja(documentoId,
                    New String() {"fisConsultaCfdi", "fisFacturarCapturados"})
                If f IsNot Nothing Then Return f
                Try
                    ' A missing body or format defaults to "CARTA" and a missing Equipo to an
                    ' empty string. The integer from Registrar is wrapped in Resultado(Of
                    ' Integer).
                    Return Results.Ok(New Resultado(Of Integer)(
                        ImpresionesCfdiPos.Registrar(documentoId, If(req?.Formato, "CARTA"),
                            Sesion.UsuarioActualID, Sesion.LoginActual, If(req?.Equipo, ""))))
                Catch ex As Exception
                    Return Malo(ex)
                End Try
            End Function)

        app.MapGet("/api/facturacion/{documentoId}/rastro",
            Function(documentoId As Long)
                Dim f = PermisosApi.DenegadoFacturarDesdeCaja(documentoId,
                    New String() {"fisConsultaCfdi", "fisEnviarCfdiCorreo"})
                If f IsNot Nothing Then Return f
                Return Results.Ok(ImpresionesCfdiPos.ObtenerRastro(documentoId))
            End Function)

        ' Descarga del archivo adjunto de un envío (CFDI zip).
        app.MapGet("/api/facturacion/envio-correo/{envioId}/archivo",
            Function(envioId As Long)
                ' Access is allowed with either permission. Only when both are missing is Denegado
                ' called, with just fisConsultaCfdi, to build the refusal. There is no
                ' per-document check because only the send id is known.
                If Not Sesion.TienePermiso("fisConsultaCfdi") AndAlso Not Sesion.TienePermiso("fisEnviarCfdiCorreo") Then
                    Return PermisosApi.Denegado(New String() {"fisConsultaCfdi"})
                End If
                Dim archivo = CorreoSalidaPos.ObtenerArchivoEnvio(envioId)
                ' An unknown send id, for which ObtenerArchivoEnvio returns Nothing, yields 404.
                If archivo Is Nothing Then Return Results.NotFound()
                ' The bytes go out as application/zip, with archivo.Nombre as the download file
                ' name.
                Return Results.File(archivo.Bytes, "application/zip", archivo.Nombre)
            End Function)
    End Sub

End Module
End Namespace
