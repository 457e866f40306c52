' Exposes the HTTP API of the cameras module: recorders and their channels, live snapshots,
' recording status, clock reading and syncing, module settings, which cameras belong to each cash
' register, and the stored photos and mp4 clips of a document. Every handler first calls
' DenegadoVideo with the permission names for that route. A result other than Nothing is returned
' as is, so a disabled module or a refused permission ends the request before VideoPos is reached.
' The actual work is done in VideoPos, and exceptions are turned into 400 responses by Error400.
' The routes exist only once Mapear has been called on the application.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Net.Http.Headers

Namespace TELTAREL
Public Module VideoEndpoints

    ''' <summary>
    ''' The module check comes before the permission check. When VideoPos.ModuloDisponible is False,
    ''' every route answers 403 with this fixed message, whatever permissions the user holds.
    ''' Otherwise the names go to PermisosApi.Denegado, and callers treat a Nothing result as
    ''' permission to continue.
    ''' </summary>
    Private Function DenegadoVideo(ByVal ParamArray permisos() As String) As IResult
        If VideoPos.ModuloDisponible = False Then
            Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El modulo de Camaras no esta activo en esta instalacion."}, statusCode:=403)
        End If
        Return PermisosApi.Denegado(permisos)
    End Function

    ''' <summary>
    ''' Any exception, whether from validation or from a failure inside VideoPos, reaches the client
    ''' as 400 Bad Request with only the exception message in the body.
    ''' </summary>
    Private Function Error400(ByVal ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ' Endpoints del manejo de Camaras (grabadores) y su configuracion.
    Public Sub Mapear(ByVal app As WebApplication)

        ' Grabadores.
        app.MapGet("/api/video/grabadores",
                   Function()
                       ' Both permission names are passed to the check, so listing recorders is
                       ' not limited to the recorders permission as the write routes are.
                       Dim denegado = DenegadoVideo("sisVideoGrabadores", "posCajas")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Results.Ok(VideoPos.ListarGrabadores())
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        app.MapPost("/api/video/grabadores",
                    Function(g As VideoPos.GrabadorDTO)
                        Dim denegado = DenegadoVideo("sisVideoGrabadores")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            ' The value returned by GuardarGrabador is sent back as text in
                            ' Mensaje, and Exito is always True here. The current session user is
                            ' passed along with the DTO.
                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = VideoPos.GuardarGrabador(g, Sesion.UsuarioActualID).ToString})
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        ' Deletion uses POST on an /eliminar route rather than the DELETE verb. Any error raised
        ' by EliminarGrabador becomes a 400 response instead of the "Eliminado." reply.
        app.MapPost("/api/video/grabadores/{id}/eliminar",
                    Function(id As Integer)
                        Dim denegado = DenegadoVideo("sisVideoGrabadores")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            VideoPos.EliminarGrabador(id)
                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Eliminado."})
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        app.MapPost("/api/video/grabadores/{id}/probar",
                    Function(id As Integer)
                        Dim denegado = DenegadoVideo("sisVideoGrabadores")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            ' The text returned by ProbarGrabador is sent back with Exito fixed to
                            ' True. The client sees a failed test as Exito False only through a
                            ' 400 response, when ProbarGrabador throws.
                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = VideoPos.ProbarGrabador(id)})
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        app.MapGet("/api/video/grabadores/{id}/canales",
                   Function(id As Integer)
                       Dim denegado = DenegadoVideo("sisVideoGrabadores", "posCajas")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           ' Channels are readable with the same two permissions as the recorder
                           ' list, so a user setting up a register can choose a channel.
                           Return Results.Ok(VideoPos.CanalesDeGrabador(id))
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        ' Una foto en vivo por canal.
        app.MapGet("/api/video/grabadores/{id}/canales/{canal}/foto",
                   Function(id As Integer, canal As Integer)
                       Dim denegado = DenegadoVideo("sisVideoGrabadores", "posCajas")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           ' Range processing is off, so each snapshot is sent whole as image/jpeg
                           ' and never as partial content.
                           Return Results.File(VideoPos.FotoDeCanal(id, canal), "image/jpeg", enableRangeProcessing:=False)
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        app.MapGet("/api/video/grabadores/{id}/estado",
                   Function(id As Integer)
                       ' The recording status also accepts posVerVideoTicket, the permission used
                       ' for viewing a ticket's photos and clips.
                       Dim denegado = DenegadoVideo("sisVideoGrabadores", "posVerVideoTicket")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Results.Ok(VideoPos.EstadoGrabacion(id))
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        app.MapGet("/api/video/grabadores/{id}/reloj",
                   Function(id As Integer)
                       ' Reading a recorder's clock needs only the recorders permission, the same
                       ' as syncing it below.
                       Dim denegado = DenegadoVideo("sisVideoGrabadores")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Results.Ok(VideoPos.RelojDeGrabador(id))
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        app.MapPost("/api/video/grabadores/{id}/sincronizar-reloj",
                    Function(id As Integer)
                        Dim denegado = DenegadoVideo("sisVideoGrabadores")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            ' The current session user is passed to SincronizarReloj, and whatever
                            ' it returns is serialized as the response body.
                            Return Results.Ok(VideoPos.SincronizarReloj(id, Sesion.UsuarioActualID))
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        ' Configuracion del modulo.
        app.MapGet("/api/video/config",
                   Function()
                       Dim denegado = DenegadoVideo("sisVideoGrabadores")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           ' Reading and saving the module settings need only the recorders
                           ' permission.
                           Return Results.Ok(VideoPos.LeerConfigVideo())
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        app.MapPost("/api/video/config",
                    Function(c As VideoPos.ConfigVideoDTO)
                        Dim denegado = DenegadoVideo("sisVideoGrabadores")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            ' Saving returns the fixed message "Guardado."; a rejected
                            ' configuration shows up only as a 400 carrying the exception message.
                            VideoPos.GuardarConfigVideo(c)
                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        ' Camaras por caja.
        app.MapGet("/api/video/cajas/{cajaId}/camaras",
                   Function(cajaId As Integer)
                       ' The same two permissions as the recorder list, in the opposite order.
                       Dim denegado = DenegadoVideo("posCajas", "sisVideoGrabadores")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Results.Ok(VideoPos.CamarasDeCaja(cajaId))
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        app.MapPost("/api/video/cajas/{cajaId}/camaras/alternar",
                    Function(cajaId As Integer, grabadorId As Integer?, canal As Integer?, nombre As String)
                        Dim denegado = DenegadoVideo("posCajas")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            ' grabadorId and canal are nullable and are read from the request
                            ' rather than the route. When either one is missing, this throw lands
                            ' in the Catch below and becomes a 400 with this message.
                            If Not grabadorId.HasValue OrElse Not canal.HasValue Then Throw New ArgumentException("Falta el grabador o el canal.")
                            Dim agregada = VideoPos.AlternarCamara(cajaId, grabadorId.Value, canal.Value, nombre)
                            ' Exito reports whether the camera was added, not whether the call
                            ' worked. For example, when AlternarCamara returns False the camera
                            ' was removed, and the reply is Exito False with "Quitada de la
                            ' caja.", so clients must read Mensaje.
                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = agregada, .Mensaje = If(agregada, "Agregada a la caja.", "Quitada de la caja.")})
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        app.MapPost("/api/video/camaras/{id}/nombre",
                    Function(id As Integer, nombre As String)
                        ' Renaming needs only posCajas. nombre comes from the request and is
                        ' passed to RenombrarCamara as given, which may be Nothing when it is
                        ' absent.
                        Dim denegado = DenegadoVideo("posCajas")
                        If denegado IsNot Nothing Then Return denegado
                        Try
                            VideoPos.RenombrarCamara(id, nombre)
                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                        Catch ex As Exception
                            Return Error400(ex)
                        End Try
                    End Function)

        ' Las fotos grabadas de un documento.
        app.MapGet("/api/video/documentos/{documentoId}/fotos",
                   Function(documentoId As Long)
                       Dim denegado = DenegadoVideo("posVerVideoTicket")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           ' Document ids are Long, unlike the Integer ids used for recorders and
                           ' registers.
                           Return Results.Ok(VideoPos.FotosDeDocumento(documentoId))
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        ' El clip de video (mp4) de una foto.
        app.MapGet("/api/video/fotos/{fotoId}/video",
                   Function(fotoId As Long)
                       Dim denegado = DenegadoVideo("posVerVideoTicket")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           ' Range processing lets video players seek with Range requests. The
                           ' download name comes from the id, so fotoId 42 gives ticket_42.mp4.
                           Return Results.File(VideoPos.ClipDeFoto(fotoId), "video/mp4", "ticket_" & fotoId & ".mp4",
                                               enableRangeProcessing:=True)
                       Catch ex As Exception
                           Return Error400(ex)
                       End Try
                   End Function)

        ' La foto (jpg) de una foto.
        app.MapGet("/api/video/fotos/{fotoId}",
                   Function(fotoId As Long)
                       Dim denegado = DenegadoVideo("posVerVideoTicket")
                       If denegado IsNot Nothing Then Return denegado
                       ' This route has no Try, so an exception from JpgDeFoto is not turned into
                       ' a 400. A Nothing result gives 404. The route differs from the /video
                       ' route above only by its last segment.
                       Dim jpg = VideoPos.JpgDeFoto(fotoId)
                       If jpg Is Nothing Then Return Results.NotFound()
                       Return Results.File(jpg, "image/jpeg", enableRangeProcessing:=False)
                   End Function)

    End Sub

End Module
End Namespace
