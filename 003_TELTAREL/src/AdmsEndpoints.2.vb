Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Features
Imports Microsoft.Extensions.Configuration
Imports Serilog

Namespace TELTAREL
Public Module AdmsEndpoints

    ' Tope del cuerpo de un POST de ADMS. Un buffer normal de un aparato no
    ' llega a 1 MB; 4 cubre de sobra y sin abrir la puerta a un golpe que
    ' descargue el cuerpo.
    Private Const TopeCuerpoBytes As Integer = 4 * 1024 * 1024

    Public Sub Mapear(app As WebApplication)
        app.MapGet("/iclock/cdata",
            Function(ctx As HttpContext) As IResult
                Dim sn As String = ctx.Request.Query("SN").ToString().Trim()
                If Not AdmsReceptorPos.SnValido(sn) Then Return Results.BadRequest()
                Try
                    Dim respuesta As String = AdmsReceptorPos.Saludo(sn, IpDe(ctx))
                    If respuesta Is Nothing Then
                        ' Ya hay veinte aparatos esperando vincularse; este se
                        ' queda mudo.
                        Log.Warning("ADMS: se rechazo el aparato {Sn} desde {Ip}: ya hay {Max} esperando vinculacion",
                            sn, IpDe(ctx), 20)
                        Return Results.StatusCode(403)
                    End If
                    Return Results.Text(respuesta, "text/plain")
                Catch ex As Exception
                    Log.Error(ex, "ADMS: fallo el saludo del aparato {Sn}", sn)
                    ' A failed check-in returns 503 with an "ERROR" body instead of an unhandled
                    ' 500.
                    Return Results.Text("ERROR" & Chr(10), "text/plain", Nothing, 503)
                End Try
            End Function)

        app.MapPost("/iclock/cdata",
            Async Function(ctx As HttpContext) As Task(Of IResult)
                Dim sn As String = ctx.Request.Query("SN").ToString().Trim()
                If Not AdmsReceptorPos.SnValido(sn) Then Return Results.BadRequest()
                Dim tabla As String = ctx.Request.Query("table").ToString().Trim()
                ' The body is read and size-checked before the table is looked at. An oversized
                ' upload gets 413 even when its table would not be stored.
                Dim cuerpo As String = Await LeerCuerpoAcotado(ctx)
                If cuerpo Is Nothing Then
                    Log.Warning("ADMS: el aparato {Sn} mando un cuerpo de mas de {Max} bytes; se rechaza", sn, TopeCuerpoBytes)
                    Return Results.StatusCode(413)
                End If
                ' Other tables, or a missing one, still get "OK" with their body thrown away. The
                ' comparison ignores case, so "attlog" is stored too.
                If Not tabla.Equals("ATTLOG", StringComparison.OrdinalIgnoreCase) Then
                    Log.Information("ADMS: {Sn} mando la tabla {Tabla} ({Bytes} bytes); no se guarda",
                        sn, If(tabla = "", "(sin tabla)", tabla), cuerpo.Length)
                    Return Results.Text("OK" & Chr(10), "text/plain")
                End If
                Try
                    Dim guardadas As Integer = AdmsReceptorPos.RecibirAsistencia(sn, IpDe(ctx), cuerpo)
                    ' A negative count means the device was refused. Zero means it was accepted
                    ' but nothing was saved.
                    If guardadas < 0 Then
                        Log.Warning("ADMS: se rechazo el lote del aparato {Sn}: no esta registrado y ya hay {Max} esperando vinculacion", sn, 20)
                        Return Results.StatusCode(403)
                    End If
                    Return Results.Text("OK: " & guardadas.ToString(CultureInfo.InvariantCulture) & Chr(10), "text/plain")
                Catch ex As Exception
                    Log.Error(ex, "ADMS: no se pudo guardar el lote del aparato {Sn}", sn)
                    Return Results.Text("ERROR" & Chr(10), "text/plain", Nothing, 503)
                End Try
            End Function)

        app.MapGet("/iclock/getrequest",
            Function(ctx As HttpContext) As IResult
                Dim sn As String = ctx.Request.Query("SN").ToString().Trim()
                ' The heartbeat always answers "OK", even when the serial number is invalid or
                ' recording it fails.
                If AdmsReceptorPos.SnValido(sn) Then
                    ' El latido muestra que el aparato sigue aqui
                    Try
                        AdmsReceptorPos.Latido(sn, IpDe(ctx))
                    Catch ex As Exception
                        Log.Warning(ex, "ADMS: no se pudo anotar el latido de {Sn}", sn)
                    End Try
                End If
                Return Results.Text("OK" & Chr(10), "text/plain")
            End Function)

        ' Los comandos: el receptor todavia no le manda ninguno al aparato,
        ' pero el aparato puede entregarle el resultado de uno que se haya
        ' mandado desde afuera.
        app.MapPost("/iclock/devicecmd", Function() Results.Text("OK" & Chr(10), "text/plain"))

        app.MapGet("/api/checadores/adms/direccion",
            Function(config As IConfiguration) As IResult
                ' A non-Nothing result means the caller lacks permission and is returned as is.
                Dim denegado As IResult = PermisosApi.Denegado({"chkDescargar", "chkRelojes", "chkReportes"})
                If denegado IsNot Nothing Then Return denegado
                Dim direccion As New AdmsDireccionDTO With {
                    .Ips = CertificadoLan.DireccionesLocales().Select(Function(i As IPAddress) i.ToString()).ToList(),
                    .Puerto = PuertoHttp(config)
                }
                Return Results.Ok(direccion)
            End Function)
    End Sub

    ''' <summary>
    ''' Junta el cuerpo del POST sin pasarse del tope de tamano. El tope
    ''' tambien se le avisa a Kestrel por si llega a acotar la lectura por
    ''' su cuenta. Devuelve Nothing si el cuerpo se pasa del tope.
    ''' </summary>
    Private Async Function LeerCuerpoAcotado(ctx As HttpContext) As Task(Of String)
        Dim tope As Integer = TopeCuerpoBytes
        ' A declared length over the limit is refused before any byte is read. Chunked bodies have
        ' no length, so only the read loop catches them.
        If ctx.Request.ContentLength.HasValue AndAlso
            ctx.Request.ContentLength.Value > tope Then
            Return Nothing
        End If
        ' The server only lets this limit change before the body starts being read. Once it is
        ' read-only, the loop check below still applies the limit.
        Dim limite = ctx.Features.Get(Of IHttpMaxRequestBodySizeFeature)()
        If limite IsNot Nothing AndAlso Not limite.IsReadOnly Then
            limite.MaxRequestBodySize = tope
        End If
        Using puente As New MemoryStream()
            Dim bocado(8191) As Byte
            Do
                Dim leidos As Integer
                Try
                    leidos = Await ctx.Request.Body.ReadAsync(bocado, 0, bocado.Length)
                Catch ex As BadHttpRequestException
                    ' Si el servidor corta la lectura por el limite, mejor
                    ' devolver 413 que un 500 al aparato.
                    Return Nothing
                End Try
                If leidos <= 0 Then Exit Do
                ' Check before writing, so the buffer never goes past the limit. A body of exactly
                ' 4 MB (4,194,304 bytes) is accepted; one byte more returns Nothing.
                If puente.Length + leidos > tope Then Return Nothing
                puente.Write(bocado, 0, leidos)
            Loop
            ' Bytes that are not valid UTF-8 are replaced rather than raising an error.
            Return System.Text.Encoding.UTF8.GetString(puente.ToArray())
        End Using
    End Function

    Private Function IpDe(ctx As HttpContext) As String
        Dim ip As IPAddress = ctx.Connection.RemoteIpAddress
        If ip Is Nothing Then Return ""
        If ip.IsIPv4MappedToIPv6 Then ip = ip.MapToIPv4()
        Return ip.ToString()
    End Function

    ''' <summary>
    ''' El puerto HTTP del servidor, segun la configuracion
    ''' (Kestrel:Endpoints:Http:Url). Respaldo, el 5080.
    ''' </summary>
    Private Function PuertoHttp(config As IConfiguration) As Integer
        Dim url As String = If(config("Kestrel:Endpoints:Http:Url"), "")
        Dim pos As Integer = url.LastIndexOf(":"c)
        Dim puerto As Integer
        If pos > 0 AndAlso Integer.TryParse(url.Substring(pos + 1).TrimEnd("/"c), puerto) AndAlso puerto > 0 Then
            Return puerto
        End If
        Return 5080
    End Function

End Module

''' <summary>
''' La URL del receptor ADMS, tal como hay que meterla en el aparato.
''' </summary>
Public Class AdmsDireccionDTO
    Public Property Ips As List(Of String)
    Public Property Puerto As Integer
End Class
End Namespace
