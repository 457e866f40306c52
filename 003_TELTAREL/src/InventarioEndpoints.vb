Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Movimientos internos de inventario (entradas y salidas por tipo de documento) y traspasos
''' entre almacenes, con los DTOs de Inventario.vb.
''' </summary>
Public Module InventarioEndpoints

    Public Sub Mapear(app As WebApplication)

        app.MapPost("/api/inventario/movimiento",
            Function(req As RegistrarMovimientoRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invMovimiento")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    Dim id As Long = InventarioPos.RegistrarMovimiento(req.TipoDocumentoCodigo, req.SucursalId, req.AlmacenId,
                        req.UsuarioId, req.Lineas, req.Observaciones, intentoId:=req.IntentoId)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/inventario/traspaso-almacen",
            Function(req As RegistrarTraspasoAlmacenRequestDTO) As IResult
                Dim bloqueo As IResult = PermisosApi.Denegado("invTraspasoAlmacen")
                If bloqueo IsNot Nothing Then Return bloqueo
                Dim bloqueoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If bloqueoUsuario IsNot Nothing Then Return bloqueoUsuario
                Try
                    Dim id As Long
                    If req.Lineas IsNot Nothing AndAlso req.Lineas.Count > 0 Then
                        id = InventarioPos.RegistrarTraspasoAlmacenLineas(req.AlmacenOrigenId, req.AlmacenDestinoId, req.UsuarioId, req.Concepto, req.Lineas)
                    Else
                        id = InventarioPos.RegistrarTraspasoAlmacen(req.ArticuloId, req.AlmacenOrigenId, req.AlmacenDestinoId,
                            req.Cantidad, req.UsuarioId, req.Concepto, req.EnKg, req.UnidadId)
                    End If
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module
End Namespace
