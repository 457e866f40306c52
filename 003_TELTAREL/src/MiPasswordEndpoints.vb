' Maps one POST route that lets the logged-in user change their own password. The identity comes
' from Sesion.UsuarioActualID, never from the request body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Sistema - cambio de contraseña propia.</summary>
Public Module MiPasswordEndpoints

    Public Sub Mapear(app As WebApplication)

        ' Cada usuario cambia su PROPIA contraseña — solo requiere sesión.
        app.MapPost("/api/sistema/mi-password",
            Function(req As CambiarMiPasswordDTO) As IResult
                ' A value of 0 means no user is logged in, so the route answers 401 before reading
                ' the body.
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    ' A missing body makes req.Actual throw inside the Try, so it comes back as a
                    ' 400 with the exception message. The same happens to any rejection raised by
                    ' CambiarMiPassword.
                    UsuariosPos.CambiarMiPassword(Sesion.UsuarioActualID, req.Actual, req.Nueva)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Contrasena cambiada."})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
