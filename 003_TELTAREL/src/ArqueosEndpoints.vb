' Exposes the point-of-sale count (arqueo) operations as minimal API routes, all registered by
' Mapear. Each POST route runs the same chain: a permission check through PermisosApi.Denegado,
' then ValidarUsuarioDeLaSesion against Sesion.UsuarioActualID, then a call into ArqueosPos inside
' a Try. That Try turns any exception into a 400 carrying its message. GET routes only check
' permissions and pass ArqueosPos results to Results.Ok, converted by DataTableJson.AJson where
' they are tables.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL

    ''' <summary>Endpoints de arqueos del punto de venta.</summary>
    Public Module ArqueosEndpoints

        ''' <summary>
        ''' Returns Nothing when the request may proceed, which is why callers test IsNot Nothing;
        ''' otherwise it returns a 400. A session user id of 0 counts as no session and is rejected
        ''' even when the body also sends 0. Example: session user 7 with body UsuarioId 7 passes,
        ''' while body UsuarioId 8 is rejected.
        ''' </summary>
        Private Function ValidarUsuarioDeLaSesion(usuarioIdDelBody As Integer) As IResult
            If Sesion.UsuarioActualID = 0 OrElse usuarioIdDelBody <> Sesion.UsuarioActualID Then
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
            End If
            Return Nothing
        End Function

        Public Sub Mapear(app As WebApplication)

            ' POST /api/arqueos/caja
            app.MapPost("/api/arqueos/caja",
                Function(req As ArqueoCajaRequestDTO) As IResult
                    ' Permission is checked before the session user, so a caller without
                    ' posArqueoCaja gets the denial result whatever UsuarioId the body carries.
                    Dim denegado = PermisosApi.Denegado("posArqueoCaja")
                    If denegado IsNot Nothing Then Return denegado
                    Dim invalido = ValidarUsuarioDeLaSesion(req.UsuarioId)
                    If invalido IsNot Nothing Then Return invalido
                    ' Any failure raised inside ArqueosPos, including its own validation, reaches
                    ' the client only as a 400 with the exception message; this route produces no
                    ' other error status.
                    Try
                        Return Results.Ok(ArqueosPos.RegistrarArqueoCaja(
                            req.CajaSesionId, req.UsuarioId, req.EfectivoContado, req.Observaciones, req.Denominaciones, req.Ficha))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' POST /api/arqueos/tesoreria
            app.MapPost("/api/arqueos/tesoreria",
                Function(req As ArqueoTesoreriaRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("tesArqueo")
                    If denegado IsNot Nothing Then Return denegado
                    Dim invalido = ValidarUsuarioDeLaSesion(req.UsuarioId)
                    If invalido IsNot Nothing Then Return invalido
                    Try
                        Return Results.Ok(ArqueosPos.RegistrarArqueoTesoreria(
                            req.RepositorioId, req.UsuarioId, req.SaldoContado, req.Observaciones, req.Denominaciones, req.Ficha))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' POST /api/arqueos/tesoreria/ajuste
            app.MapPost("/api/arqueos/tesoreria/ajuste",
                Function(req As AjusteArqueoRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("tesArqueoAjuste")
                    If denegado IsNot Nothing Then Return denegado
                    Dim invalido = ValidarUsuarioDeLaSesion(req.UsuarioId)
                    If invalido IsNot Nothing Then Return invalido
                    Try
                        ' The returned document id is wrapped in DocumentoIdResponseDTO so the
                        ' client receives a JSON object rather than a bare number.
                        Dim documentoId = ArqueosPos.RegistrarAjusteArqueoTesoreria(
                            req.ArqueoId, req.UsuarioId, req.CuentaContableContraparteId, req.Ficha)
                        Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = documentoId})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' GET /api/arqueos/repositorios-arqueables
            app.MapGet("/api/arqueos/repositorios-arqueables",
                Function() As IResult
                    ' Two permission keys are passed here, unlike the other routes; how they
                    ' combine is decided inside PermisosApi.Denegado. GET routes skip the session
                    ' user check because they have no body carrying a user id.
                    Dim denegado = PermisosApi.Denegado("tesArqueo", "posArqueosConsulta")
                    If denegado IsNot Nothing Then Return denegado
                    Return Results.Ok(ArqueosPos.ObtenerRepositoriosArqueables())
                End Function)

            ' GET /api/arqueos/caja
            app.MapGet("/api/arqueos/caja",
                Function(sucursalId As Integer, cajaId As Integer, usuarioId As Integer, desde As DateTime, hasta As DateTime) As IResult
                    Dim denegado = PermisosApi.Denegado("posArqueosConsulta")
                    If denegado IsNot Nothing Then Return denegado
                    ' usuarioId here is a query-string filter, not compared with the session user
                    ' as in the POST routes; the parameters bind from the query because none
                    ' appear in the route template.
                    Return Results.Ok(DataTableJson.AJson(ArqueosPos.ObtenerArqueosCaja(sucursalId, cajaId, usuarioId, desde, hasta)))
                End Function)

            ' GET /api/arqueos/tesoreria
            app.MapGet("/api/arqueos/tesoreria",
                Function(repositorioId As Integer, desde As DateTime, hasta As DateTime) As IResult
                    Dim denegado = PermisosApi.Denegado("posArqueosConsulta")
                    If denegado IsNot Nothing Then Return denegado
                    Return Results.Ok(DataTableJson.AJson(ArqueosPos.ObtenerArqueosTesoreria(repositorioId, desde, hasta)))
                End Function)

            ' GET /api/arqueos/resumen-cajeros
            app.MapGet("/api/arqueos/resumen-cajeros",
                Function(sucursalId As Integer, desde As DateTime, hasta As DateTime) As IResult
                    Dim denegado = PermisosApi.Denegado("posArqueosConsulta")
                    If denegado IsNot Nothing Then Return denegado
                    Return Results.Ok(DataTableJson.AJson(ArqueosPos.ObtenerResumenPorCajero(sucursalId, desde, hasta)))
                End Function)

            ' GET /api/arqueos/{tipo}/{arqueoId}/denominaciones
            app.MapGet("/api/arqueos/{tipo}/{arqueoId}/denominaciones",
                Function(tipo As String, arqueoId As Long) As IResult
                    Dim denegado = PermisosApi.Denegado("posArqueosConsulta")
                    If denegado IsNot Nothing Then Return denegado
                    ' tipo and arqueoId come from the route segments, and tipo is passed to
                    ' ArqueosPos.ObtenerDenominacionesArqueo as received, with no check in this
                    ' route.
                    Return Results.Ok(DataTableJson.AJson(ArqueosPos.ObtenerDenominacionesArqueo(tipo, arqueoId)))
                End Function)

        End Sub

    End Module

End Namespace
