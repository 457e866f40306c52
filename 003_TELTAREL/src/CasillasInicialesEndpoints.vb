Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module CasillasInicialesEndpoints

    Public Sub Mapear(app As WebApplication)

        ' Listado actual de casillas (TODAS las que ofrece el formulario /casillas-iniciales, incluida
        ' clientes_por_nombre que no esta en la tabla cat_parametros_globales) con su valor y si ya estan
        ' decididas. Gating por el ACCESO a la pantalla de casillas (no por la autorizacion interna: la
        ' gestiona el dueño desde la propia pantalla, igual que el endpoint de guardar).
        app.MapGet("/api/sistema/casillas-iniciales", Function()
            ' A denial from the permission check is returned as is, before the Try, so it never
            ' turns into a 400.
            Dim denegado = PermisosApi.Denegado("sisCasillasIniciales") : If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(CasillasInicialesPos.Listar())
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        ' Mapa clave -> decidido, para la navegacion (tarjeta "pendiente" en Directos). Solo sesion.
        app.MapGet("/api/sistema/casillas-iniciales/valores", Function() As IResult
            ' UsuarioActualID 0 means no session; any signed-in user can read the decided map, and
            ' no screen permission is checked.
            If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
            Try : Return Results.Ok(CasillasInicialesPos.ValoresDecididos()) : Catch ex As Exception : Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message}) : End Try
        End Function)

        ' Guarda todas las casillas de una vez: entran todas decididas, se hagan o no. Se protege como
        ' toda escritura (autorizacion interna sisCasillasIniciales).
        app.MapPost("/api/sistema/casillas-iniciales", Function(req As GuardarCasillaInicialDTO)
            Dim denegado = PermisosApi.Denegado("sisCasillasIniciales") : If denegado IsNot Nothing Then Return denegado
            Try
                ' The saving user id always comes from the session, never from the request.
                CasillasInicialesPos.Guardar(req, Sesion.UsuarioActualID)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
            Catch ex As Exception
                ' Any exception from Guardar comes back as a 400 carrying its message.
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

    End Sub

End Module

End Namespace
