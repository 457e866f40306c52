' Registers one GET route that returns the price changes since a given document, answering 400
' when there is no current user or the lookup throws.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module PreciosDocumentoEndpoints
    Public Sub Mapear(ByVal app As WebApplication)
        ' The {documentoId} route segment binds to the Long parameter by matching name.
        app.MapGet("/api/precios/cambios-desde-documento/{documentoId}",
            Function(ByVal documentoId As Long) As IResult
                ' Solo lectura, sin permiso raro
                If Sesion.UsuarioActualID = 0 Then
                    ' A current user ID of zero is treated as no session and answered with 400,
                    ' not 401.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If
                Try
                    Return Results.Ok(PreciosDocumentoPos.ObtenerCambiosDesdeDocumento(documentoId))
                Catch ex As Exception
                    ' Lookup failures surface as 400 with the exception message.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
