Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json.Nodes
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Npgsql
Imports Xunit
Imports TELTAREL
Imports TELTAREL.Stubs

''' <summary>WhatsApp, Telegram and outgoing mail through 005's code (and the server's webhook)
''' against the stand-ins in stubs/mensajeria, on a database that the server's bootstrap makes.</summary>
<Collection("BaseDeDatos")>
Public Class MensajeriaTests

    Private Const Telefono As String = "525512345678"

    <Fact>
    Public Sub WhatsApp_PlantillaFueraDeVentanaYTextoDentroLleganAlStandIn()
        If Not EntornoMensajeria.Preparar() Then Return
        Dim plantilla = WhatsAppPlantillasPos.Guardar(New WhatsAppPlantillasPos.PlantillaDTO With {
            .Codigo = "aviso_prueba", .EmpresaId = 1, .NombreMeta = "aviso_prueba", .Nombre = "Aviso",
            .Cuerpo = "Hola {{1}}", .Variables = New List(Of String) From {"nombre"}, .EstadoMeta = "APROBADA"})
        Dim evento = CStr(EntornoMensajeria.Escalar("SELECT codigo FROM wha_eventos ORDER BY codigo LIMIT 1"))
        WhatsAppEventosPos.GuardarConfiguracion(1, New WhatsAppEventosPos.EventoDTO With {.Codigo = evento, .Activo = True, .PlantillaId = plantilla})
        WhatsAppPos.RegistrarConsentimiento(1, "CLIENTE", 1, "5512345678", "ACEPTADO", "prueba", "", 0)
        Dim parametros As New Dictionary(Of String, String) From {{"nombre", "Ana"}}

        ' Without an open window the queue sends the approved template; inside it, the text.
        Dim fuera = WhatsAppPos.Encolar(1, evento, "CLIENTE", 1, "5512345678", parametros)
        Assert.Equal(1, WhatsAppPos.DrenarCola(ignorarHorario:=True))
        Dim plantillaEnviada = Mensajeria.WhatsAppEnviados.Last()
        Assert.Equal("template", plantillaEnviada("type").ToString())
        Assert.Equal("aviso_prueba", plantillaEnviada("template")("name").ToString())
        Assert.Equal("Ana", plantillaEnviada("template")("components")(0)("parameters")(0)("text").ToString())
        Assert.Equal(plantillaEnviada("id").ToString(), CStr(EntornoMensajeria.Escalar("SELECT wa_message_id FROM wha_cola WHERE estado='ENVIADO' AND id=" & fuera)))

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            WhatsAppPos.AbrirVentana(cn, 1, Telefono, 24, "ORGANICA")
        End Using
        WhatsAppPos.Encolar(1, evento, "CLIENTE", 1, "5512345678", parametros)
        Assert.Equal(1, WhatsAppPos.DrenarCola(ignorarHorario:=True))
        Dim texto = Mensajeria.WhatsAppEnviados.Last()
        Assert.Equal(Telefono, texto("to").ToString())
        Assert.Equal("Hola Ana", texto("text")("body").ToString())
    End Sub

    <Fact>
    Public Sub WhatsApp_ElWebhookDejaElMensajeEnSuConversacionYSeLeContesta()
        If Not EntornoMensajeria.Preparar() Then Return
        Dim servidor = WebApplication.CreateSlimBuilder(New WebApplicationOptions With {.EnvironmentName = "Development"})
        servidor.WebHost.UseUrls("http://127.0.0.1:" & EntornoMensajeria.PuertoLibre())
        Using app = servidor.Build()
            WhatsAppWebhookEndpoints.Mapear(app)
            app.StartAsync().GetAwaiter().GetResult()
            Dim r = EntornoMensajeria.Http.PostAsJsonAsync(EntornoMensajeria.UrlStub & "/stub/whatsapp/webhook", New With {
                .url = app.Urls.First() & "/api/whatsapp/webhook", .secreto = EntornoMensajeria.AppSecret, .de = Telefono, .texto = "quiero hablar con alguien"}).Result
            Assert.True(r.IsSuccessStatusCode)
            app.StopAsync().GetAwaiter().GetResult()
        End Using

        Dim conversacion = WhatsAppPanelPos.Detalle(1, Telefono)
        Assert.Contains(conversacion.Mensajes, Function(m) m.Direccion = "ENTRADA" AndAlso m.Texto = "quiero hablar con alguien")
        Assert.True(WhatsAppPanelPos.Responder(1, Telefono, "Con gusto le atendemos").Exito)
        Assert.Contains(Mensajeria.WhatsAppEnviados, Function(m) m("to").ToString() = Telefono AndAlso m("text")?("body")?.ToString() = "Con gusto le atendemos")
    End Sub

    <Fact>
    Public Sub Telegram_ElEnlaceDeEngancheSeLeeDeGetUpdatesYSeContestaPorSendMessage()
        If Not EntornoMensajeria.Preparar() Then Return
        Dim codigo As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            TelegramPos.GuardarConfig(cn, 1, True, "4242:CLAVE", "")
            Dim destino = TelegramPos.CrearDestino(cn, 1, "Gerencia")
            codigo = CStr(EntornoMensajeria.Escalar("SELECT codigo_enganche FROM tel_destinos WHERE id=" & destino))
            EntornoMensajeria.Http.PostAsJsonAsync(EntornoMensajeria.UrlStub & "/stub/telegram/update", New With {.chat_id = 9911, .texto = "/start " & codigo.ToLowerInvariant()}).Result.EnsureSuccessStatusCode()

            Assert.Equal(1, TelegramPos.ProcesarNovedades(cn, 1, 0))
        End Using
        Assert.Equal("9911", CStr(EntornoMensajeria.Escalar("SELECT chat_id FROM tel_destinos WHERE nombre='Gerencia'")))
        Dim respuesta = Mensajeria.TelegramEnviados.Last()
        Assert.Equal("9911", respuesta("chat_id").ToString())
        Assert.Contains("Gerencia", respuesta("text").ToString())
    End Sub

    <Fact>
    Public Sub Correo_LaPruebaYUnCfdiLleganAlServidorSmtpConSusAdjuntos()
        If Not EntornoMensajeria.Preparar() Then Return
        EntornoMensajeria.ConfigurarCorreo(EntornoMensajeria.ContrasenaSmtp)
        Dim prueba = CorreoSalidaPos.EnviarPrueba(1, "dueno@ejemplo.mx")
        Assert.True(prueba.Exito, prueba.Mensaje)
        Assert.Contains(Smtp.Recibidos, Function(m) m.Contains("dueno@ejemplo.mx") AndAlso m.Contains("Subject: =?utf-8?"))

        Dim documento = EntornoMensajeria.CfdiTimbrado()
        Dim r = CorreoSalidaPos.EnviarCfdi(documento, New CorreoSalidaPos.EnviarCfdiCorreoRequestDTO With {.Para = "cliente@ejemplo.mx"}, 0, "prueba", False)
        Assert.True(r.Exito, r.Mensaje)
        Dim correo = Smtp.Recibidos.Last()
        Assert.Contains("cliente@ejemplo.mx", correo)
        Assert.Contains("7_" & CStr(EntornoMensajeria.Escalar("SELECT cfdi_uuid FROM ven_documentos WHERE id=" & documento)) & ".zip", correo)
        Assert.Contains("application/pdf", correo)
    End Sub

    <Fact>
    Public Sub Correo_UnaContrasenaEquivocadaDaElAvisoDelPrograma()
        If Not EntornoMensajeria.Preparar() Then Return
        EntornoMensajeria.ConfigurarCorreo("otra")
        Dim r = CorreoSalidaPos.EnviarPrueba(1, "dueno@ejemplo.mx")
        Assert.False(r.Exito)
        ' SmtpClient goes on without login once the password is refused, and the server then asks for it.
        Assert.StartsWith("El servidor 127.0.0.1:" & EntornoMensajeria.PuertoSmtp & " pide usuario y contraseña y no se los dio (o no los aceptó).", r.Mensaje)
    End Sub

