Imports Npgsql
Imports Xunit
Imports TELTAREL
Imports TELTAREL.Stubs

''' <summary>What the server's WhatsApp background service and its CFDI mailing run in 005, against
''' the stand-ins in stubs/mensajeria, on a database that the server's bootstrap makes. The routes
''' themselves: TELTAREL.Server.Tests' MensajeriaServidorTests.</summary>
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
    Public Sub Correo_UnCfdiLlegaAlServidorSmtpConSuZipYSuPdf()
        If Not EntornoMensajeria.Preparar() Then Return
        CorreoSalidaPos.GuardarConfig(1, New CorreoSalidaPos.CorreoSalidaConfigDTO With {
            .Servidor = "127.0.0.1", .Puerto = EntornoMensajeria.PuertoSmtp, .Seguridad = "NINGUNA", .Usuario = "ventas@ejemplo.mx",
            .NuevaContrasena = EntornoMensajeria.ContrasenaSmtp, .Activo = True, .Adjuntos = "ZIP_PDF"}, 0)
        Dim documento = EntornoMensajeria.CfdiTimbrado()
        Dim r = CorreoSalidaPos.EnviarCfdi(documento, New CorreoSalidaPos.EnviarCfdiCorreoRequestDTO With {.Para = "cliente@ejemplo.mx"}, 0, "prueba", False)
        Assert.True(r.Exito, r.Mensaje)
        Dim correo = Smtp.Recibidos.Last()
        Assert.Contains("cliente@ejemplo.mx", correo)
        Assert.Contains("7_" & CStr(EntornoMensajeria.Escalar("SELECT cfdi_uuid FROM ven_documentos WHERE id=" & documento)) & ".zip", correo)
        Assert.Contains("application/pdf", correo)
    End Sub

End Class

''' <summary>One database made by the server's bootstrap, the stand-ins on free loopback ports and
''' the setting that points 005 at the Graph one; WhatsApp configured for company 1.</summary>
Friend Module EntornoMensajeria
    Friend Const ContrasenaSmtp As String = "clave-smtp"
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
        Environment.SetEnvironmentVariable("TELTAREL_GRAPH_URL", stub.Urls.First())
        PuertoSmtp = PuertoLibre()
        Smtp.Iniciar(PuertoSmtp, "ventas@ejemplo.mx", ContrasenaSmtp, IO.Path.Combine(IO.Path.GetTempPath(), "teltarel-correo-" & Guid.NewGuid().ToString("N")))
        WhatsAppPos.GuardarConfig(New WhatsAppPos.WhatsAppConfigDTO With {
            .EmpresaId = 1, .Habilitado = True, .PhoneNumberId = "1055", .NuevoToken = "token-de-meta", .HoraInicio = 0, .HoraFin = 0, .EnviarDomingos = True})
        listo = True
        Return True
    End Function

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
