' STAND-IN for the backup service that RespaldoNubePos (005_TELTAREL/src/RespaldoNubePos.vb) calls:
' GET {url}/estado and PUT {url}/respaldos/{archivo}, with the installation key in X-TELTAREL-Clave.
' It keeps the files it receives in a folder of this machine. Like a billing service stand-in it
' starts UNPAID: /estado answers activo=false and uploads are refused with 402, until a caller (a
' test) posts to /stub/activar. Start: dotnet run --project stubs/respaldo-nube -- [port] [folder]
' (defaults 5090 and /tmp/teltarel-respaldos); then point respaldo_nube_servicio_url at
' http://127.0.0.1:<port>. TELTAREL_RESPALDO_CLAVE, when set, is the only key accepted.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json

Module ServicioRespaldos
    Private Const Cuota As Long = 10L * 1024 * 1024 * 1024
    Private Const MaxArchivo As Long = 2L * 1024 * 1024 * 1024
    Private activo As Boolean = False
    Private vence As Date? = Nothing

    Sub Main(args As String())
        Dim puerto = If(args.Length > 0, args(0), "5090")
        Dim carpeta = If(args.Length > 1, args(1), "/tmp/teltarel-respaldos")
        Directory.CreateDirectory(carpeta)
        Dim clave = Environment.GetEnvironmentVariable("TELTAREL_RESPALDO_CLAVE")
        Dim http As New HttpListener()
        http.Prefixes.Add($"http://127.0.0.1:{puerto}/")
        http.Start()
        Console.WriteLine($"Servicio de respaldos (stand-in) en http://127.0.0.1:{puerto}/ -> {carpeta}")
        Do
            Dim ctx = http.GetContext()
            Try
                Atender(ctx, carpeta, clave)
            Catch ex As Exception
                Try
                    Responder(ctx, 500, New With {.mensaje = ex.Message})
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Atender(ctx As HttpListenerContext, carpeta As String, clave As String)
        Dim ruta = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
        If ruta = "/stub/activar" AndAlso ctx.Request.HttpMethod = "POST" Then
            activo = True : vence = Date.Today.AddYears(1)
            Responder(ctx, 200, New With {.activo = activo, .vence = vence}) : Return
        End If
        Dim presentada = If(ctx.Request.Headers("X-TELTAREL-Clave"), "")
        If presentada = "" OrElse (Not String.IsNullOrEmpty(clave) AndAlso presentada <> clave) Then
            Responder(ctx, 401, New With {.mensaje = "Clave de instalacion no valida."}) : Return
        End If
        Dim usado = New DirectoryInfo(carpeta).GetFiles().Sum(Function(f) f.Length)
        If ruta.EndsWith("/estado") AndAlso ctx.Request.HttpMethod = "GET" Then
            Responder(ctx, 200, New With {.activo = activo, .cliente = "Instalacion " & presentada.Substring(0, Math.Min(4, presentada.Length)) & "...",
                .equipo = Environment.MachineName, .vence = vence, .mensaje = If(activo, "", "Servicio sin pagar."),
                .usadoBytes = usado, .cuotaBytes = Cuota, .disponibleBytes = Math.Max(0, Cuota - usado), .maxArchivoBytes = MaxArchivo})
            Return
        End If
        Dim i = ruta.IndexOf("/respaldos/")
        If i >= 0 AndAlso ctx.Request.HttpMethod = "PUT" Then
            If Not activo Then Responder(ctx, 402, New With {.mensaje = "Servicio sin pagar."}) : Return
            Dim nombre = Path.GetFileName(Uri.UnescapeDataString(ruta.Substring(i + "/respaldos/".Length)))
            If nombre = "" OrElse ctx.Request.ContentLength64 > MaxArchivo OrElse usado + ctx.Request.ContentLength64 > Cuota Then
                Responder(ctx, 413, New With {.mensaje = "El archivo no cabe."}) : Return
            End If
            Using destino = File.Create(Path.Combine(carpeta, nombre))
                ctx.Request.InputStream.CopyTo(destino)
            End Using
            Responder(ctx, 201, New With {.archivo = nombre}) : Return
        End If
        Responder(ctx, 404, New With {.mensaje = "No existe " & ruta})
    End Sub

    Private Sub Responder(ctx As HttpListenerContext, estado As Integer, cuerpo As Object)
        Dim bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(cuerpo))
        ctx.Response.StatusCode = estado
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
