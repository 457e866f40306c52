' Registers four minimal-API routes over SurtidoresPos: a list for one branch, the full catalog,
' save, and switching the active flag. Every handler first asks PermisosApi for a blocking result
' and returns it unchanged when it is not Nothing, before SurtidoresPos is touched. The two POST
' handlers turn any exception into a BadRequest whose ErrorResponseDTO carries the exception
' message. The request DTOs are bound from the JSON body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Class GuardarSurtidorRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property SucursalId As Integer?
    Public Property AccesoTodasSucursales As Boolean
    Public Property Activo As Boolean
    Public Property CajaSesionId As Long?
End Class

Public Class CambiarActivoSurtidorRequestDTO
    Public Property Id As Integer
    Public Property Activo As Boolean
End Class

Public Module SurtidoresEndpoints
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/surtidores/para-sucursal/{sucursalId}",
                   Function(sucursalId As Integer)
                       ' This checks posVenta rather than posSurtidores, so the sales permission
                       ' is enough to read one branch's list.
                       Dim bloqueo = PermisosApi.Denegado("posVenta")
                       If bloqueo IsNot Nothing Then Return bloqueo
                       Return Results.Ok(SurtidoresPos.ObtenerParaSucursal(sucursalId))
                   End Function)

        'Catálogo completo de surtidores para la pantalla admin.
        app.MapGet("/api/surtidores/catalogo",
                   Function()
                       Dim bloqueo = PermisosApi.Denegado("posSurtidores")
                       If bloqueo IsNot Nothing Then Return bloqueo
                       Return Results.Ok(SurtidoresPos.ObtenerTodos())
                   End Function)

        app.MapPost("/api/surtidores/guardar",
                    Function(req As GuardarSurtidorRequestDTO)
                        ' Edits (Id not 0) need posSurtidores outright. New records go through
                        ' DenegadoSalvoCaja with the request's branch, falling back to
                        ' Sesion.SucursalPrincipalID when SucursalId is null, plus the caja
                        ' session id and "SURTIDOR".
                        Dim bloqueo = If(req.Id <> 0,
                            PermisosApi.Denegado("posSurtidores"),
                            PermisosApi.DenegadoSalvoCaja(If(req.SucursalId, Sesion.SucursalPrincipalID), req.CajaSesionId, "SURTIDOR", "posSurtidores", "posSurtidores"))
                        If bloqueo IsNot Nothing Then Return bloqueo
                        Try
                            ' CajaSesionId is used only by the permission check and is not copied
                            ' into SurtidorDTO.
                            Dim surtidor As New SurtidorDTO() With {
                                .Id = req.Id,
                                .Codigo = req.Codigo,
                                .Nombre = req.Nombre,
                                .SucursalId = req.SucursalId,
                                .AccesoTodasSucursales = req.AccesoTodasSucursales,
                                .Activo = req.Activo
                            }
                            Dim nuevoId = SurtidoresPos.Guardar(surtidor)
                            ' The client receives whatever Id Guardar returns, wrapped as {Id}.
                            Return Results.Ok(New With {.Id = nuevoId})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapPost("/api/surtidores/activo",
                    Function(req As CambiarActivoSurtidorRequestDTO)
                        Dim bloqueo = PermisosApi.Denegado("posSurtidores")
                        If bloqueo IsNot Nothing Then Return bloqueo
                        Try
                            ' This route does not check whether the Id exists; a failure inside
                            ' CambiarActivo surfaces as a BadRequest.
                            SurtidoresPos.CambiarActivo(req.Id, req.Activo)
                            Return Results.Ok(New With {.ok = True})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)
    End Sub
End Module
End Namespace
