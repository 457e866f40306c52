' Tests the server's WhatsApp, Telegram and outgoing-mail work end to end. The
' ServidorConMensajeria fixture hosts the Mensajeria web app and the Smtp server on free loopback
' ports. It sets the two URL variables and then starts a ServidorEnMarcha, whose process inherits
' them, so that order must hold. Each test drives the server's routes with the admin token. It
' then checks what arrived in Mensajeria.WhatsAppEnviados, Mensajeria.TelegramEnviados or
' Smtp.Recibidos, or reads the database directly.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json.Nodes
Imports Npgsql
Imports Xunit
Imports TELTAREL.Stubs

' Both fixtures start the server on the same database (ServidorEnMarcha.Base): one class at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The server started with TELTAREL_GRAPH_URL and TELTAREL_TELEGRAM_URL pointing at the
''' stand-ins of stubs/mensajeria (and its SMTP server), hosted here on free loopback ports.</summary>
Public Class ServidorConMensajeria
    Implements IDisposable
    ''' <summary>
    ''' This is the password the Smtp server accepts. The mail test configures it first and then a
    ''' different one.
    ''' </summary>
    Public Const ClaveSmtp As String = "clave-smtp"
    Public ReadOnly Servidor As ServidorEnMarcha
    Public ReadOnly UrlStub As String
    Public ReadOnly PuertoSmtp As Integer
    Public ReadOnly Http As New HttpClient()
    Private ReadOnly stub As Microsoft.AspNetCore.Builder.WebApplication

    Public Sub New()
        stub = Mensajeria.Crear(PuertoLibre())
        stub.StartAsync().GetAwaiter().GetResult()
        ' The one base URL serves both the Graph and the Telegram routes of the Mensajeria app.
        UrlStub = stub.Urls.First()
        PuertoSmtp = PuertoLibre()
        ' Each run gets its own temp folder for the Smtp server, named with a new GUID.
        Smtp.Iniciar(PuertoSmtp, "ventas@ejemplo.mx", ClaveSmtp, IO.Path.Combine(IO.Path.GetTempPath(), "teltarel-correo-" & Guid.NewGuid().ToString("N")))
        ' The server process takes these from this one.
        Environment.SetEnvironmentVariable("TELTAREL_GRAPH_URL", UrlStub)
        Environment.SetEnvironmentVariable("TELTAREL_TELEGRAM_URL", UrlStub)
        ' This must come after both SetEnvironmentVariable calls, or the server process would
        ' start without them.
        Servidor = New ServidorEnMarcha()
    End Sub

    Private Shared Function PuertoLibre() As Integer
        ' Port 0 makes the OS pick a free port. The listener is stopped right away so that the
        ' caller can bind that port.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server process is stopped first, then the Mensajeria app.
        Servidor.Dispose()
        stub.StopAsync().GetAwaiter().GetResult()
    End Sub
End Class

''' <summary>WhatsApp, Telegram and outgoing mail through the server's routes and background services.</summary>
Public Class MensajeriaServidorTests
    Implements IClassFixture(Of ServidorConMensajeria)

    Private ReadOnly f As ServidorConMensajeria
    Private ReadOnly s As ServidorEnMarcha
    Private ReadOnly admin As String

    Public Sub New(fixture As ServidorConMensajeria)
        f = fixture
        s = fixture.Servidor
        ' xUnit builds a new instance for each test. Sesion caches the token per user, so every
        ' test reuses one admin login and stays under the login limit.
        admin = s.Sesion("admin", "TeltaRel2026")
    End Sub

    ''' <summary>
    ''' Asserts a 200 status, putting the route, code and body in the failure message, and returns
    ''' the parsed body. That body is Nothing when the response is not JSON.
    ''' </summary>
    Private Function Post(ruta As String, cuerpo As Object) As JsonNode
        Dim r = s.Enviar(HttpMethod.Post, ruta, cuerpo, admin)
        Assert.True(r.Codigo = 200, ruta & ": " & r.Codigo & " " & r.Json?.ToJsonString())
        Return r.Json
    End Function

    Private Sub ConfigurarWhatsApp()
        ' Turns WhatsApp on with a phone number id, a token and an app secret. Webhook events in
        ' later tests are signed with that same app secret.
        Post("/api/whatsapp/config", New With {.config = New With {.habilitado = True, .phoneNumberId = "1055", .nuevoToken = "token-de-meta"}, .nuevoAppSecret = "secreto-de-la-app"})
    End Sub

    <Fact>
    Public Sub WhatsApp_LaConexionSePruebaYLaPlantillaDePruebaLlegaAlStandIn()
        ConfigurarWhatsApp()
        Assert.StartsWith("Conectado como", Post("/api/whatsapp/probar", New With {.config = New With {.nuevoToken = ""}})("mensaje").ToString())
        ' Creates a template with one variable and keeps its id for the test send.
        Dim plantilla = Post("/api/whatsapp/plantillas", New With {.codigo = "aviso_prueba", .nombreMeta = "aviso_prueba", .nombre = "Aviso", .cuerpo = "Hola {{1}}", .variables = {"nombre"}, .estadoMeta = "APROBADA"})("id").GetValue(Of Integer)()
        ' Records accepted consent for the same ten-digit number that the test send uses.
        Post("/api/whatsapp/consentimiento", New With {.destinatarioTipo = "CLIENTE", .destinatarioId = 1, .telefonoCrudo = "5512345678", .estado = "ACEPTADO", .origen = "prueba"})

        Dim r = Post("/api/whatsapp/enviar-prueba", New With {.telefono = "5512345678", .plantillaId = plantilla})
        Assert.True(r("exito").GetValue(Of Boolean)(), r.ToJsonString())
        ' The sent message is found by the waMessageId the server returned. Single fails if there
        ' is no match or more than one.
        Dim enviado = Mensajeria.WhatsAppEnviados.Single(Function(m) m("id").ToString() = r("waMessageId").ToString())
        ' The ten-digit number goes out with 52 in front: 5512345678 becomes 525512345678.
        Assert.Equal("525512345678", enviado("to").ToString())
        Assert.Equal("aviso_prueba", enviado("template")("name").ToString())
    End Sub

    <Fact>
    Public Sub WhatsApp_ElWebhookDelStandInLlegaASuConversacionYElClienteLaContesta()
        ConfigurarWhatsApp()
        ' Asks the Mensajeria app to post an incoming text to the server's webhook, signed with
        ' the app secret configured above.
        Dim webhook = f.Http.PostAsJsonAsync(f.UrlStub & "/stub/whatsapp/webhook", New With {
            .url = s.Url & "/api/whatsapp/webhook", .secreto = "secreto-de-la-app", .de = "525587654321", .texto = "quiero hablar con alguien"}).Result
        Assert.True(webhook.IsSuccessStatusCode)

        Dim conversaciones = s.Enviar(HttpMethod.Get, "/api/whatsapp/conversaciones", Nothing, admin).Json.AsArray()
        Assert.Contains(conversaciones, Function(c) c("telefono").ToString() = "525587654321")
        Dim hilo = s.Enviar(HttpMethod.Get, "/api/whatsapp/conversaciones/525587654321", Nothing, admin).Json
        ' The incoming text must be stored in the conversation thread with direccion ENTRADA.
        Assert.Contains(hilo("mensajes").AsArray(), Function(m) m("direccion").ToString() = "ENTRADA" AndAlso m("texto").ToString() = "quiero hablar con alguien")
        Post("/api/whatsapp/conversaciones/responder", New With {.telefono = "525587654321", .texto = "Con gusto le atendemos"})
        ' The reply goes out as a free-text message (text.body), not as a template. The
        ' null-conditional accesses skip recorded messages that have no text part.
        Assert.Contains(Mensajeria.WhatsAppEnviados, Function(m) m("to").ToString() = "525587654321" AndAlso m("text")?("body")?.ToString() = "Con gusto le atendemos")
    End Sub

    <Fact>
    Public Sub WhatsApp_UnMensajeFallidoNoVuelveAEntregadoConUnEstadoTardio()
        ConfigurarWhatsApp()
        Using cn = s.Conectar()
            cn.Open()
            ' The queue row goes straight in as ENVIADO with a known wa_message_id, so the status
            ' events can point at it.
            Using alta As New NpgsqlCommand("INSERT INTO wha_cola (empresa_id, evento_codigo, telefono, estado, wa_message_id) VALUES (1, 'PRUEBA', '525512345678', 'ENVIADO', 'wamid.tardio')", cn)
                alta.ExecuteNonQuery()
            End Using
            ' Meta's status events, signed with the App Secret: the failure, then a late "delivered".
            For Each estado In {"failed", "delivered"}
                Dim evento = "{""entry"":[{""changes"":[{""field"":""messages"",""value"":{""statuses"":[{""id"":""wamid.tardio"",""status"":""" & estado & """}]}}]}]}"
                ' The signature is lowercase hex of HMAC-SHA256 over the exact body bytes, keyed
                ' with the app secret. The body is sent as the same UTF-8 string that was signed.
                Dim firma = Convert.ToHexStringLower(Security.Cryptography.HMACSHA256.HashData(Text.Encoding.UTF8.GetBytes("secreto-de-la-app"), Text.Encoding.UTF8.GetBytes(evento)))
                Using req As New HttpRequestMessage(HttpMethod.Post, s.Url & "/api/whatsapp/webhook") With {.Content = New StringContent(evento, Text.Encoding.UTF8, "application/json")}
                    req.Headers.Add("X-Hub-Signature-256", "sha256=" & firma)
                    f.Http.SendAsync(req).Result.EnsureSuccessStatusCode()
                End Using
            Next
            Using leer As New NpgsqlCommand("SELECT estado FROM wha_cola WHERE wa_message_id = 'wamid.tardio'", cn)
                ' The later delivered status must not overwrite the failure.
                Assert.Equal("FALLIDO", CStr(leer.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Telegram_ElServicioLeeElEngancheYContesta_YLaPruebaLlegaAlChat()
        Assert.Equal("bot4242", Post("/api/telegram/config", New With {.habilitado = True, .token = "4242:CLAVE"})("botUsuario").ToString())
        Post("/api/telegram/destinos", New With {.nombre = "Gerencia"})
        Dim destino = s.Enviar(HttpMethod.Get, "/api/telegram/destinos", Nothing, admin).Json.AsArray().Single(Function(d) d("nombre").ToString() = "Gerencia")
        ' Makes a chat with id 9911 send /start plus the destination's codigoEnganche to the
        ' Mensajeria app's Telegram side, where the server's background service reads updates.
        f.Http.PostAsJsonAsync(f.UrlStub & "/stub/telegram/update", New With {.chat_id = 9911, .texto = "/start " & destino("codigoEnganche").ToString()}).Result.EnsureSuccessStatusCode()

        ' TelegramBackgroundService waits 45 s after the start, then reads every 20 s.
        Dim limite = Date.Now.AddSeconds(120)
        ' Polls once per second for up to 120 seconds. The limit covers the service's 45-second
        ' start delay plus its 20-second read interval.
        Do Until Mensajeria.TelegramEnviados.Any(Function(m) m("text").ToString().Contains("Gerencia")) OrElse Date.Now > limite
            Threading.Thread.Sleep(1000)
        Loop
        ' Reads the destinations again to see the chat id that the service linked.
        destino = s.Enviar(HttpMethod.Get, "/api/telegram/destinos", Nothing, admin).Json.AsArray().Single(Function(d) d("nombre").ToString() = "Gerencia")
        Assert.Equal("9911", destino("chatId").ToString())
        Post("/api/telegram/probar/" & destino("id").ToString(), New Object())
        ' Last() assumes the test message is the newest one sent to Telegram.
        Assert.Contains("Prueba de TELTAREL", Mensajeria.TelegramEnviados.Last()("text").ToString())
    End Sub

    <Fact>
    Public Sub Correo_LaPruebaLlegaAlServidorSmtp_YConOtraContrasenaDaElAvisoDelPrograma()
        ' Reconfigures outgoing mail with only the password changing. Security NINGUNA means plain
        ' SMTP to the local Smtp server.
        Dim configurar = Sub(clave As String) Post("/api/correo-salida", New With {.servidor = "127.0.0.1", .puerto = f.PuertoSmtp, .seguridad = "NINGUNA", .usuario = "ventas@ejemplo.mx", .nuevaContrasena = clave, .activo = True})
        configurar(ServidorConMensajeria.ClaveSmtp)
        Dim r = Post("/api/correo-salida/probar", New With {.para = "dueno@ejemplo.mx"})
        Assert.True(r("exito").GetValue(Of Boolean)(), r.ToJsonString())
        ' Smtp.Recibidos holds each received message as text, including the recipient.
        Assert.Contains(Smtp.Recibidos, Function(m) m.Contains("dueno@ejemplo.mx"))

        ' A password that the Smtp server refuses.
        configurar("otra")
        r = Post("/api/correo-salida/probar", New With {.para = "dueno@ejemplo.mx"})
        Assert.False(r("exito").GetValue(Of Boolean)())
        ' SmtpClient goes on without login once the password is refused, and the server then asks for it.
        Assert.StartsWith("El servidor 127.0.0.1:" & f.PuertoSmtp & " pide usuario y contraseña y no se los dio (o no los aceptó).", r("mensaje").ToString())
    End Sub

End Class