End Class

''' <summary>One database made by the server's bootstrap, the stand-ins on free loopback ports and
''' the settings that point 005 at them; WhatsApp configured for company 1.</summary>
Friend Module EntornoMensajeria
    Friend Const AppSecret As String = "secreto-de-la-app"
    Friend Const ContrasenaSmtp As String = "clave-smtp"
    Friend ReadOnly Http As New HttpClient()
    Friend UrlStub As String
    Friend PuertoSmtp As Integer
    Private listo As Boolean
    Private Const Nombre As String = "teltarel_mensajeria_test"

    Friend Function PuertoLibre() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>False without TELTAREL_TEST_PG. Points Conexion at this database on every call.</summary>
    Friend Function Preparar() As Boolean
        Dim pg = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        If String.IsNullOrWhiteSpace(pg) Then Return False
        Dim b As New NpgsqlConnectionStringBuilder(pg) With {.Database = Nombre}
        If Not listo Then Conexion.CargarConfiguracionConexion()
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = b.Database : Conexion.EsquemaEmpresa = "emp01"
        Conexion.ConfigurarComoServidor()
        If listo Then Return True
        Using cn As New NpgsqlConnection(pg)
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & Nombre & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        SistemaBootstrap.AsegurarBase()

        Dim stub = Mensajeria.Crear(PuertoLibre())
        stub.StartAsync().GetAwaiter().GetResult()
        UrlStub = stub.Urls.First()
        PuertoSmtp = PuertoLibre()
        Smtp.Iniciar(PuertoSmtp, "ventas@ejemplo.mx", ContrasenaSmtp, IO.Path.Combine(IO.Path.GetTempPath(), "teltarel-correo-" & Guid.NewGuid().ToString("N")))
        Environment.SetEnvironmentVariable("TELTAREL_GRAPH_URL", UrlStub)
        Environment.SetEnvironmentVariable("TELTAREL_TELEGRAM_URL", UrlStub)

        WhatsAppPos.GuardarConfig(New WhatsAppPos.WhatsAppConfigDTO With {
            .EmpresaId = 1, .Habilitado = True, .PhoneNumberId = "1055", .NuevoToken = "token-de-meta", .HoraInicio = 0, .HoraFin = 0, .EnviarDomingos = True}, AppSecret)
        listo = True
        Return True
    End Function

    Friend Sub ConfigurarCorreo(contrasena As String)
        CorreoSalidaPos.GuardarConfig(1, New CorreoSalidaPos.CorreoSalidaConfigDTO With {
            .Servidor = "127.0.0.1", .Puerto = PuertoSmtp, .Seguridad = "NINGUNA", .Usuario = "ventas@ejemplo.mx",
            .NuevaContrasena = contrasena, .Activo = True, .Adjuntos = "ZIP_PDF"}, 0)
    End Sub

    ''' <summary>An invoice as stamping leaves it: its stamped XML on the document.</summary>
    Friend Function CfdiTimbrado() As Long
        Dim uuid = Guid.NewGuid().ToString().ToUpperInvariant()
        Dim xml = "<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" " &
            "Version=""4.0"" Serie=""A"" Folio=""7"" Fecha=""2026-12-14T10:00:00"" SubTotal=""100.00"" Moneda=""MXN"" Total=""116.00"" TipoDeComprobante=""I"" Exportacion=""01"" MetodoPago=""PUE"" FormaPago=""01"" LugarExpedicion=""06000"" NoCertificado=""30001000000500003416"" Sello=""x"" Certificado=""x"">" &
            "<cfdi:Emisor Rfc=""EKU9003173C9"" Nombre=""ESCUELA KEMPER URGATE"" RegimenFiscal=""601""/><cfdi:Receptor Rfc=""XAXX010101000"" Nombre=""PUBLICO EN GENERAL"" DomicilioFiscalReceptor=""06000"" RegimenFiscalReceptor=""616"" UsoCFDI=""S01""/>" &
            "<cfdi:Conceptos><cfdi:Concepto ClaveProdServ=""01010101"" Cantidad=""1"" ClaveUnidad=""H87"" Descripcion=""Articulo"" ValorUnitario=""100.00"" Importe=""100.00"" ObjetoImp=""02""><cfdi:Impuestos><cfdi:Traslados><cfdi:Traslado Base=""100.00"" Impuesto=""002"" TipoFactor=""Tasa"" TasaOCuota=""0.160000"" Importe=""16.00""/></cfdi:Traslados></cfdi:Impuestos></cfdi:Concepto></cfdi:Conceptos>" &
            "<cfdi:Impuestos TotalImpuestosTrasladados=""16.00""><cfdi:Traslados><cfdi:Traslado Base=""100.00"" Impuesto=""002"" TipoFactor=""Tasa"" TasaOCuota=""0.160000"" Importe=""16.00""/></cfdi:Traslados></cfdi:Impuestos>" &
            "<cfdi:Complemento><tfd:TimbreFiscalDigital Version=""1.1"" UUID=""" & uuid & """ FechaTimbrado=""2026-12-14T10:01:00"" RfcProvCertif=""SPR190613I52"" SelloCFD=""x"" NoCertificadoSAT=""30001000000500003456"" SelloSAT=""x""/></cfdi:Complemento></cfdi:Comprobante>"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (serie, folio, total, cfdi_uuid, cfdi_xml, cfdi_estatus) VALUES ('A', 7, 116, @u, @x, 'VIGENTE') RETURNING id", cn)
                cmd.Parameters.AddWithValue("@u", uuid)
                cmd.Parameters.AddWithValue("@x", xml)
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Friend Function Escalar(sql As String) As Object
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
