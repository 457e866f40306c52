' Exposes HTTP endpoints that manage remote-support settings and machines, issue tickets, and
' bridge a browser VNC viewer over a WebSocket to a machine's VNC port. A bridge request redeems
' its ticket and opens TCP to the target. It performs the RFB version and authentication exchange
' itself, then gives the viewer a fixed RFB 3.8 handshake with no authentication. After that, two
' loops run at once: one copies server bytes to the viewer unchanged, and the other parses each
' viewer message and forwards it, dropping input in view-only mode. Connection, failure and
' disconnection are written to the audit log.
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Namespace TELTAREL
Public Module SoporteRemotoEndpoints
    ' El puente vnc<->websocket: el navegador trae el visor y aca se conecta al
    ' puerto VNC del equipo. Cada conexion WebSocket se identifica por el objeto
    ' del websocket para recuperar su lector.
    Private ReadOnly _lectores As New System.Runtime.CompilerServices.ConditionalWeakTable(Of WebSocket, LectorWs)

    ''' <summary>
    ''' Registers every route. Each management route asks PermisosApi.Denegado about a permission
    ''' key and goes ahead only when it returns Nothing; otherwise it returns the result it got.
    ''' Exceptions from the service become a 400 that carries the exception message.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/soporte/config", Function()
                                              Dim deny = PermisosApi.Denegado("sisSoporteRemoto")
                                              If deny Is Nothing Then Return Results.Ok(SoporteRemotoPos.ObtenerConfig())
                                              Return deny
                                          End Function)
        ' Saves the settings and then answers with a fresh read of them, so the client sees what
        ' was stored rather than an echo of what it sent.
        app.MapPost("/api/soporte/config", Function(dto As GuardarSoporteConfigDTO)
                                               Dim deny = PermisosApi.Denegado("sisSoporteRemoto")
                                               If deny Is Nothing Then
                                                   Try
                                                       SoporteRemotoPos.GuardarConfig(dto)
                                                       Return Results.Ok(SoporteRemotoPos.ObtenerConfig())
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End If
                                               Return deny
                                           End Function)

        ' The answer wraps the id returned by SoporteRemotoPos.GuardarEquipo.
        app.MapPost("/api/soporte/equipos/guardar", Function(dto As GuardarSoporteEquipoDTO)
                                                        Dim deny = PermisosApi.Denegado("sisSoporteRemoto")
                                                        If deny Is Nothing Then
                                                            Try
                                                                Return Results.Ok(New IdResponseDTO With {.Id = SoporteRemotoPos.GuardarEquipo(dto)})
                                                            Catch ex As Exception
                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End If
                                                        Return deny
                                                    End Function)

        app.MapPost("/api/soporte/equipos/{id}/eliminar", Function(id As Integer)
                                                              Dim deny = PermisosApi.Denegado("sisSoporteRemoto")
                                                              If deny Is Nothing Then
                                                                  Try
                                                                      SoporteRemotoPos.EliminarEquipo(id)
                                                                      Return Results.Ok()
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End If
                                                              Return deny
                                                          End Function)

        app.MapPost("/api/soporte/equipo/reportar", Function(ctx As HttpContext, dto As ReportarSoporteEquipoDTO)
                                                        Try
                                                            Dim ip = ctx.Connection.RemoteIpAddress
                                                            If ip IsNot Nothing AndAlso ip.IsIPv4MappedToIPv6 Then ip = ip.MapToIPv4()
                                                            Return Results.Ok(New IdResponseDTO With {.Id = SoporteRemotoPos.ReportarEquipo(dto, If(ip Is Nothing, "", ip.ToString))})
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)

        ' Reading a machine's stored password needs its own permission, sisSoporteVerClave,
        ' separate from the general support permission.
        app.MapGet("/api/soporte/equipos/{id}/clave", Function(id As Integer)
                                                          Dim deny = PermisosApi.Denegado("sisSoporteVerClave")
                                                          If deny Is Nothing Then
                                                              Try
                                                                  Return Results.Ok(SoporteRemotoPos.ObtenerClave(id))
                                                              Catch ex As Exception
                                                                  Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                              End Try
                                                          End If
                                                          Return deny
                                                      End Function)

        ' El boleto lo emite el backend.
        app.MapPost("/api/soporte/boleto", Function(req As PedirBoletoSoporteDTO)
                                               ' Tickets are issued under the general permission by
                                               ' SoporteRemotoPos.EmitirBoleto, and the pantalla
                                               ' route redeems them later.
                                               Dim deny = PermisosApi.Denegado("sisSoporteRemoto")
                                               If deny Is Nothing Then
                                                   Try
                                                       Return Results.Ok(SoporteRemotoPos.EmitirBoleto(req))
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End If
                                               Return deny
                                           End Function)

        ' El boleto lo canjea el PUENTE (abre el VNC y la sesion) y registra la
        ' conexion/desconexion en la bitacora sin pedirle nada al visor.
        app.Map("/api/soporte/pantalla", AddressOf AtenderPantalla)
    End Sub

    ' /api/soporte/pantalla?boleto=...
    Private Async Function AtenderPantalla(ctx As HttpContext) As Task
        ' Only a WebSocket upgrade may use a ticket; a plain HTTP request gets 400 before the
        ' ticket is looked at.
        If Not ctx.WebSockets.IsWebSocketRequest Then
            ctx.Response.StatusCode = 400
            Return
        End If
        ' CanjearBoleto returns Nothing for a ticket it will not honour, and that is answered with
        ' 403. Otherwise the ticket supplies the host, port, password, mode and the user it was
        ' issued to.
        Dim bo = SoporteRemotoPos.CanjearBoleto(ctx.Request.Query("boleto").ToString())
        If bo Is Nothing Then
            ctx.Response.StatusCode = 403
            Return
        End If
        ' The session context is built from the ticket, not from request credentials, so the audit
        ' entries below are attributed to the ticket's user and company schema.
        Sesion.Actual = New ContextoSesion With {.EsquemaEmpresa = bo.Esquema, .UsuarioActualID = bo.UsuarioId, .NombreUsuarioActual = bo.Usuario}
        ' Echoes the "binary" subprotocol only when the viewer asked for it, because the server
        ' may only pick a protocol from the client's list.
        Dim protocoloPedido = If(ctx.WebSockets.WebSocketRequestedProtocols.Contains("binary"), "binary", Nothing)
        Using ws = Await ctx.WebSockets.AcceptWebSocketAsync(protocoloPedido)
            Dim ipRemota = ctx.Connection.RemoteIpAddress
            If ipRemota IsNot Nothing AndAlso ipRemota.IsIPv4MappedToIPv6 Then ipRemota = ipRemota.MapToIPv4()
            Dim ipCliente = If(ipRemota?.ToString(), "")
            ' Start time for the duration reported in the disconnection log entry.
            Dim inicio = DateTime.Now
            Using vnc As New TcpClient
                Dim vs As NetworkStream = Nothing
                Dim fallo As String = Nothing
                ' conexion y autenticacion VNC
                Try
                    ' One six-second budget covers both the TCP connect and the whole VNC
                    ' authentication. WaitAsync makes a stalled server raise
                    ' OperationCanceledException, which the failure text reports as no answer
                    ' within six seconds. The viewer handshake that follows has no timeout.
                    Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(6))
                        Await vnc.ConnectAsync(bo.Host, bo.Puerto, cts.Token)
                        ' Disables Nagle batching so small input events reach the server without
                        ' delay.
                        vnc.NoDelay = True
                        vs = vnc.GetStream
                        Await AutenticarContraVnc(vs, bo.Clave).WaitAsync(cts.Token)
                    End Using
                    ' The viewer gets its handshake only after the server side has authenticated,
                    ' so a viewer never sees a session that could not be opened.
                    Await OfrecerAlVisor(ws)
                Catch ex As Exception
                    fallo = "No se pudo abrir la pantalla de " & bo.Equipo & " (" & bo.Host & ":" & bo.Puerto & "): " & If(TypeOf ex Is OperationCanceledException, "no contesto en 6 segundos", ex.Message)
                End Try
                If fallo IsNot Nothing Then
                    ' A failure to log must not stop the viewer from being told why. The viewer
                    ' gets InternalServerError with the message, which Cerrar shortens.
                    Try : Bitacora.RegistrarBitacora("SOPORTE_FALLIDO", "sis_soporte_equipos", bo.EquipoId, fallo & " -- desde " & ipCliente) : Catch : End Try
                    Await Cerrar(ws, WebSocketCloseStatus.InternalServerError, fallo)
                    Return
                End If
                ' sesion iniciada: se registra la conexion y empieza el reenvio
                Bitacora.RegistrarBitacora("SOPORTE_CONECTADO", "sis_soporte_equipos", bo.EquipoId, bo.Equipo & " (" & bo.Host & ":" & bo.Puerto & ") en modo " & If(bo.Control, "CONTROL", "VER") & ", desde " & ipCliente)
                ' Both directions run until one of them finishes. Cancelling then stops the other
                ' one's token-aware reads and writes before the disconnection is logged and the
                ' socket is closed.
                Using cortar As New Threading.CancellationTokenSource
                    Dim a1 = CopiarVncAlVisor(vs, ws, cortar.Token)
                    Dim a2 = CopiarVisorAlVnc(ws, vs, bo.Control, cortar.Token)
                    Await Task.WhenAny(a1, a2)
                    cortar.Cancel()
                End Using
                Try
                    ' Duration is in whole minutes rounded by CInt. For example, 150 seconds is
                    ' 2.5, which banker's rounding makes 2.
                    Bitacora.RegistrarBitacora("SOPORTE_DESCONECTADO", "sis_soporte_equipos", bo.EquipoId, bo.Equipo & ", " & CInt((DateTime.Now - inicio).TotalMinutes) & " min")
                Catch : End Try
                Await Cerrar(ws, WebSocketCloseStatus.NormalClosure, "Fin")
            End Using
        End Using
    End Function

    ' RFB: version, tipos de seguridad y autenticacion DES del servidor VNC.
    Private Async Function AutenticarContraVnc(vnc As NetworkStream, clave As String) As Task
        Dim ascii = System.Text.Encoding.ASCII
        ' The server opens with a 12-byte version string such as "RFB 003.008" plus a newline.
        ' Anything that does not start with "RFB " is rejected.
        Dim version = ascii.GetString(Await LeerExacto(vnc, 12))
        If Not version.StartsWith("RFB ") Then Throw New InvalidOperationException("ese puerto no es un servidor VNC")
        ' el cliente pide la mas vieja que hable el server; el 3.3 de VNC Auth
        ' sin tipos de seguridad tambien se soporta
        Dim minor As Integer = 3
        ' Positions 4 and 8 hold the three-digit major and minor, and a field that does not parse
        ' reads as 0. A major above 3 or a minor of 8 or more settles on 3.8, a minor of 7 on 3.7,
        ' and anything else, such as 003.005, falls back to 3.3.
        Integer.TryParse(version.Substring(8, 3), minor)
        Dim mayor As Integer = 3
        Integer.TryParse(version.Substring(4, 3), mayor)
        If mayor > 3 OrElse minor >= 8 Then
            minor = 8
        ElseIf minor >= 7 Then
            minor = 7
        Else
            minor = 3
        End If
        ' The reply is always 12 bytes; for example, minor 7 gives "RFB 003.007" and a newline.
        Await vnc.WriteAsync(System.Text.Encoding.ASCII.GetBytes("RFB 003.00" & minor & vbLf))
        Dim tipo As Integer
        If minor = 3 Then
            ' 3.3: el servidor elige el tipo de seguridad
            tipo = CInt(LeerU32(Await LeerExacto(vnc, 4)))
            If tipo = 0 Then Throw New InvalidOperationException(Await LeerMotivo(vnc))
        Else
            ' Under 3.7 and 3.8 the server sends a count and then that many type bytes; a count of
            ' 0 means refusal with a reason. Type 1 (none) is preferred over type 2 (VNC password)
            ' whenever both are offered.
            Dim cant = (Await LeerExacto(vnc, 1))(0)
            If cant = 0 Then Throw New InvalidOperationException(Await LeerMotivo(vnc))
            Dim tipos = Await LeerExacto(vnc, cant)
            If tipos.Contains(CByte(1)) Then
                tipo = 1
            ElseIf tipos.Contains(CByte(2)) Then
                tipo = 2
            Else
                Throw New InvalidOperationException("el servidor VNC pide una seguridad que el puente no maneja (" & String.Join(",", tipos) & "); configuralo con clave VNC normal")
            End If
            Await vnc.WriteAsync({CByte(tipo)})
        End If
        ' For type 2 the server sends a 16-byte challenge and expects the answer that
        ' SoporteRemotoPos.RespuestaRetoVnc computes from the stored password. An empty password
        ' fails before the challenge is read.
        If tipo = 2 Then
            If String.IsNullOrEmpty(clave) Then Throw New InvalidOperationException("el VNC pide clave y el equipo no tiene una capturada")
            Dim reto = Await LeerExacto(vnc, 16)
            Await vnc.WriteAsync(SoporteRemotoPos.RespuestaRetoVnc(clave, reto))
        End If
        ' resultado de la autenticacion
        If minor = 8 OrElse tipo = 2 Then
            If LeerU32(Await LeerExacto(vnc, 4)) <> 0UL Then
                Dim motivo = If(minor = 8, Await LeerMotivo(vnc), "")
                Throw New InvalidOperationException("el VNC rechazo la clave" & If(motivo = "", "", ": " & motivo))
            End If
        ElseIf tipo <> 1 Then
            Throw New InvalidOperationException("tipo de seguridad VNC " & tipo & " no soportado")
        End If
    End Function

    ''' <summary>
    ''' Plays the server role towards the viewer. It announces 3.8, consumes the viewer's 12-byte
    ''' version, offers a single security type (none), consumes the viewer's choice and sends a zero
    ''' result. The reader is then stored so that bytes the viewer already sent stay available.
    ''' </summary>
    Private Async Function OfrecerAlVisor(ws As WebSocket) As Task
        Dim l As New LectorWs(ws)
        Await Enviar(ws, System.Text.Encoding.ASCII.GetBytes("RFB 003.008" & vbLf))
        Await l.Leer(12)
        Await Enviar(ws, {1, 1})
        Await l.Leer(1)
        Await Enviar(ws, New Byte(3) {})
        _lectores.Add(ws, l)
    End Function

    ''' <summary>
    ''' Server-to-viewer direction: each read, up to 64 KiB, is sent as one binary WebSocket message
    ''' without parsing. A zero-byte read means the server closed, and any exception, including
    ''' cancellation, just ends the task.
    ''' </summary>
    Private Async Function CopiarVncAlVisor(vnc As NetworkStream, ws As WebSocket, ct As Threading.CancellationToken) As Task
        Dim buf(65535) As Byte
        Try
            While True
                Dim r = Await vnc.ReadAsync(buf.AsMemory(0, buf.Length), ct)
                If r = 0 Then Exit While
                Await ws.SendAsync(New ArraySegment(Of Byte)(buf, 0, r), WebSocketMessageType.Binary, True, ct)
            End While
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Viewer-to-server direction. Messages are parsed by their RFB type byte so each one is read
    ''' whole, and input can be dropped in view mode without losing step with the stream.
    ''' </summary>
    Private Async Function CopiarVisorAlVnc(ws As WebSocket, vnc As NetworkStream, control As Boolean, ct As Threading.CancellationToken) As Task
        ' si el arranque ya registro el lector, seguimos con el que nos dieron;
        ' si no, abrimos uno aca
        Dim lector As LectorWs = Nothing
        ' Reusing the handshake's reader keeps the bytes it already buffered; a fresh reader would
        ' lose them.
        If Not _lectores.TryGetValue(ws, lector) Then lector = New LectorWs(ws)
        Try
            ' The first viewer byte is its ClientInit shared flag; the server is always sent 1,
            ' which asks for a shared session.
            Await lector.Leer(1)
            Await vnc.WriteAsync(New Byte() {1}, ct)
            Do
                Dim tipo As Byte = (Await lector.Leer(1))(0)
                Dim reenviar As Boolean
                Dim datos As Byte()
                Select Case tipo
                    Case 0 ' SetPixelFormat
                        ' SetPixelFormat is 20 bytes in all: the type, 3 padding bytes and a
                        ' 16-byte pixel format.
                        datos = Await lector.Leer(19)
                        reenviar = True
                    Case 2 ' SetEncodings
                        Dim encabezado = Await lector.Leer(3)
                        ' The header is one padding byte plus a big-endian count, and each
                        ' encoding takes 4 bytes. For example, a count of 0x0002 reads 8 more
                        ' bytes.
                        Dim cantidad = (CInt(encabezado(1)) << 8) Or CInt(encabezado(2))
                        Dim codificaciones As Byte() = Await lector.Leer(4 * cantidad)
                        datos = encabezado.Concat(codificaciones).ToArray
                        reenviar = True
                    Case 3 ' FramebufferUpdateRequest
                        datos = Await lector.Leer(9)
                        reenviar = True
                    Case 150 ' EnableContinuousUpdates
                        ' Carries a flag byte plus x, y, width and height, 9 bytes in all.
                        datos = Await lector.Leer(9)
                        reenviar = True
                    Case 4 ' cliente de teclado
                        ' Key and pointer events are always read so the parser stays in step, but
                        ' they are forwarded only in control mode.
                        datos = Await lector.Leer(7)
                        reenviar = control
                    Case 5 ' cliente de puntero
                        datos = Await lector.Leer(5)
                        reenviar = control
                    Case 6 ' Cliente Cortado
                        Dim encabezado = Await lector.Leer(7)
                        ' The length is the big-endian word after 3 padding bytes. Above one
                        ' million the loop ends, and so does the session.
                        Dim largo = CInt(LeerU32(encabezado.Skip(3).ToArray))
                        If largo > 1000000 Then Exit Do ' mas de un millon: algo anduvo mal
                        Dim texto As Byte() = Await lector.Leer(largo)
                        datos = encabezado.Concat(texto).ToArray
                        reenviar = control
                    Case 248
                        ' The byte after the type must be zero, otherwise the loop ends; ten more
                        ' bytes complete the message.
                        Dim k = Await lector.Leer(1)
                        If k(0) <> 0 Then Exit Do
                        Dim b As Byte() = Await lector.Leer(10)
                        datos = k.Concat(b).ToArray
                        reenviar = control
                    Case 250
                        datos = Await lector.Leer(3)
                        reenviar = control
                    Case 251 ' SetDesktopSize
                        Dim encabezado = Await lector.Leer(7)
                        ' Byte 5 of the header is the screen count, and each screen takes 16
                        ' bytes; for example, 2 screens read 32 bytes.
                        Dim pantallas As Byte() = Await lector.Leer(16 * encabezado(5))
                        datos = encabezado.Concat(pantallas).ToArray
                        reenviar = control
                    Case Else ' lo que venga: se manda asi como llego
                        ' An unknown type ends the session in view mode. In control mode parsing
                        ' stops for good: the type byte and every later viewer byte pass through
                        ' raw until the viewer closes.
                        If Not control Then Exit Do
                        Await vnc.WriteAsync(New Byte() {tipo}, ct)
                        While True
                            Dim bloque = Await lector.LeerLoQueHaya
                            If bloque Is Nothing Then Exit Do
                            Await vnc.WriteAsync(bloque, ct)
                        End While
                End Select
                If reenviar Then
                    ' The type and the body go out as two writes, and the server reads them as one
                    ' continuous message.
                    Await vnc.WriteAsync(New Byte() {tipo}, ct)
                    Await vnc.WriteAsync(datos, ct)
                End If
            Loop
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Turns WebSocket messages into a byte stream, so RFB messages that are split across frames or
    ''' packed together can be read by exact length. Unread bytes are in _buf from _pos onward.
    ''' </summary>
    Private Class LectorWs
        Private ReadOnly _ws As WebSocket
        Private _buf As Byte() = Array.Empty(Of Byte)
        Private _pos As Integer
        Public Sub New(ws As WebSocket)
            _ws = ws
        End Sub

        ' trae otro mensaje del websocket al buffer; falso si el visor cerro
        Private Async Function Llenar() As Task(Of Boolean)
            ' One receive takes at most 16 KiB. EndOfMessage is not tracked, so a longer message
            ' simply arrives over several calls.
            Dim datosTemp(16383) As Byte
            Dim r = Await _ws.ReceiveAsync(New ArraySegment(Of Byte)(datosTemp), Threading.CancellationToken.None)
            If r.MessageType = WebSocketMessageType.Close Then Return False
            ' The new buffer is the unread tail plus the new bytes. For example, 10 buffered bytes
            ' with _pos at 7 and 5 bytes received give 8 bytes, and _pos goes back to 0.
            Dim nuevo(_buf.Length - _pos + r.Count - 1) As Byte
            Array.Copy(_buf, _pos, nuevo, 0, _buf.Length - _pos)
            Array.Copy(datosTemp, 0, nuevo, _buf.Length - _pos, r.Count)
            _buf = nuevo
            _pos = 0
            Return True
        End Function

        ' toma exactamente n bytes del websocket, puede tardar otra llamada
        Public Async Function Leer(n As Integer) As Task(Of Byte())
            ' Receives as often as needed until n bytes are buffered. A Close message raises
            ' WebSocketException, which ends whichever loop called it. An n of 0 returns an empty
            ' array.
            While _buf.Length - _pos < n
                If Not Await Llenar() Then Throw New WebSocketException("el visor cerro")
            End While

            Dim actual(n - 1) As Byte
            Array.Copy(_buf, _pos, actual, 0, n)
            _pos += n
            Return actual
        End Function

        ' toma lo que haya en el buffer q llego, o bloquea hasta q llegue algo nuevo
        Public Async Function LeerLoQueHaya() As Task(Of Byte())
            Dim visorCerro As Boolean
            ' Receives only when nothing is buffered, so leftover bytes are returned first;
            ' Nothing means the viewer closed.
            If _buf.Length - _pos = 0 Then
                visorCerro = Not Await Llenar()
            Else
                visorCerro = False
            End If
            If visorCerro = True Then
                Return Nothing
            End If
            Return Await Leer(_buf.Length - _pos)
        End Function
    End Class

    Private Async Function LeerExacto(s As NetworkStream, n As Integer) As Task(Of Byte())
        Dim b(n - 1) As Byte
        ' ReadExactlyAsync throws if the stream ends before n bytes arrive. An n of 0 returns an
        ' empty array without reading.
        If n > 0 Then Await s.ReadExactlyAsync(b, 0, n)
        Return b
    End Function

    Private Function LeerU32(b As Byte()) As UInteger
        ' Big-endian order: {0,0,1,2} gives 258.
        Return (CUInt(b(0)) << 24) Or (CUInt(b(1)) << 16) Or (CUInt(b(2)) << 8) Or CUInt(b(3))
    End Function

    Private Async Function LeerMotivo(vnc As NetworkStream) As Task(Of String)
        Dim l = CInt(LeerU32(Await LeerExacto(vnc, 4)))
        ' Lengths outside 1 to 4096 return a placeholder without reading the body; otherwise the
        ' text is decoded as UTF-8.
        If l <= 0 OrElse l > 4096 Then Return "sin motivo"
        Return System.Text.Encoding.UTF8.GetString(Await LeerExacto(vnc, l))
    End Function

    Private Async Function Enviar(ws As WebSocket, datos As Byte()) As Task
        ' Always sends one complete binary message, with no cancellation.
        Await ws.SendAsync(New ArraySegment(Of Byte)(datos), WebSocketMessageType.Binary, True, Threading.CancellationToken.None)
    End Function

    Private Async Function Cerrar(ws As WebSocket, estado As WebSocketCloseStatus, motivo As String) As Task
        Try
            ' Closing is tried only while the socket can still send a close frame. Errors are
            ' swallowed, since the connection may already be gone.
            If ws.State = WebSocketState.Open OrElse ws.State = WebSocketState.CloseReceived Then
                ' el motivo del close frame tiene tope en 123 bytes
                Dim m = If(motivo, "")
                ' Removes one character at a time until the UTF-8 size is at most 120 bytes, under
                ' the 123-byte limit. Counting bytes rather than characters matters for accented
                ' text.
                While System.Text.Encoding.UTF8.GetByteCount(m) > 120
                    m = m.Substring(0, m.Length - 1)
                End While
                Await ws.CloseAsync(estado, m, Threading.CancellationToken.None)
            End If
        Catch
        End Try
    End Function
End Module
End Namespace
