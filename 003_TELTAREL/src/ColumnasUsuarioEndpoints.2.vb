' Exposes GET and POST on /api/usuario/columnas for the current session user. Both handlers first
' require a nonzero Sesion.UsuarioActualID and then delegate to ColumnasUsuarioPos to read or
' store that user's data. Any failure comes back as a 400 with an ErrorResponseDTO.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module ColumnasUsuarioEndpoints
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/usuario/columnas", Function()
            ' A zero user id counts as no session and is answered with 400, not 401, before
            ' storage is touched.
            If Sesion.UsuarioActualID = 0 Then
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
            End If
            Try
                Return Results.Ok(ColumnasUsuarioPos.Obtener(Sesion.UsuarioActualID))
            Catch ex As Exception
                ' Any exception's message goes back to the client verbatim as a 400.
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        app.MapPost("/api/usuario/columnas", Function(req As ColumnasUsuarioDTO)
            If Sesion.UsuarioActualID = 0 Then
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
            End If
            Try
                ColumnasUsuarioPos.Guardar(Sesion.UsuarioActualID, req)
                ' Echoes the posted body as received, not a copy reloaded from storage.
                Return Results.Ok(req)
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

    End Sub
End Module
End Namespace
