' Maps the draft document routes: save, list by type, discard and mark as converted, each
' delegating to BorradoresDocumentoPos. Every handler first rejects the request with 401 when
' Sesion.UsuarioActualID is 0. It then wraps the service call so that any exception returns 400
' with its message. Save and list return the service result, while discard and convert reply with
' a ResultadoSimpleDTO.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module BorradoresEndpoints

    ''' <summary>
    ''' Endpoints de borradores de documentos. Todos requieren un usuario
    ''' en sesion; el borrador nuevo queda a nombre de ese usuario.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapPost("/api/borradores",
            Function(req As BorradoresDocumentoPos.GuardarBorradorRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    ' The session user ID overwrites any UsuarioId the client sent, so the saved
                    ' draft belongs to the logged-in user whatever the request body says.
                    req.UsuarioId = Sesion.UsuarioActualID
                    ' The ID returned by Guardar is wrapped in a BorradorIdResponseDTO so the
                    ' client can refer to the draft in later discard or convert calls.
                    Return Results.Ok(New BorradorIdResponseDTO With {.Id = BorradoresDocumentoPos.Guardar(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/borradores",
            Function(tipo As String) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    Return Results.Ok(BorradoresDocumentoPos.Listar(tipo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/borradores/descartar",
            Function(req As BorradorAccionRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    Dim descartado As Boolean = BorradoresDocumentoPos.Descartar(req.Id)
                    ' A False result from Descartar is not treated as an error: it still answers
                    ' 200, with Exito False and a failure message.
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = descartado, .Mensaje = If(descartado, "Borrador descartado.", "No se pudo descartar el borrador.")})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/borradores/convertido",
            Function(req As BorradorAccionRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    ' MarcarConvertido returns nothing to check, so success is reported whenever
                    ' it does not throw.
                    BorradoresDocumentoPos.MarcarConvertido(req.Id, req.DocumentoId)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module

End Namespace
