' Exposes a GET endpoint that returns the price changes since a given document. It refuses
' requests without a current session user and turns any exception from the lookup into a 400 with
' its message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module PreciosDocumentoEndpoints

    Sub Mapear(app As WebApplication)
        app.MapGet(
            "/api/precios/cambios-desde-documento/{documentoId}",
            Function(documentoId As Long) As IResult
                ' A user id of 0 counts as no session, and the lookup is never reached.
                If Sesion.UsuarioActualID = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If
                Try
                    Return Results.Ok(PreciosDocumentoPos.ObtenerCambiosDesdeDocumento(documentoId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module
End Namespace
