' Registers the HTTP routes for open POS tickets: listing them, listing destination cash
' registers, saving, resuming, and per-ticket actions. All of the work is passed on to
' TicketsAbiertosPos. Every handler first checks the "posVenta" permission. The POST handlers then
' reject a missing body, and reject a UsuarioId that differs from the session user. Only after
' these checks does the operation run through Responder. Mapear must be called on the
' WebApplication before these routes exist.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Builder
Namespace TELTAREL
Public Module TicketsAbiertosEndpoints

    ''' <summary>
    ''' Runs the operation lazily inside the Try so that any exception thrown by TicketsAbiertosPos
    ''' becomes a 400 ErrorResponseDTO carrying ex.Message. A normal result becomes a 200 with that
    ''' value as the body.
    ''' </summary>
    Private Function Responder(accion As Func(Of Object)) As IResult
        Try
            Return Results.Ok(accion())
        Catch ex As Exception
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the request's user matches the session user, and callers go on only in
    ''' that case. A session id of 0 is always rejected, so usuarioId 0 with UsuarioActualID 0 still
    ''' gets the 400.
    ''' </summary>
    Private Function NoEsElUsuario(usuarioId As Integer) As IResult
        If Sesion.UsuarioActualID = 0 OrElse usuarioId <> Sesion.UsuarioActualID Then
            Return Results.BadRequest(New ErrorResponseDTO With {
                .Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
        End If
        Return Nothing
    End Function

    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/tickets-abiertos",
            Function(sucursalId As Integer, cajaSesionId As Long) As IResult
                ' The permission check comes before everything else, so a caller without
                ' "posVenta" gets that denial even when the query values are bad.
                Dim denegado = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                Return Responder(Function() TicketsAbiertosPos.Listar(sucursalId, cajaSesionId))
            End Function)

        app.MapGet("/api/tickets-abiertos/cajas-destino",
            Function(sucursalId As Integer, cajaSesionId As Long) As IResult
                Dim denegado = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                Return Responder(Function() TicketsAbiertosPos.CajasDestino(sucursalId, cajaSesionId))
            End Function)

        app.MapPost("/api/tickets-abiertos",
            Function(req As GuardarTicketAbiertoRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                ' The body check runs before NoEsElUsuario because that helper reads
                ' req.UsuarioId, which would fail on a null req.
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el ticket."})
                Dim ajeno = NoEsElUsuario(req.UsuarioId)
                If ajeno IsNot Nothing Then Return ajeno
                Return Responder(Function() TicketsAbiertosPos.Guardar(req))
            End Function)

        ' The literal "retomar" segment has higher routing precedence than the {accion} parameter
        ' below, so resume requests bind RetomarTicketRequestDTO here and never reach the Select.
        app.MapPost("/api/tickets-abiertos/{id:long}/retomar",
            Function(id As Long, req As RetomarTicketRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la caja que retoma el ticket."})
                Dim ajeno = NoEsElUsuario(req.UsuarioId)
                If ajeno IsNot Nothing Then Return ajeno
                Return Responder(Function() TicketsAbiertosPos.Retomar(id, req))
            End Function)

        app.MapPost("/api/tickets-abiertos/{id:long}/{accion}",
            Function(id As Long, accion As String, req As TicketAccionRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan los datos de la accion."})
                Dim ajeno = NoEsElUsuario(req.UsuarioId)
                If ajeno IsNot Nothing Then Return ajeno
                ' A null accion is treated as empty, and matching ignores case, so "Pasar" calls
                ' Transferir. Any unknown value returns 400 without touching TicketsAbiertosPos.
                Select Case If(accion, "").ToLowerInvariant()
                    Case "descartar" : Return Responder(Function() TicketsAbiertosPos.Descartar(id, req))
                    Case "renombrar" : Return Responder(Function() TicketsAbiertosPos.Renombrar(id, req))
                    Case "pasar" : Return Responder(Function() TicketsAbiertosPos.Transferir(id, req))
                    Case Else : Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Accion desconocida: " & accion})
                End Select
            End Function)

    End Sub

End Module
End Namespace
