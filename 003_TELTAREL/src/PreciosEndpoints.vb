' Registers the article pricing endpoints: base prices by quantity range, prices per branch,
' prices per cash register, and the costs used for the below-cost sales alert. The range and
' per-branch reads have no permission check and no try/catch. Every write and the cost read first
' ask PermisosApi for a denial result and return it unchanged when there is one. Failures inside a
' try become a 400 with the exception message. The register-price save writes an audit entry and
' answers with the prices reloaded from storage.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Class GuardarPreciosRangoRequestDTO
    Public Property ArticuloId As Integer
    Public Property SucursalId As Integer
    Public Property Lineas As List(Of LineaPrecioRangoInfo)
    ''' <summary>
    ''' Passed to GuardarPreciosRango as its last argument.
    ''' </summary>
    Public Property PermitirBajoCosto As Boolean
End Class

Public Class GuardarPreciosSucursalRequestDTO
    Public Property ArticuloId As Integer
    Public Property Lineas As List(Of LineaPrecioSucursalInfo)
End Class

Public Class GuardarPreciosCajaRequestDTO
    Public Property ArticuloId As Integer
    Public Property SucursalId As Integer
    ''' <summary>
    ''' Optional. It is used both for the register permission check and in the audit text.
    ''' </summary>
    Public Property CajaSesionId As Long?
    Public Property Lineas As List(Of LineaPrecioCajaDTO)
End Class

Public Module PreciosEndpoints

    Sub Mapear(app As WebApplication)
        ' ---------- Precio por rango (base) ----------
        app.MapGet(
            "/api/precios/rango",
            Function(articuloId As Integer, sucursalId As Integer) As IResult
                ' The DataTable is converted through DataTableJson.AJson. An exception here is not
                ' caught by this handler, so it does not become the 400 response used elsewhere.
                Return Results.Ok(DataTableJson.AJson(PreciosPos.ObtenerPreciosRango(articuloId, sucursalId)))
            End Function)

        app.MapPost(
            "/api/precios/rango/guardar",
            Function(req As GuardarPreciosRangoRequestDTO) As IResult
                ' Denegado returns Nothing when the caller may proceed. Otherwise its IResult is
                ' sent as the response.
                Dim deny = PermisosApi.Denegado("posArticulos")
                If deny IsNot Nothing Then Return deny
                Try
                    PreciosPos.GuardarPreciosRango(req.ArticuloId, req.SucursalId, req.Lineas, req.PermitirBajoCosto)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ---------- Costos del artículo para la alerta de ventas bajo costo ----------
        app.MapGet(
            "/api/precios/costos/{articuloId}",
            Function(articuloId As Integer) As IResult
                Dim deny = PermisosApi.Denegado("posArticulos")
                If deny IsNot Nothing Then Return deny
                Try
                    Return Results.Ok(VentaBajoCostoPos.CostosDe(articuloId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ---------- Precio por sucursal ----------
        app.MapGet(
            "/api/precios/por-sucursal/{articuloId}",
            Function(articuloId As Integer) As IResult
                ' Like the range read, this has no permission check or try/catch.
                Return Results.Ok(DataTableJson.AJson(PreciosPos.ObtenerPreciosPorSucursal(articuloId)))
            End Function)

        app.MapPost(
            "/api/precios/por-sucursal/guardar",
            Function(req As GuardarPreciosSucursalRequestDTO) As IResult
                Dim deny = PermisosApi.Denegado("posArticulos")
                If deny IsNot Nothing Then Return deny
                Try
                    PreciosPos.GuardarPreciosPorSucursal(req.ArticuloId, req.Lineas)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ---------- Precios por caja ----------
        app.MapGet(
            "/api/precios/caja",
            Function(articuloId As Integer, sucursalId As Integer, cajaSesionId As Long?) As IResult
                ' Unlike the other guarded routes, access is decided by DenegadoSalvoCaja. It
                ' receives the branch and the optional shift id alongside the "PRECIOS" and
                ' "posArticulos" names.
                Dim deny = PermisosApi.DenegadoSalvoCaja(sucursalId, cajaSesionId, "PRECIOS", "posArticulos", "posArticulos")
                If deny IsNot Nothing Then Return deny
                Try
                    Return Results.Ok(PreciosPos.ObtenerPreciosCaja(articuloId, sucursalId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost(
            "/api/precios/caja/guardar",
            Function(req As GuardarPreciosCajaRequestDTO) As IResult
                ' The same check as the register read, using the ids carried in the request body.
                Dim deny = PermisosApi.DenegadoSalvoCaja(req.SucursalId, req.CajaSesionId, "PRECIOS", "posArticulos", "posArticulos")
                If deny IsNot Nothing Then Return deny
                Try
                    ' The returned value is the branch whose scales were written, and 0 is
                    ' reported as the general scales. For example, 0 with shift 12 logs "escalas
                    ' generales desde el turno de caja 12". A value of 3 with no shift logs
                    ' "escalas de la sucursal 3".
                    Dim sucursalOrigen = PreciosPos.GuardarPreciosCaja(req.ArticuloId, req.SucursalId, req.Lineas)
                    Bitacora.RegistrarBitacora("GUARDAR", "articulo_precios_caja", req.ArticuloId,
                        If(sucursalOrigen = 0, "escalas generales", "escalas de la sucursal " & sucursalOrigen) &
                        If(req.CajaSesionId.HasValue, " desde el turno de caja " & req.CajaSesionId.Value, ""))
                    ' The prices are re-read after saving, so the client receives what is stored
                    ' rather than an echo of its request.
                    Return Results.Ok(PreciosPos.ObtenerPreciosCaja(req.ArticuloId, req.SucursalId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module
End Namespace
