Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Features
Imports Serilog
Imports Microsoft.Extensions.Configuration

Namespace TELTAREL
Public Class LimpiarResiduosInventarioRequestDTO
    Public Property Umbral As Decimal
End Class

Public Class LimpiarResiduosInventarioResponseDTO
    Public Property Ajustados As Integer
    Public Property Omitidos As Integer
End Class

''' <summary>
''' Endpoints del protocolo ADMS (PUSH) para que los relojes checadores suban
''' su asistencia por HTTP. El reloj habla al servidor en rutas fijas de iClock:
''' se anuncia (handshake), pide si hay comandos (latido) y empuja sus registros
''' de entrada y salida (marcadas). Sin contraseña a nivel protocolo; la
''' verificación de serie vive en <see cref="AdmsReceptorPos"/>.
''' </summary>
Public Module AdmsEndpoints

    ' Límite de tamaño del cuerpo que acepta el receptor, en bytes (4 MiB). Aun con
    ' el tope global de Kestrel se acota aquí: la lectura del cuerpo se corta a este
    ' umbral.
    Private Const TopeCuerpoBytes As Integer = 4 * 1024 * 1024

    ''' <summary>Registra las rutas de iClock en la aplicación web.</summary>
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/iclock/cdata", Function(ctx As HttpContext) As IResult
                                        ' A missing SN query value becomes an empty string, and
                                        ' SnValido decides whether that is accepted.
                                        Dim sn As String = ctx.Request.Query("SN").ToString().Trim()
                                        If Not AdmsReceptorPos.SnValido(sn) Then Return Results.BadRequest()
                                        Try
                                            ' Nothing from Saludo means the clock was turned away;
                                            ' any other value is the handshake text sent back to
                                            ' the device.
                                            Dim cuerpo As String = AdmsReceptorPos.Saludo(sn, IpDe(ctx))
                                            ' Cupo de vinculación lleno: se rechaza sin ocupar la BD; el reloj reintenta después.
                                            If cuerpo Is Nothing Then
                                                Log.Warning("ADMS: se rechazo el aparato {Sn} desde {Ip}: ya hay {Max} esperando vinculacion", sn, IpDe(ctx), 20)
                                                Return Results.StatusCode(403)
                                            End If
                                            Return Results.Text(cuerpo, "text/plain")
                                        Catch ex As Exception
                                            Log.Error(ex, "ADMS: fallo el saludo del aparato {Sn}", sn)
                                            ' 503 para que el reloj reintente despues.
                                            Return Results.Text("ERROR" & vbLf, "text/plain", Nothing, 503)
                                        End Try
                                    End Function)

        app.MapPost("/iclock/cdata", Async Function(ctx As HttpContext) As Task(Of IResult)
                                         Dim sn As String = ctx.Request.Query("SN").ToString().Trim()
                                         If Not AdmsReceptorPos.SnValido(sn) Then Return Results.BadRequest()
                                         Dim tabla As String = ctx.Request.Query("table").ToString().Trim()
                                         ' The body is read before the table check, so uploads of
                                         ' ignored tables are size-limited too and get a 413 when
                                         ' too large.
                                         Dim cuerpo As String = Await LeerCuerpoAcotado(ctx)
                                         If cuerpo Is Nothing Then
                                             Log.Warning("ADMS: el aparato {Sn} mando un cuerpo de mas de {Max} bytes; se rechaza", sn, TopeCuerpoBytes)
                                             Return Results.StatusCode(413)
                                         End If
                                         ' Solo se guardan las marcadas (ATTLOG); el resto de tablas se acusa y se descarta.
                                         If Not tabla.Equals("ATTLOG", StringComparison.OrdinalIgnoreCase) Then
                                             Log.Information("ADMS: {Sn} mando la tabla {Tabla} ({Bytes} bytes); no se guarda", sn, If(tabla = "", "(sin tabla)", tabla), cuerpo.Length)
                                             Return Results.Text("OK" & vbLf, "text/plain")
                                         End If
                                         Try
                                             ' A negative count means the batch was refused; zero
                                             ' or more is the number of records saved.
                                             Dim guardados As Integer = AdmsReceptorPos.RecibirAsistencia(sn, IpDe(ctx), cuerpo)
                                             If guardados < 0 Then
                                                 Log.Warning("ADMS: se rechazo el lote del aparato {Sn}: no esta registrado y ya hay {Max} esperando vinculacion", sn, 20)
                                                 Return Results.StatusCode(403)
                                             End If
                                             ' Invariant culture keeps the count as plain digits,
                                             ' with no locale group separators.
                                             Return Results.Text("OK: " & guardados.ToString(CultureInfo.InvariantCulture) & vbLf, "text/plain")
                                         Catch ex As Exception
                                             Log.Error(ex, "ADMS: no se pudo guardar el lote del aparato {Sn}", sn)
                                             ' Any failure while saving returns 503 instead of OK,
                                             ' so the batch is not acknowledged.
                                             Return Results.Text("ERROR" & vbLf, "text/plain", Nothing, 503)
                                         End Try
                                     End Function)

        app.MapGet("/iclock/getrequest", Function(ctx As HttpContext) As IResult
                                             Dim sn As String = ctx.Request.Query("SN").ToString().Trim()
                                             ' Latido de vida: el reloj se confirma conectado.
                                             If AdmsReceptorPos.SnValido(sn) Then
                                                 Try
                                                     AdmsReceptorPos.Latido(sn, IpDe(ctx))
                                                 Catch ex As Exception
                                                     ' A failed heartbeat is only logged, so the clock
                                                     ' always gets OK from this route.
                                                     Log.Warning(ex, "ADMS: no se pudo anotar el latido de {Sn}", sn)
                                                 End Try
                                             End If
                                             Return Results.Text("OK" & vbLf, "text/plain")
                                         End Function)

        ' Always acknowledges without reading the body, so command results sent by the clock are
        ' not stored.
        app.MapPost("/iclock/devicecmd", Function() As IResult
                                             Return Results.Text("OK" & vbLf, "text/plain")
                                         End Function)

        ' "Add device" puede autodetectar la IP y el puerto
        app.MapGet("/api/checadores/adms/direccion", Function(config As IConfiguration) As IResult
                                                         ' A non-Nothing result is the denial response and is
                                                         ' returned unchanged.
                                                         Dim chequeo As IResult = PermisosApi.Denegado("chkDescargar", "chkRelojes", "chkReportes")
                                                         If chequeo IsNot Nothing Then Return chequeo
                                                         Dim dto As New AdmsDireccionDTO()
                                                         ' Sent as strings so the JSON holds readable address
                                                         ' text.
                                                         dto.Ips = CertificadoLan.DireccionesLocales().Select(Function(ip) ip.ToString()).ToList()
                                                         dto.Puerto = PuertoHttp(config)
                                                         Return Results.Ok(dto)
                                                     End Function)

    End Sub

    ''' <summary>Devuelve la dirección IP del cliente que envía la petición, en su
    ''' notación textual (se convierte de IPv4 mapeada a IPv6 a IPv4 normal).</summary>
    Private Function IpDe(ctx As HttpContext) As String
        Dim ip As IPAddress = ctx.Connection.RemoteIpAddress
        ' With no remote address, an empty string is passed on instead of Nothing.
        If ip Is Nothing Then Return ""
        ' Dual-stack sockets report IPv4 clients as "::ffff:a.b.c.d"; mapping back means logs and
        ' downstream calls get the plain IPv4 form.
        If ip.IsIPv4MappedToIPv6 Then ip = ip.MapToIPv4()
        Return ip.ToString()
    End Function

    ''' <summary>
    ''' Puerto HTTP bajo el que atiende el servidor, leído de la configuración de
    ''' Kestrel (Kestrel:Endpoints:Http:Url). Si no hay una url http válida en la
    ''' configuración, cae a 5080.
    ''' </summary>
    Private Function PuertoHttp(config As IConfiguration) As Integer
        Dim url As String = If(config("Kestrel:Endpoints:Http:Url"), "")
        Dim sep As Integer = url.LastIndexOf(":"c)
        Dim puerto As Integer
        If sep > 0 AndAlso Integer.TryParse(url.Substring(sep + 1).TrimEnd("/"c), puerto) AndAlso puerto > 0 Then Return puerto
        Return 5080
    End Function

    ''' <summary>
    ''' Lee el cuerpo de la petición leyéndolo por partes (no asume un tamaño
    ''' fijo), de forma que un lote que crezca no rompa al receptor. Topa el
    ''' tamaño en <c>TopeCuerpoBytes</c> (4 MiB) y devuelve <c>Nothing</c> si el
    ''' cuerpo excede ese umbral; el llamador responderá 413.
    ''' </summary>
    Private Async Function LeerCuerpoAcotado(ctx As HttpContext) As Task(Of String)
        ' Si el Content-Length ya declara más del tope, ni empezamos a leer.
        If ctx.Request.ContentLength.HasValue AndAlso ctx.Request.ContentLength.Value > TopeCuerpoBytes Then Return Nothing
        ' Tope por petición del cuerpo (sobre el global de Kestrel): si se excede, Kestrel
        ' corta la lectura. Solo se aplica si el servidor expone la feature y aún admite cambios.
        Dim feature As IHttpMaxRequestBodySizeFeature = ctx.Features.Get(Of IHttpMaxRequestBodySizeFeature)()
        If feature IsNot Nothing AndAlso Not feature.IsReadOnly Then feature.MaxRequestBodySize = TopeCuerpoBytes
        Using ms As New MemoryStream()
            ' Reads in 8 KiB chunks; memory use peaks at about twice the body size while ToArray
            ' copies the buffered bytes.
            Dim buffer(8191) As Byte
            Do
                Dim leidos As Integer
                Try
                    leidos = Await ctx.Request.Body.ReadAsync(buffer, 0, buffer.Length)
                Catch ex As BadHttpRequestException
                    ' MaxRequestBodySize ya cortó la lectura (excedió el tope): lo tratamos como
                    ' cuerpo demasiado grande y respondemos 413.
                    Return Nothing
                End Try
                ' ReadAsync returns 0 once the body has been fully read.
                If leidos <= 0 Then Exit Do
                ' Corta en cuanto se supera el umbral, sin perder el caso de cuerpo sin
                ' Content-Length que igual se vuelve gigante.
                If ms.Length + leidos > TopeCuerpoBytes Then Return Nothing
                ms.Write(buffer, 0, leidos)
            Loop
            ' UTF-8 decoding swaps invalid byte sequences for replacement characters instead of
            ' throwing.
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

End Module

''' <summary>Respuesta de la ruta /api/checadores/adms/direccion: las IP locales
''' (vía <c>CertificadoLan.DireccionesLocales</c>) y el puerto HTTP del servidor,
''' para que el diálogo «Add device» auto-complete lo que tendría que digitar el
''' usuario.</summary>
Public Class AdmsDireccionDTO
    Public Property Ips As List(Of String)
    Public Property Puerto As Integer
End Class
End Namespace
