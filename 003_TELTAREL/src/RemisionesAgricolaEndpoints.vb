' Registers six minimal-API routes for agricultural remissions on the given WebApplication. Every
' handler follows the same order: it checks the agrRemisiones permission through
' PermisosApi.Denegado and returns that result when it is not Nothing. Otherwise it delegates to
' RemisionesAgricolaPos and wraps the return value in a 200 OK. Any exception from the delegate
' becomes a 400 response built by Falla.
Option Strict On
Option Explicit On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
''' <summary>
''' API REST del módulo Agrícola: remisiones.
''' Permiso: agrRemisiones.
''' </summary>
Public Module RemisionesAgricolaEndpoints
    ''' <summary>
    ''' Turns every exception into a 400 whose body carries only the exception message, so callers
    ''' cannot tell a missing record from a validation error by status code.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)
        ' GET /api/agricola/remisiones — listado.
        app.MapGet("/api/agricola/remisiones",
            Function(desde As Date?, hasta As Date?) As IResult
                Dim deny = PermisosApi.Denegado("agrRemisiones") : If deny IsNot Nothing Then Return deny
                ' Omitted desde or hasta query values arrive as Nothing and are passed through
                ' unchanged. The DataTable result is converted with DataTableJson before being
                ' returned.
                Try : Return Results.Ok(DataTableJson.AJson(RemisionesAgricolaPos.Listar(desde, hasta))) : Catch ex As Exception : Return Falla(ex) : End Try
            End Function)

        ' GET /api/agricola/remisiones/catalogos
        app.MapGet("/api/agricola/remisiones/catalogos",
            Function() As IResult
                Dim deny = PermisosApi.Denegado("agrRemisiones") : If deny IsNot Nothing Then Return deny
                Try : Return Results.Ok(RemisionesAgricolaPos.Catalogos()) : Catch ex As Exception : Return Falla(ex) : End Try
            End Function)

        ' GET /api/agricola/remisiones/lotes?remision=&todos=
        app.MapGet("/api/agricola/remisiones/lotes",
            Function(remision As Integer?, todos As Boolean?) As IResult
                Dim deny = PermisosApi.Denegado("agrRemisiones") : If deny IsNot Nothing Then Return deny
                Try : Return Results.Ok(RemisionesAgricolaPos.LotesDisponibles(remision.GetValueOrDefault(), todos.GetValueOrDefault())) : Catch ex As Exception : Return Falla(ex) : End Try
            End Function)

        ' GET /api/agricola/remisiones/{id}
        app.MapGet("/api/agricola/remisiones/{id:int}",
            Function(id As Integer) As IResult
                ' Because of the int route constraint, a non-numeric id never reaches this handler
                ' and routing answers it instead.
                Dim deny = PermisosApi.Denegado("agrRemisiones") : If deny IsNot Nothing Then Return deny
                Try : Return Results.Ok(RemisionesAgricolaPos.Obtener(id)) : Catch ex As Exception : Return Falla(ex) : End Try
            End Function)

        ' POST /api/agricola/remisiones — crear/editar
        app.MapPost("/api/agricola/remisiones",
            Function(req As RemisionesAgricolaPos.RemisionAgricolaDTO) As IResult
                Dim deny = PermisosApi.Denegado("agrRemisiones") : If deny IsNot Nothing Then Return deny
                Try : Return Results.Ok(RemisionesAgricolaPos.Guardar(req, Sesion.NombreUsuarioActual)) : Catch ex As Exception : Return Falla(ex) : End Try
            End Function)

        ' POST /api/agricola/remisiones/{id}/estatus
        app.MapPost("/api/agricola/remisiones/{id:int}/estatus",
            Function(id As Integer, req As RemisionesAgricolaPos.EstatusRemisionRequest) As IResult
                Dim deny = PermisosApi.Denegado("agrRemisiones") : If deny IsNot Nothing Then Return deny
                ' A missing body is sent to CambiarEstatus as an empty status string, which leaves
                ' the validation of that value to CambiarEstatus.
                Try : Return Results.Ok(RemisionesAgricolaPos.CambiarEstatus(id, If(req Is Nothing, "", req.Estatus), Sesion.NombreUsuarioActual)) : Catch ex As Exception : Return Falla(ex) : End Try
            End Function)
    End Sub
End Module
End Namespace
