' Reads and saves per-user column configurations, always keyed by the session user and never by a
' client-supplied id. Both routes refuse a session with user id 0 before touching storage, and
' turn any storage exception into a 400 with its message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module ColumnasUsuarioEndpoints

  Public Sub Mapear(app As WebApplication)
    ' ─── Leer todas las configs de columnas del usuario actual ───────────
    app.MapGet("/api/usuario/columnas",
               Function() As IResult
                 ' A user id of 0 means no one is logged in, so the request is answered with a 400
                 ' rather than reading columns for user 0.
                 If Sesion.UsuarioActualID = 0 Then
                   Return Results.BadRequest(New ErrorResponseDTO With {
                     .Mensaje = "Sesion invalida: no hay usuario."})
                 End If

                 Try
                   Return Results.Ok(
                     ColumnasUsuarioPos.Obtener(Sesion.UsuarioActualID))
                 Catch ex As Exception
                   Return Results.BadRequest(New ErrorResponseDTO With {
                     .Mensaje = ex.Message})
                 End Try
               End Function)

    ' ─── Guardar la config de columnas de un menu ────────────────────────
    app.MapPost("/api/usuario/columnas",
                Function(req As ColumnasUsuarioDTO) As IResult
                  If Sesion.UsuarioActualID = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {
                      .Mensaje = "Sesion invalida: no hay usuario."})
                  End If

                  Try
                    ColumnasUsuarioPos.Guardar(Sesion.UsuarioActualID, req)
                    ' The reply echoes the request as received, not a copy re-read from storage
                    ' after the save.
                    Return Results.Ok(req)
                  Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                      .Mensaje = ex.Message})
                  End Try
                End Function)
  End Sub

End Module
End Namespace
