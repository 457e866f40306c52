' Maps the HTTP API for recruitment under /api/rh, covering skills, the question bank,
' interviewers, position profiles, the skills and questions tied to a position, vacancies,
' interviews and interview attachments. Each handler follows the same sequence: ask
' PermisosApi.Denegado for a refusal, return that refusal unchanged if there is one, then call one
' RhReclutamientoPos method and wrap its result in a 200 response. Any exception from that call
' becomes a 400 whose ErrorResponseDTO carries the exception message. The module keeps no state of
' its own, so the only required ordering is that Mapear runs on the WebApplication before the app
' starts serving requests.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Holds only the registration routine; all data work is delegated to RhReclutamientoPos and all
''' access decisions to PermisosApi.
''' </summary>
Public Module RhReclutamientoEndpoints
    ''' <summary>
    ''' Registers every route on the given application when called; a route added here after the app
    ''' has started serving would not take effect, so it is meant to be called during startup.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' -------- Skills --------
        app.MapGet("/api/rh/skills", Function(filtro As String, soloActivos As Boolean?) As IResult
                                         ' Two permission names are passed here because the skill
                                         ' list is read from both the position-profile screen and
                                         ' the question-bank screen; whether one or both grants
                                         ' are needed is decided inside Denegado.
                                         Dim denegado = PermisosApi.Denegado("rhPerfilPuesto", "rhBancoPreguntas")
                                         ' The permission check sits outside the Try, so a refusal
                                         ' is returned as Denegado built it and is never turned
                                         ' into the generic 400.
                                         If denegado IsNot Nothing Then Return denegado
                                         Try
                                             ' Missing query values are normalised before the
                                             ' call: no filtro becomes an empty string, and no
                                             ' soloActivos becomes False, so a bare GET passes
                                             ' ("", False).
                                             Return Results.Ok(RhReclutamientoPos.ListarSkills(If(filtro, ""), If(soloActivos, False)))
                                         Catch ex As Exception
                                             ' Every failure, including bad input rejected by the
                                             ' data layer, is reported as 400 with the raw
                                             ' exception text; clients see that message directly
                                             ' and get no 500 from this handler.
                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                         End Try
                                     End Function)

        app.MapPost("/api/rh/skills", Function(dto As RhSkillDTO) As IResult
                                          ' Writing a skill needs only rhPerfilPuesto, which is
                                          ' narrower than the read above that also accepts the
                                          ' question-bank permission.
                                          Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                          If denegado IsNot Nothing Then Return denegado
                                          Try
                                              ' The save returns the record's id, sent back as
                                              ' IdResponseDTO so the client can keep using it;
                                              ' whether this inserts or updates is left to
                                              ' GuardarSkill.
                                              Return Results.Ok(New IdResponseDTO With {.Id = RhReclutamientoPos.GuardarSkill(dto)})
                                          Catch ex As Exception
                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                          End Try
                                      End Function)

        ' -------- Banco de preguntas --------
        app.MapGet("/api/rh/preguntas", Function(filtro As String, soloActivas As Boolean?) As IResult
                                            Dim denegado = PermisosApi.Denegado("rhBancoPreguntas")
                                            If denegado IsNot Nothing Then Return denegado
                                            Try
                                                ' Same defaults as the skill list: absent filtro is
                                                ' "" and absent soloActivas is False.
                                                Return Results.Ok(RhReclutamientoPos.ListarPreguntas(If(filtro, ""),
                                                    If(soloActivas, False)))
                                            Catch ex As Exception
                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                            End Try
                                        End Function)

        app.MapPost("/api/rh/preguntas", Function(dto As RhPreguntaDTO) As IResult
                                             Dim denegado = PermisosApi.Denegado("rhBancoPreguntas")
                                             If denegado IsNot Nothing Then Return denegado
                                             Try
                                                 Return Results.Ok(New IdResponseDTO With {.Id = RhReclutamientoPos.GuardarPregunta(dto)})
                                             Catch ex As Exception
                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                             End Try
                                         End Function)

        ' -------- Entrevistadores --------
        app.MapGet("/api/rh/entrevistadores", Function(soloActivos As Boolean?) As IResult
                                                  ' Listing interviewers accepts the rhEntrevistadores
                                                  ' and rhEntrevista permission names, while saving
                                                  ' one below passes only rhEntrevistadores.
                                                  Dim denegado = PermisosApi.Denegado("rhEntrevistadores", "rhEntrevista")
                                                  If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' With no query string the call is
                                                      ' ListarEntrevistadores(False).
                                                      Return Results.Ok(RhReclutamientoPos.ListarEntrevistadores(If(soloActivos, False)))
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        app.MapPost("/api/rh/entrevistadores", Function(dto As RhEntrevistadorDTO) As IResult
                                                   Dim denegado = PermisosApi.Denegado("rhEntrevistadores")
                                                   If denegado IsNot Nothing Then Return denegado
                                                   Try
                                                       Return Results.Ok(New IdResponseDTO With {.Id = RhReclutamientoPos.GuardarEntrevistador(dto)})
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)

        ' -------- Puesto perfil --------
        app.MapGet("/api/rh/puesto-perfil", Function(puestoId As Integer) As IResult
                                                ' Every position-specific endpoint, reads and writes
                                                ' alike, is guarded by the single rhPerfilPuesto
                                                ' permission.
                                                Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                If denegado IsNot Nothing Then Return denegado
                                                Try
                                                    ' puestoId is a non-nullable Integer taken from the
                                                    ' query string, so a request without it fails model
                                                    ' binding and never reaches this call.
                                                    Return Results.Ok(RhReclutamientoPos.ObtenerPerfil(puestoId))
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        app.MapPost("/api/rh/puesto-perfil", Function(dto As RhPuestoPerfilDTO) As IResult
                                                 Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                 If denegado IsNot Nothing Then Return denegado
                                                 Try
                                                     ' The saved profile's id is returned in the same
                                                     ' IdResponseDTO shape as the other save endpoints.
                                                     Return Results.Ok(New IdResponseDTO With {.Id = RhReclutamientoPos.GuardarPerfil(dto)})
                                                 Catch ex As Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' -------- Skills de puesto --------
        app.MapGet("/api/rh/puesto-skills", Function(puestoId As Integer) As IResult
                                                Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                If denegado IsNot Nothing Then Return denegado
                                                Try
                                                    Return Results.Ok(RhReclutamientoPos.ListarSkillsDePuesto(puestoId))
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        app.MapPost("/api/rh/puesto-skills", Function(dto As RhPuestoSkillDTO) As IResult
                                                 Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                 If denegado IsNot Nothing Then Return denegado
                                                 Try
                                                     ' Assigning a skill returns an empty 200 rather than
                                                     ' an id, since the whole DTO is handed to
                                                     ' AsignarSkill and nothing comes back from it.
                                                     RhReclutamientoPos.AsignarSkill(dto)
                                                     Return Results.Ok()
                                                 Catch ex As Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' Removal uses POST with puestoId and skillId read from the query string, and both are
        ' declared nullable so their absence can be reported with a readable message instead of a
        ' binding failure.
        app.MapPost("/api/rh/puesto-skills/quitar", Function(puestoId As Integer?, skillId As Integer?) As IResult
                                                        Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        ' This check runs after the permission check, so a
                                                        ' caller without rhPerfilPuesto is refused before
                                                        ' being told about missing parameters; either
                                                        ' missing value alone is enough to reject the
                                                        ' request.
                                                        If Not puestoId.HasValue OrElse Not skillId.HasValue Then
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan puestoId y skillId."})
                                                        End If
                                                        Try
                                                            ' Both values are known to be present here, so
                                                            ' .Value cannot throw for a missing value.
                                                            RhReclutamientoPos.QuitarSkill(puestoId.Value, skillId.Value)
                                                            Return Results.Ok()
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)

        ' -------- Preguntas de puesto --------
        app.MapGet("/api/rh/puesto-preguntas", Function(puestoId As Integer) As IResult
                                                   Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                   If denegado IsNot Nothing Then Return denegado
                                                   Try
                                                       Return Results.Ok(RhReclutamientoPos.ListarPreguntasDePuesto(puestoId))
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)

        app.MapPost("/api/rh/puesto-preguntas", Function(dto As RhPuestoPreguntaDTO) As IResult
                                                    Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                    If denegado IsNot Nothing Then Return denegado
                                                    Try
                                                        ' Unlike the skill assignment, the body is unpacked
                                                        ' into puesto id, question id and Orden, so the
                                                        ' order a question takes within the position comes
                                                        ' entirely from the client.
                                                        RhReclutamientoPos.AsignarPregunta(dto.PuestoId, dto.PreguntaId, dto.Orden)
                                                        Return Results.Ok()
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        app.MapPost("/api/rh/puesto-preguntas/quitar", Function(puestoId As Integer?, preguntaId As Integer?) As IResult
                                                           Dim denegado = PermisosApi.Denegado("rhPerfilPuesto")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           ' Same guard as skill removal: if either id is
                                                           ' absent the request is rejected with a fixed
                                                           ' message and QuitarPregunta is never called.
                                                           If Not puestoId.HasValue OrElse Not preguntaId.HasValue Then
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan puestoId y preguntaId."})
                                                           End If
                                                           Try
                                                               RhReclutamientoPos.QuitarPregunta(puestoId.Value, preguntaId.Value)
                                                               Return Results.Ok()
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' -------- Vacantes --------
        app.MapGet("/api/rh/vacantes", Function(soloAbiertas As Boolean?, desde As Date?, hasta As Date?) As IResult
                                           Dim denegado = PermisosApi.Denegado("rhVacantes")
                                           If denegado IsNot Nothing Then Return denegado
                                           Try
                                               ' Here the default flips to True: GET
                                               ' /api/rh/vacantes with no query calls
                                               ' ListarVacantes(True, Nothing, Nothing), and desde
                                               ' and hasta are passed on as nullable dates without
                                               ' defaults.
                                               Return Results.Ok(RhReclutamientoPos.ListarVacantes(If(soloAbiertas, True), desde, hasta))
                                           Catch ex As Exception
                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                           End Try
                                       End Function)

        app.MapPost("/api/rh/vacantes", Function(dto As RhVacanteDTO) As IResult
                                            Dim denegado = PermisosApi.Denegado("rhVacantes")
                                            If denegado IsNot Nothing Then Return denegado
                                            Try
                                                ' Saving a vacancy needs the same rhVacantes
                                                ' permission as listing vacancies.
                                                Return Results.Ok(New IdResponseDTO With {.Id = RhReclutamientoPos.GuardarVacante(dto)})
                                            Catch ex As Exception
                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                            End Try
                                        End Function)

        ' -------- Entrevistas --------
        app.MapGet("/api/rh/entrevistas", Function(vacanteId As Integer?, filtro As String, soloActivas As Boolean?) As IResult
                                              Dim denegado = PermisosApi.Denegado("rhEntrevista")
                                              If denegado IsNot Nothing Then Return denegado
                                              Try
                                                  ' Missing values become 0, "" and True, so GET
                                                  ' /api/rh/entrevistas?vacanteId=5 calls
                                                  ' ListarEntrevistas(5, "", True); 0 is what reaches
                                                  ' the data layer when no vacancy is given.
                                                  Return Results.Ok(RhReclutamientoPos.ListarEntrevistas(
                                                      If(vacanteId, 0), If(filtro, ""), If(soloActivas, True)))
                                              Catch ex As Exception
                                                  Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                              End Try
                                          End Function)

        app.MapPost("/api/rh/entrevistas", Function(dto As RhEntrevistaDTO) As IResult
                                               Dim denegado = PermisosApi.Denegado("rhEntrevista")
                                               If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   ' Creating or updating an interview returns its id,
                                                   ' which is the value the attachment routes below
                                                   ' expect in their path.
                                                   Return Results.Ok(New IdResponseDTO With {.Id = RhReclutamientoPos.GuardarEntrevista(dto)})
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        ' -------- Archivo adjunto de la entrevista --------
        app.MapPost("/api/rh/entrevistas/{id:int}/archivo", Function(id As Integer, dto As ArchivoEntrevistaDTO) As IResult
                                                                ' The {id:int} route constraint means a non-numeric
                                                                ' id never matches this route, so the handler only
                                                                ' runs with an integer interview id.
                                                                Dim denegado = PermisosApi.Denegado("rhEntrevista")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' The file arrives as Base64 text inside JSON and is
                                                                    ' decoded here; a missing content field is replaced
                                                                    ' by an empty string first, and text that is not
                                                                    ' valid Base64 makes FromBase64String throw, which
                                                                    ' the Catch below turns into a 400.
                                                                    RhReclutamientoPos.GuardarArchivo(id, dto.Nombre,
                                                                        Convert.FromBase64String(If(dto.ContenidoBase64, "")))
                                                                    Return Results.Ok()
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        app.MapGet("/api/rh/entrevistas/{id:int}/archivo", Function(id As Integer) As IResult
                                                               Dim denegado = PermisosApi.Denegado("rhEntrevista")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Try
                                                                   ' The stored file is read back as raw bytes for the
                                                                   ' interview id in the path.
                                                                   Dim archivo = RhReclutamientoPos.ObtenerArchivo(id)
                                                                   ' A Nothing result means no file is stored for that
                                                                   ' interview, reported as 404 rather than as an empty
                                                                   ' 200.
                                                                   If archivo Is Nothing Then Return Results.NotFound()
                                                                   ' Only ContenidoBase64 is filled in the response,
                                                                   ' re-encoding the stored bytes so they can travel in
                                                                   ' JSON just as they arrived.
                                                                   Return Results.Ok(New ArchivoEntrevistaDTO With {
                                                                       .ContenidoBase64 = Convert.ToBase64String(archivo)})
                                                               Catch ex As Exception
                                                                   ' Failures while reading or encoding the file get
                                                                   ' the same 400-with-message treatment as every other
                                                                   ' route in this module.
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)

    End Sub
End Module
End Namespace
