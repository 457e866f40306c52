' Exposes the surtidor catalogue over HTTP with four routes: two reads and two writes. Each
' handler first asks PermisosApi for a denial result and returns it unchanged when it is not
' Nothing; otherwise it hands the work to SurtidoresPos. Both write handlers catch any exception
' and answer 400 with its message in ErrorResponseDTO. POST routes take their request DTO from the
' body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Body for the save route. An Id of 0 selects the creation permission path (see the handler), and
''' any other Id uses the plain catalogue permission check.
''' </summary>
Public Class GuardarSurtidorRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    ''' <summary>
    ''' Nullable. When it is Nothing, the permission check uses Sesion.SucursalPrincipalID instead,
    ''' but Nothing is still what goes into the saved SurtidorDTO.
    ''' </summary>
    Public Property SucursalId As Integer?
    Public Property AccesoTodasSucursales As Boolean
    Public Property Activo As Boolean
    ''' <summary>
    ''' Used only in the permission check for new records. It is not copied into the SurtidorDTO.
    ''' </summary>
    Public Property CajaSesionId As Long?
End Class

Public Class CambiarActivoSurtidorRequestDTO
    Public Property Id As Integer
    Public Property Activo As Boolean
End Class

Public Module SurtidoresEndpoints
    Public Sub Mapear(app As WebApplication)
        ' Listing by branch is guarded by the "posVenta" lock rather than "posSurtidores", so it
        ' uses a different permission from the catalogue routes.
        app.MapGet("/api/surtidores/para-sucursal/{sucursalId}", Function(sucursalId As Integer) As IResult
                                                                     Dim denegado = PermisosApi.Denegado("posVenta")
                                                                     If denegado IsNot Nothing Then Return denegado
                                                                     Return Results.Ok(SurtidoresPos.ObtenerParaSucursal(sucursalId))
                                                                 End Function)
        app.MapGet("/api/surtidores/catalogo", Function() As IResult
                                                   Dim denegado = PermisosApi.Denegado("posSurtidores")
                                                   If denegado IsNot Nothing Then Return denegado
                                                   Return Results.Ok(SurtidoresPos.ObtenerTodos())
                                               End Function)
        app.MapPost("/api/surtidores/guardar", Function(req As GuardarSurtidorRequestDTO) As IResult
                                                   Const candadoPosSurtidores = "posSurtidores"
                                                   ' Updates (Id <> 0) need only "posSurtidores".
                                                   ' Creations go through DenegadoSalvoCaja. For
                                                   ' example, Id = 0 with SucursalId = Nothing passes
                                                   ' Sesion.SucursalPrincipalID as the branch, along
                                                   ' with the caja session, the "SURTIDOR" tag and the
                                                   ' lock.
                                                   Dim denegado = If(req.Id <> 0,
                                                       PermisosApi.Denegado(candadoPosSurtidores),
                                                       PermisosApi.DenegadoSalvoCaja(
                                                           If(req.SucursalId, Sesion.SucursalPrincipalID),
                                                           req.CajaSesionId,
                                                           "SURTIDOR",
                                                           candadoPosSurtidores,
                                                           {candadoPosSurtidores}))
                                                   If denegado IsNot Nothing Then Return denegado
                                                   Try
                                                       ' Replies with an object holding the Id that
                                                       ' SurtidoresPos.Guardar returns.
                                                       Return Results.Ok(New With {.Id = SurtidoresPos.Guardar(New SurtidorDTO With {
                                                           .Id = req.Id,
                                                           .Codigo = req.Codigo,
                                                           .Nombre = req.Nombre,
                                                           .SucursalId = req.SucursalId,
                                                           .AccesoTodasSucursales = req.AccesoTodasSucursales,
                                                           .Activo = req.Activo})})
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)
        app.MapPost("/api/surtidores/activo", Function(req As CambiarActivoSurtidorRequestDTO) As IResult
                                                  Dim denegado = PermisosApi.Denegado("posSurtidores")
                                                  If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' Any exception here, like one from Guardar, becomes
                                                      ' a 400 below instead of propagating.
                                                      SurtidoresPos.CambiarActivo(req.Id, req.Activo)
                                                      Return Results.Ok(New With {.ok = True})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)
    End Sub
End Module
End Namespace
