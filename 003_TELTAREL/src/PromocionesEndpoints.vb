' Registers the promotions HTTP API on a WebApplication. It has read routes for the catalog,
' expiry warnings, conditions and rewards, write routes that save or delete, and a route that
' evaluates a cart and returns the computed rewards. Every route except evaluation first calls
' PermisosApi.Denegado with "posPromociones" and returns that result unchanged when it is not
' Nothing. All data work is delegated to PromocionesPos, and DataTable results are serialized
' through DataTableJson.AJson. The save, NxM and evaluation handlers turn any exception into a 400
' carrying the exception message; the delete handlers do not catch.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL.Core

Namespace TELTAREL

    ''' <summary>
    ''' Request body for saving a single reward, where PromocionId selects the promotion that
    ''' receives it.
    ''' </summary>
    Public Class GuardarPremioPromocionRequestDTO
        Public Property PromocionId As Integer
        Public Property Premio As PremioPromocionInfo
    End Class

    ''' <summary>
    ''' Crea una promocion NxM completa (cabecera + condicion + premio) en una
    ''' sola llamada.
    ''' </summary>
    Public Class CrearNxMRequestDTO
        Public Property EmpresaId As Integer
        Public Property Promocion As PromocionInfo
        Public Property ArticuloId As Integer
        ''' <summary>
        ''' Lleva and Paga stay Decimal and go to CrearNxM unchanged, together with ArticuloId and
        ''' in that order, so no rounding happens here.
        ''' </summary>
        Public Property Lleva As Decimal
        Public Property Paga As Decimal
    End Class

    ''' <summary>Punto de entrada del motor: el POS POSTea el carrito y aplica la respuesta.</summary>
    Public Class EvaluarPromocionesRequestDTO
        ''' <summary>
        ''' All three values are handed directly to PromocionesPos.Evaluar, and the list it returns
        ''' becomes the response body.
        ''' </summary>
        Public Property EmpresaId As Integer
        Public Property Contexto As ContextoPromocionDTO
        Public Property Lineas As List(Of LineaCarritoPromoDTO)
    End Class

    Public Module PromocionesEndpoints

        ''' <summary>
        ''' Call once on the app before it starts serving, since a second call would register every
        ''' route twice and make matching ambiguous.
        ''' </summary>
        Public Sub Mapear(app As WebApplication)

            ' Catalogo de promociones (consulta + ABM).
            app.MapGet("/api/promociones",
                Function(empresaId As Integer, soloActivas As Boolean?) As IResult
                    ' Denegado returns Nothing when access is allowed, and otherwise returns an
                    ' IResult that is sent back as is, so nothing below runs.
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    ' An omitted soloActivas reaches ObtenerPromociones as False, while empresaId
                    ' is a required query value that ASP.NET Core rejects when missing.
                    Return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerPromociones(empresaId, soloActivas.GetValueOrDefault())))
                End Function)

            app.MapGet("/api/promociones/avisos-vigencia",
                Function(empresaId As Integer, dias As Integer?) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    ' An omitted dias becomes 90, so a request without it behaves like dias=90,
                    ' but an explicit dias=0 is passed as 0 rather than replaced.
                    Return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerAvisosVigencia(empresaId, dias.GetValueOrDefault(90))))
                End Function)

            app.MapGet("/api/promociones/{promocionId}/condiciones",
                Function(promocionId As Integer) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    ' promocionId is bound from the route segment, so a non-integer segment does
                    ' not match this route.
                    Return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerCondiciones(promocionId)))
                End Function)

            app.MapGet("/api/promociones/{promocionId}/premios",
                Function(promocionId As Integer) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    Return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerPremios(promocionId)))
                End Function)

            app.MapPost("/api/promociones/guardar",
                Function(req As GuardarPromocionRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' GuardarPromocion returns the promotion's id, which the client gets
                        ' wrapped as {Id}.
                        Dim id As Integer = PromocionesPos.GuardarPromocion(req.EmpresaId, req.Promocion)
                        Return Results.Ok(New IdResponseDTO With {.Id = id})
                    Catch ex As Exception
                        ' Any failure, including validation thrown inside PromocionesPos, reaches
                        ' the client as a 400 whose text is the raw exception message.
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Alta de una promocion NxM completa (cabecera + condicion +
            ' premio) en una sola llamada.
            app.MapPost("/api/promociones/nxm",
                Function(req As CrearNxMRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' Creates header, condition and reward through one call and returns only
                        ' the new promotion id.
                        Dim id As Integer = PromocionesPos.CrearNxM(
                            req.EmpresaId, req.Promocion, req.ArticuloId, req.Lleva, req.Paga)
                        Return Results.Ok(New IdResponseDTO With {.Id = id})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapPost("/api/promociones/condiciones/guardar",
                Function(req As GuardarCondicionPromocionRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        PromocionesPos.GuardarCondicion(req.PromocionId, req.Condicion)
                        Return Results.Ok()
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapPost("/api/promociones/premios/guardar",
                Function(req As GuardarPremioPromocionRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        PromocionesPos.GuardarPremio(req.PromocionId, req.Premio)
                        Return Results.Ok()
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Condition and reward ids are Long, unlike the Integer promotion ids, and with no Try
            ' here any exception from the deletion goes to the ASP.NET Core pipeline instead of
            ' becoming a 400.
            app.MapPost("/api/promociones/condiciones/{id}/eliminar",
                Function(id As Long) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    PromocionesPos.EliminarCondicion(id)
                    Return Results.Ok()
                End Function)

            app.MapPost("/api/promociones/premios/{id}/eliminar",
                Function(id As Long) As IResult
                    Dim denegado = PermisosApi.Denegado("posPromociones")
                    If denegado IsNot Nothing Then Return denegado
                    PromocionesPos.EliminarPremio(id)
                    Return Results.Ok()
                End Function)

            ' Motor de promociones: recibe el carrito del cliente y evalua.
            app.MapPost("/api/promociones/evaluar",
                Function(req As EvaluarPromocionesRequestDTO) As IResult
                    Try
                        ' No permission check precedes this call, and an empty Lineas list is
                        ' passed on as is, so what comes back for it depends on Evaluar.
                        Dim premios As List(Of PremioCalculadoDTO) = PromocionesPos.Evaluar(req.EmpresaId, req.Contexto, req.Lineas)
                        Return Results.Ok(premios)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

        End Sub

    End Module

End Namespace
