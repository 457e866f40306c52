' Registers the HTTP routes for charging through POS terminals: starting a charge, polling and
' cancelling it, linking a charge that has no document to one, listing such charges, picking the
' terminal for a payment method, and setting up providers and credentials. Each handler first
' calls PermisosApi.Denegado with its permission codes and returns that result whenever it is not
' Nothing, so no work is done without permission. After that it hands off to CobroTerminalPos.
' Where a handler has a Try, any exception becomes a 400 carrying the exception message in an
' ErrorResponseDTO. Mapear must run on the WebApplication before it starts serving, or none of
' these routes exist.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module CobroTerminalEndpoints

  Public Sub Mapear(app As WebApplication)
    ' ─── Cobrar por terminal POS ─────────────────────────────────────────
    app.MapPost("/api/terminal/cobrar", Function(dto As CobrarTerminalRequestDTO) As IResult
      Dim denegado = PermisosApi.Denegado("posVentaContado", "posVenta",
                                          "tesCobrosTerminal")
      If denegado IsNot Nothing Then Return denegado
      ' A UsuarioId of 0 means the client didn't send one. Example: with session user 12, a body
      ' with 0 proceeds and charges as 12, while a body with 15 gets a 403.
      If dto.UsuarioId <> 0 AndAlso dto.UsuarioId <> Sesion.UsuarioActualID Then
        Return Results.Json(New ErrorResponseDTO With {
          .Mensaje = "El usuario del cobro no es el de la sesion."},
                            statusCode:=403)
      End If
      Try
        ' The service request copies the body field by field, except UsuarioId, which is taken
        ' from the session rather than from the body.
        Dim req As New CobroTerminalSolicitudDTO With {
          .TerminalId = dto.TerminalId,
          .Importe = dto.Importe,
          .Propina = dto.Propina,
          .Referencia = dto.Referencia,
          .CajaSesionId = dto.CajaSesionId,
          .UsuarioId = Sesion.UsuarioActualID
        }
        ' Every exception raised by Cobrar becomes a 400 with its message, whatever its type.
        Return Results.Ok(CobroTerminalPos.Cobrar(req))
      Catch ex As Exception
        Return Results.BadRequest(New ErrorResponseDTO With {
          .Mensaje = ex.Message})
      End Try
    End Function)

    ' ─── Consultar cobro por id (polling) ────────────────────────────────
    app.MapGet("/api/terminal/cobro/{id}", Function(id As Long) As IResult
                 Dim denegado = PermisosApi.Denegado("posVentaContado", "posVenta",
                                                     "tesCobrosTerminal")
                 If denegado IsNot Nothing Then Return denegado
                 Dim dto = CobroTerminalPos.Consultar(id)
                 ' A Nothing from Consultar becomes a 404 instead of a 200 with an empty body.
                 If dto Is Nothing Then Return Results.NotFound()
                 Return Results.Ok(dto)
               End Function)

    ' ─── Cancelar cobro pendiente ────────────────────────────────────────
    app.MapPost("/api/terminal/cobro/{id}/cancelar",
                Function(id As Long) As IResult
                  Dim denegado = PermisosApi.Denegado("posVentaContado", "posVenta",
                                                      "tesCobrosTerminal")
                  If denegado IsNot Nothing Then Return denegado
                  Try
                    CobroTerminalPos.Cancelar(id)
                    ' The charge is read again after cancelling, so the reply shows its state
                    ' after Cancelar. If Cancelar throws, Obtener is never reached.
                    Return Results.Ok(CobroTerminalPos.Obtener(id))
                  Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                      .Mensaje = ex.Message})
                  End Try
                End Function)

    ' ─── Amarrar cobro huerfano con un documento ─────────────────────────
    app.MapPost("/api/terminal/cobro/amarrar",
                Function(dto As AmarrarCobroRequestDTO) As IResult
                  Dim denegado = PermisosApi.Denegado("posVentaContado", "posVenta",
                                                      "tesCobrosTerminal")
                  If denegado IsNot Nothing Then Return denegado
                  Try
                    CobroTerminalPos.AmarrarDocumento(dto.CobroId, dto.DocumentoId)
                    ' The reply is the charge as re-read after linking, not the request body.
                    Return Results.Ok(CobroTerminalPos.Obtener(dto.CobroId))
                  Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                      .Mensaje = ex.Message})
                  End Try
                End Function)

    ' ─── Cobros sin documento (huerfanos) ────────────────────────────────
    app.MapGet("/api/terminal/huerfanos",
               Function(dias As Integer?) As IResult
                 ' This list uses a different permission set from the charge routes, and tesBancos
                 ' comes first.
                 Dim denegado = PermisosApi.Denegado("tesBancos", "tesCobrosTerminal",
                                                     "posVentaContado")
                 If denegado IsNot Nothing Then Return denegado
                 ' An omitted dias defaults to 7. An explicit 0 or a negative value is passed
                 ' through unchanged.
                 Return Results.Ok(CobroTerminalPos.ObtenerHuerfanos(
                   dias.GetValueOrDefault(7)))
               End Function)

    ' ─── Resolver terminal para una forma de pago ────────────────────────
    app.MapGet("/api/terminal/para-cobro",
               Function(formaPagoId As Integer, sucursalId As Integer,
                        cajaId As Integer?) As IResult
                 Dim denegado = PermisosApi.Denegado("posVentaContado", "posVenta",
                                                     "tesCobrosTerminal")
                 If denegado IsNot Nothing Then Return denegado
                 Try
                   ' A cajaId of zero or below is treated as absent. For example, cajaId=0 becomes
                   ' Nothing, while cajaId=3 stays 3.
                   Dim cid = If(cajaId.HasValue AndAlso cajaId.Value > 0, cajaId, Nothing)
                   Return Results.Ok(CobroTerminalPos.ResolverParaCobro(cid,
                                       formaPagoId, sucursalId))
                 Catch ex As Exception
                   Return Results.BadRequest(New ErrorResponseDTO With {
                     .Mensaje = ex.Message})
                 End Try
               End Function)

    ' ─── Proveedores disponibles ─────────────────────────────────────────
    app.MapGet("/api/terminal/adquirentes",
               Function() As IResult
                 ' The provider and credential routes below all check only tesBancos.
                 Dim denegado = PermisosApi.Denegado("tesBancos")
                 If denegado IsNot Nothing Then Return denegado
                 Return Results.Ok(CobroTerminalPos.ProveedoresDisponibles())
               End Function)

    ' ─── Configurar proveedor/serial de una terminal ─────────────────────
    app.MapPost("/api/terminal/configurar",
                Function(dto As ConfigurarTerminalRequestDTO) As IResult
                  Dim denegado = PermisosApi.Denegado("tesBancos")
                  If denegado IsNot Nothing Then Return denegado
                  Try
                    CobroTerminalPos.ConfigurarTerminal(dto.TerminalId,
                                                        dto.Proveedor, dto.SerialPos)
                    ' On success the reply is an empty 200 with no body.
                    Return Results.Ok()
                  Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                      .Mensaje = ex.Message})
                  End Try
                End Function)

    ' ─── Credenciales proveedor ──────────────────────────────────────────
    app.MapGet("/api/terminal/credenciales",
               Function() As IResult
                 Dim denegado = PermisosApi.Denegado("tesBancos")
                 If denegado IsNot Nothing Then Return denegado
                 Return Results.Ok(CobroTerminalPos.ObtenerCredenciales())
               End Function)

    app.MapPost("/api/terminal/credenciales",
                Function(dto As CredencialesTerminalDTO) As IResult
                  Dim denegado = PermisosApi.Denegado("tesBancos")
                  If denegado IsNot Nothing Then Return denegado
                  Try
                    ' TieneToken from the body is not passed on. Only the provider, token, webhook
                    ' URL and active flag are saved.
                    CobroTerminalPos.GuardarCredenciales(dto.Proveedor, dto.Token,
                                                         dto.WebhookUrl, dto.Activo)
                    Return Results.Ok()
                  Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                      .Mensaje = ex.Message})
                  End Try
                End Function)
  End Sub

End Module
End Namespace
