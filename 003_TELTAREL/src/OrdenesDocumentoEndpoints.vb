' Exposes HTTP endpoints to list document orders, to queue cancellation or return orders, and to
' resend an existing order by its uid. Every handler first calls PermisosApi.Denegado with the
' posOrdenesSitio permission and returns its result whenever that is not Nothing. Cancel and
' return both go through Crear, which also ties the order to the session user before calling
' Encolar. Exceptions from the backing calls become a 400 response carrying the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module OrdenesDocumentoEndpoints

    Private Function Crear(ByVal tipo As String, ByVal req As OrdenDocumentoRequestDTO, ByVal ctx As HttpContext) As IResult
        Dim permiso = PermisosApi.Denegado({"posOrdenesSitio"})
        If permiso IsNot Nothing Then Return permiso
        ' A zero session user ID or a body UsuarioId that differs from it gets a 403, and nothing
        ' is queued.
        If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
            Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."},
                statusCode:=403)
        End If
        Try
            ' The header value goes to Encolar unchanged, with no validation here.
            Dim intento = ctx.Request.Headers("X-TELTAREL-Intento").ToString()
            Dim uid = OrdenesDocumentoRemotasPos.Encolar(tipo, req.DocumentoId, req.Lineas,
                req.Forma, req.Motivo, req.UsuarioId, intento)
            Return Results.Ok(New OrdenDocumentoCreadaDTO With {.Uid = uid})
        Catch ex As Exception
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
    End Function

    Public Sub Mapear(ByVal app As WebApplication)
        app.MapGet("/api/ordenes-documento",
            Function(estado As String, desde As DateTime?, hasta As DateTime?, sitioId As Integer?)
                Dim permiso = PermisosApi.Denegado({"posOrdenesSitio"})
                If permiso IsNot Nothing Then Return permiso
                Try
                    ' A missing sitioId is passed as 0 by GetValueOrDefault, while estado and the
                    ' dates go through as given.
                    Return Results.Ok(OrdenesDocumentoRemotasPos.Listar(estado, desde, hasta, sitioId.GetValueOrDefault))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/ordenes-documento/cancelar",
            Function(req As OrdenDocumentoRequestDTO, ctx As HttpContext)
                ' The fixed type string is the only difference between the cancel and return
                ' routes.
                Return Crear("CANCELAR_DOCUMENTO", req, ctx)
            End Function)

        app.MapPost("/api/ordenes-documento/devolver",
            Function(req As OrdenDocumentoRequestDTO, ctx As HttpContext)
                Return Crear("DEVOLUCION_DOCUMENTO", req, ctx)
            End Function)

        app.MapPost("/api/ordenes-documento/reenviar",
            Function(req As OrdenDocumentoReenviarDTO)
                ' This route checks only the permission, because the DTO carries no user to
                ' compare with the session.
                Dim permiso = PermisosApi.Denegado({"posOrdenesSitio"})
                If permiso IsNot Nothing Then Return permiso
                Try
                    OrdenesDocumentoRemotasPos.Reenviar(req.Uid)
                    ' The response repeats the requested uid, since no new order is created.
                    Return Results.Ok(New OrdenDocumentoCreadaDTO With {.Uid = req.Uid})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
