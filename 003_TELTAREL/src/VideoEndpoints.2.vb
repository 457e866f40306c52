' Exposes the point-of-sale video features as HTTP routes: recorder setup, the video
' configuration, the cameras linked to each register, and the photos and MP4 clips attached to a
' ticket. Every handler first calls DenegadoVideo. It returns 403 when the video module is
' unavailable and otherwise defers to PermisosApi.Denegado, and any non-Nothing result is sent
' back unchanged. Handlers then delegate to VideoPos and wrap its result as a JSON body, a JPEG or
' an MP4. Exceptions inside the Try blocks become 400 responses through Error400. Mapear must run
' on the WebApplication before it starts serving for any of these routes to exist.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Net.Http.Headers

Namespace TELTAREL
''' <summary>Endpoints HTTP de Video POS: configuracion del grabador, consulta de camaras,
''' fotos del ticket y playback del clip.</summary>
Public Module VideoEndpoints

    ' Si el modulo de Video no esta disponible se responde 403; si lo esta, se validan los permisos.
    Private Function DenegadoVideo(ParamArray permisos As String()) As IResult
        ' The module check runs before any permission check, so while the module is unavailable
        ' every caller gets this fixed 403 message, whatever permissions they hold.
        If Not VideoPos.ModuloDisponible() Then
            ' Results.Json is used rather than a typed helper so the body is still the shared
            ' ErrorResponseDTO shape while the status code is set to 403 explicitly.
            Return Results.Json(New ErrorResponseDTO With {
                .Mensaje = "El modulo de Camaras no esta activo en esta instalacion."}, statusCode:=403)
        End If
        ' Callers treat Nothing as permission to proceed; any other value is an IResult they
        ' return as-is. The permission names passed in are forwarded untouched, so which of them
        ' suffice is decided by PermisosApi.
        Return PermisosApi.Denegado(permisos)
    End Function

    ''' <summary>
    ''' Central mapping for failures inside the Try blocks: any exception, whether thrown by
    ''' VideoPos or by the handler itself, becomes a 400 whose Mensaje is the exception's own
    ''' message text.
    ''' </summary>
    Private Function Error400(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ''' <summary>
    ''' Each route below follows the same pattern: guard, Try, call into VideoPos, wrap the result.
    ''' Route templates are matched as whole patterns, so registration order does not decide between
    ''' "/fotos/{fotoId}" and "/fotos/{fotoId}/video".
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' -----------------------------------------------------------------------------------
        ' CONFIGURACION DEL GRABADOR
        ' -----------------------------------------------------------------------------------

        ' Grabadores registrados.
        app.MapGet("/api/video/grabadores", Function() As IResult
                                                ' Read-only listing accepts either of two permission
                                                ' names, so register configuration screens can read
                                                ' recorders too. The write routes below pass only
                                                ' "sisVideoGrabadores".
                                                Dim denegado = DenegadoVideo("sisVideoGrabadores", "posCajas")
                                                If denegado IsNot Nothing Then Return denegado
                                                Try
                                                    ' Results.Ok serializes whatever ListarGrabadores
                                                    ' returns as the JSON body with status 200.
                                                    Return Results.Ok(VideoPos.ListarGrabadores())
                                                Catch ex As Exception
                                                    Return Error400(ex)
                                                End Try
                                            End Function)

        ' Crea o actualiza un grabador; devuelve el ID.
        app.MapPost("/api/video/grabadores", Function(g As VideoPos.GrabadorDTO) As IResult
                                                 ' The GrabadorDTO is bound from the JSON request
                                                 ' body by minimal-API conventions. A body that
                                                 ' cannot be bound is rejected by the framework
                                                 ' before this guard runs.
                                                 Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                                 If denegado IsNot Nothing Then Return denegado
                                                 Try
                                                     ' The saved recorder's ID is returned as text in
                                                     ' Mensaje rather than as a number; for example, a
                                                     ' returned ID of 7 yields {"Exito": true, "Mensaje":
                                                     ' "7"}. The current session user's ID is passed
                                                     ' along with the DTO.
                                                     Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = VideoPos.GuardarGrabador(g, Sesion.UsuarioActualID).ToString})
                                                 Catch ex As Exception
                                                     Return Error400(ex)
                                                 End Try
                                             End Function)

        ' Elimina un grabador.
        app.MapPost("/api/video/grabadores/{id}/eliminar", Function(id As Integer) As IResult
                                                               Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Try
                                                                   ' EliminarGrabador returns nothing to check, so
                                                                   ' success is reported only when it completes without
                                                                   ' throwing. Any failure surfaces as a 400 with its
                                                                   ' message.
                                                                   VideoPos.EliminarGrabador(id)
                                                                   Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Eliminado."})
                                                               Catch ex As Exception
                                                                   Return Error400(ex)
                                                               End Try
                                                           End Function)

        ' Prueba la conexion con el grabador.
        app.MapPost("/api/video/grabadores/{id}/probar", Function(id As Integer) As IResult
                                                             Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' The text ProbarGrabador returns is placed in
                                                                 ' Mensaje with Exito always True, so a failed test
                                                                 ' only shows as Exito = False if ProbarGrabador
                                                                 ' throws and Error400 answers instead.
                                                                 Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = VideoPos.ProbarGrabador(id)})
                                                             Catch ex As Exception
                                                                 Return Error400(ex)
                                                             End Try
                                                         End Function)

        ' Canales (camaras) de un grabador. Lo consultan sisVideoGrabadores y posCajas.
        app.MapGet("/api/video/grabadores/{id}/canales", Function(id As Integer) As IResult
                                                             ' The {id} route value binds to an Integer; a
                                                             ' non-numeric segment is rejected by the framework
                                                             ' before this handler runs.
                                                             Dim denegado = DenegadoVideo("sisVideoGrabadores", "posCajas")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 Return Results.Ok(VideoPos.CanalesDeGrabador(id))
                                                             Catch ex As Exception
                                                                 Return Error400(ex)
                                                             End Try
                                                         End Function)

        ' Imagen actual de un canal para el modal de seleccion.
        app.MapGet("/api/video/grabadores/{id}/canales/{canal}/foto", Function(id As Integer, canal As Integer) As IResult
                                                                          Dim denegado = DenegadoVideo("sisVideoGrabadores", "posCajas")
                                                                          If denegado IsNot Nothing Then Return denegado
                                                                          Try
                                                                              ' Served as image/jpeg with no download name, so
                                                                              ' browsers can display it inline in the selection
                                                                              ' modal. Whatever FotoDeCanal returns must match one
                                                                              ' of the Results.File overloads.
                                                                              Return Results.File(VideoPos.FotoDeCanal(id, canal), "image/jpeg")
                                                                          Catch ex As Exception
                                                                              Return Error400(ex)
                                                                          End Try
                                                                      End Function)

        ' Estado de grabacion del grabador.
        app.MapGet("/api/video/grabadores/{id}/estado", Function(id As Integer) As IResult
                                                            ' Recording status is also open to
                                                            ' "posVerVideoTicket", letting ticket viewers see
                                                            ' the recorder's state alongside a clip.
                                                            Dim denegado = DenegadoVideo("sisVideoGrabadores", "posVerVideoTicket")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Try
                                                                Return Results.Ok(VideoPos.EstadoGrabacion(id))
                                                            Catch ex As Exception
                                                                Return Error400(ex)
                                                            End Try
                                                        End Function)

        ' Reloj del grabador.
        app.MapGet("/api/video/grabadores/{id}/reloj", Function(id As Integer) As IResult
                                                           ' Only reads the recorder clock; changing it goes
                                                           ' through the sincronizar-reloj route below.
                                                           Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               Return Results.Ok(VideoPos.RelojDeGrabador(id))
                                                           Catch ex As Exception
                                                               Return Error400(ex)
                                                           End Try
                                                       End Function)

        ' Sincroniza el reloj del grabador y devuelve el resultado.
        app.MapPost("/api/video/grabadores/{id}/sincronizar-reloj", Function(id As Integer) As IResult
                                                                        Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                                                        If denegado IsNot Nothing Then Return denegado
                                                                        Try
                                                                            ' Unlike the other write routes, the result of
                                                                            ' SincronizarReloj is returned directly as the JSON
                                                                            ' body instead of being wrapped in
                                                                            ' ResultadoSimpleDTO.
                                                                            Return Results.Ok(VideoPos.SincronizarReloj(id, Sesion.UsuarioActualID))
                                                                        Catch ex As Exception
                                                                            Return Error400(ex)
                                                                        End Try
                                                                    End Function)

        ' -----------------------------------------------------------------------------------
        ' CONFIGURACION DE VIDEO POS
        ' -----------------------------------------------------------------------------------

        app.MapGet("/api/video/config", Function() As IResult
                                            ' Reading and saving the global video configuration
                                            ' both require "sisVideoGrabadores" alone.
                                            Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                            If denegado IsNot Nothing Then Return denegado
                                            Try
                                                Return Results.Ok(VideoPos.LeerConfigVideo())
                                            Catch ex As Exception
                                                Return Error400(ex)
                                            End Try
                                        End Function)

        app.MapPost("/api/video/config", Function(c As VideoPos.ConfigVideoDTO) As IResult
                                             Dim denegado = DenegadoVideo("sisVideoGrabadores")
                                             If denegado IsNot Nothing Then Return denegado
                                             Try
                                                 ' GuardarConfigVideo returns nothing, so "Guardado."
                                                 ' is reported once it completes without an
                                                 ' exception.
                                                 VideoPos.GuardarConfigVideo(c)
                                                 Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                                             Catch ex As Exception
                                                 Return Error400(ex)
                                             End Try
                                         End Function)

        ' -----------------------------------------------------------------------------------
        ' CAJAS
        ' -----------------------------------------------------------------------------------

        app.MapGet("/api/video/cajas/{cajaId}/camaras", Function(cajaId As Integer) As IResult
                                                            ' Same two permission names as the recorder listing,
                                                            ' passed in the opposite order.
                                                            Dim denegado = DenegadoVideo("posCajas", "sisVideoGrabadores")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Try
                                                                Return Results.Ok(VideoPos.CamarasDeCaja(cajaId))
                                                            Catch ex As Exception
                                                                Return Error400(ex)
                                                            End Try
                                                        End Function)

        ' Agrega o quita una camara a la caja.
        app.MapPost("/api/video/cajas/{cajaId}/camaras/alternar", Function(cajaId As Integer, grabadorId As Integer?, canal As Integer?, nombre As String) As IResult
                                                                      ' Changing a register's cameras requires "posCajas"
                                                                      ' only. grabadorId, canal and nombre are not in the
                                                                      ' route template, so minimal APIs bind them from the
                                                                      ' query string.
                                                                      Dim denegado = DenegadoVideo("posCajas")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      Try
                                                                          ' Both numbers are nullable so that a missing query
                                                                          ' value reaches this check and produces the
                                                                          ' explanatory 400 message. Otherwise the framework's
                                                                          ' own binding error would answer instead.
                                                                          If Not grabadorId.HasValue OrElse Not canal.HasValue Then Throw New ArgumentException("Falta el grabador o el canal.")
                                                                          ' Indica si la camara quedo agregada (true) o quitada (false) de la caja.
                                                                          Dim agregada = VideoPos.AlternarCamara(cajaId, grabadorId.Value, canal.Value, nombre)
                                                                          ' Exito mirrors the toggle outcome rather than
                                                                          ' success. Adding channel 3 to a register yields
                                                                          ' Exito True, "Agregada a la caja."; repeating the
                                                                          ' same call removes it and yields status 200 with
                                                                          ' Exito False, "Quitada de la caja."
                                                                          Return Results.Ok(New ResultadoSimpleDTO With {.Exito = agregada, .Mensaje = If(agregada, "Agregada a la caja.", "Quitada de la caja.")})
                                                                      Catch ex As Exception
                                                                          Return Error400(ex)
                                                                      End Try
                                                                  End Function)

        ' Renombra una camara.
        app.MapPost("/api/video/camaras/{id}/nombre", Function(id As Integer, nombre As String) As IResult
                                                          Dim denegado = DenegadoVideo("posCajas")
                                                          If denegado IsNot Nothing Then Return denegado
                                                          Try
                                                              ' The camera is addressed by its own ID here, not by
                                                              ' register, recorder and channel; nombre again comes
                                                              ' from the query string.
                                                              VideoPos.RenombrarCamara(id, nombre)
                                                              Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                                                          Catch ex As Exception
                                                              Return Error400(ex)
                                                          End Try
                                                      End Function)

        ' -----------------------------------------------------------------------------------
        ' FOTOS Y VIDEOS DEL TICKET
        ' -----------------------------------------------------------------------------------

        ' Lista de fotos de un ticket.
        app.MapGet("/api/video/documentos/{documentoId}/fotos", Function(documentoId As Long) As IResult
                                                                    ' documentoId is a Long, matching the ticket
                                                                    ' identifier type; photo IDs below are Long as well.
                                                                    Dim denegado = DenegadoVideo("posVerVideoTicket")
                                                                    If denegado IsNot Nothing Then Return denegado
                                                                    Try
                                                                        Return Results.Ok(VideoPos.FotosDeDocumento(documentoId))
                                                                    Catch ex As Exception
                                                                        Return Error400(ex)
                                                                    End Try
                                                                End Function)

        ' Clip MP4 de una foto, servido con soporte de rangos.
        app.MapGet("/api/video/fotos/{fotoId}/video", Function(fotoId As Long) As IResult
                                                          ' Clip and image routes both require
                                                          ' "posVerVideoTicket".
                                                          Dim denegado = DenegadoVideo("posVerVideoTicket")
                                                          If denegado IsNot Nothing Then Return denegado
                                                          Try
                                                              ' enableRangeProcessing lets the server answer HTTP
                                                              ' Range requests, so players can seek without
                                                              ' downloading the whole clip. The download name is
                                                              ' built from the ID, for example fotoId 42 gives
                                                              ' "ticket_42.mp4".
                                                              Return Results.File(VideoPos.ClipDeFoto(fotoId), "video/mp4", "ticket_" & fotoId & ".mp4", enableRangeProcessing:=True)
                                                          Catch ex As Exception
                                                              Return Error400(ex)
                                                          End Try
                                                      End Function)

        ' Imagen de una foto.
        app.MapGet("/api/video/fotos/{fotoId}", Function(fotoId As Long) As IResult
                                                    Dim denegado = DenegadoVideo("posVerVideoTicket")
                                                    If denegado IsNot Nothing Then Return denegado
                                                    ' This route has no Try block, so the only not-found
                                                    ' signal handled here is a Nothing return from
                                                    ' JpgDeFoto.
                                                    Dim bytes = VideoPos.JpgDeFoto(fotoId)
                                                    ' A missing image maps to 404, unlike the other
                                                    ' routes, where problems reported by VideoPos
                                                    ' through exceptions become 400.
                                                    If bytes Is Nothing Then Return Results.NotFound()
                                                    Return Results.File(bytes, "image/jpeg")
                                                End Function)

    End Sub
End Module
End Namespace
