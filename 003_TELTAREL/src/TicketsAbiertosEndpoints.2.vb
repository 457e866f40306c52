' Registers the open-ticket HTTP routes, and every route first checks the "posVenta" permission
' through PermisosApi.Denegado, returning that result when it is not Nothing. The three POST
' routes then reject a missing body and call NoEsElUsuario, which compares the body's UsuarioId
' with Sesion.UsuarioActualID. Only after these gates does Responder run the TicketsAbiertosPos
' call, turning its return value into 200 OK and any exception into a 400 with the message. Mapear
' is called with the WebApplication to register the routes.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module TicketsAbiertosEndpoints

    ''' <summary>
    ''' The work arrives as a delegate so it runs inside the Try, and any exception from the
    ''' TicketsAbiertosPos call becomes a 400 ErrorResponseDTO with ex.Message instead of escaping
    ''' the endpoint.
    ''' </summary>
    Private Function Responder(accion As Func(Of Object)) As IResult
        Try
            Return Results.Ok(accion.Invoke())
        Catch ex As Exception
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
    End Function

    ' Puerta contra suplantación: el cliente declara a qué usuario pertenece la
    ' operación y debe coincidir con la sesión web.
    Private Function NoEsElUsuario(usuarioId As Integer) As IResult
        ' A session id of 0 counts as no session, so even a body claiming UsuarioId 0 is rejected;
        ' for example, session 7 with body 9 fails and session 7 with body 7 passes.
        If Sesion.UsuarioActualID = 0 OrElse usuarioId <> Sesion.UsuarioActualID Then
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
        End If
        ' Nothing means proceed, and callers test IsNot Nothing to decide whether to return early.
        Return Nothing
    End Function

    Public Sub Mapear(app As WebApplication)
        ' The GET routes check only the permission, because no UsuarioId reaches them to compare
        ' with the session.
        app.MapGet("/api/tickets-abiertos",
                   Function(sucursalId As Integer, cajaSesionId As Long) As IResult
                       Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                       If denegado IsNot Nothing Then Return denegado
                       Return Responder(Function() TicketsAbiertosPos.Listar(sucursalId, cajaSesionId))
                   End Function)

        app.MapGet("/api/tickets-abiertos/cajas-destino",
                   Function(sucursalId As Integer, cajaSesionId As Long) As IResult
                       Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                       If denegado IsNot Nothing Then Return denegado
                       Return Responder(Function() TicketsAbiertosPos.CajasDestino(sucursalId, cajaSesionId))
                   End Function)

        app.MapPost("/api/tickets-abiertos",
                    Function(req As GuardarTicketAbiertoRequestDTO) As IResult
                        Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                        If denegado IsNot Nothing Then Return denegado
                        ' The null check must precede NoEsElUsuario, because reading req.UsuarioId
                        ' on Nothing would throw outside Responder's Try.
                        If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el ticket."})
                        Dim noEsUsuario As IResult = NoEsElUsuario(req.UsuarioId)
                        If noEsUsuario IsNot Nothing Then Return noEsUsuario
                        Return Responder(Function() TicketsAbiertosPos.Guardar(req))
                    End Function)

        ' This literal "retomar" segment outranks the {accion} parameter route below in ASP.NET
        ' Core routing, so .../5/retomar binds a RetomarTicketRequestDTO here.
        app.MapPost("/api/tickets-abiertos/{id:long}/retomar",
                    Function(id As Long, req As RetomarTicketRequestDTO) As IResult
                        Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                        If denegado IsNot Nothing Then Return denegado
                        If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la caja que retoma el ticket."})
                        Dim noEsUsuario As IResult = NoEsElUsuario(req.UsuarioId)
                        If noEsUsuario IsNot Nothing Then Return noEsUsuario
                        Return Responder(Function() TicketsAbiertosPos.Retomar(id, req))
                    End Function)

        app.MapPost("/api/tickets-abiertos/{id:long}/{accion}",
            Function(id As Long, accion As String, req As TicketAccionRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan los datos de la accion."})
                Dim noEsUsuario As IResult = NoEsElUsuario(req.UsuarioId)
                If noEsUsuario IsNot Nothing Then Return noEsUsuario
                ' If(accion, "") guards a Nothing value, and ToLowerInvariant makes matching
                ' case-insensitive, so "PASAR" reaches Transferir.
                Select Case (If(accion, "")).ToLowerInvariant()
                    Case "descartar" : Return Responder(Function() TicketsAbiertosPos.Descartar(id, req))
                    Case "renombrar" : Return Responder(Function() TicketsAbiertosPos.Renombrar(id, req))
                    Case "pasar" : Return Responder(Function() TicketsAbiertosPos.Transferir(id, req))
                    ' The message echoes accion as received, not its lowered form.
                    Case Else : Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Accion desconocida: " & accion})
                End Select
            End Function)
    End Sub

End Module
End Namespace
