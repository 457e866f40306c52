' Tests the library's message queues and outgoing mail against a real PostgreSQL database. Each
' test starts with a Preparar call that returns False when TELTAREL_TEST_PG is unset; the test
' then returns early without asserting anything. EntornoMensajeria drops and rebuilds its own
' database once per process, starts a local HTTP server whose address goes into
' TELTAREL_GRAPH_URL, and saves messaging settings for company 1. Later calls only point Conexion
' back at that database. The tests check what went out through Mensajeria.WhatsAppEnviados and
' Smtp.Recibidos, and read tables with Escalar, which uses the same Conexion as the code under
' test.
Imports Npgsql
Imports Xunit
Imports TELTAREL
Imports TELTAREL.Stubs

''' <summary>The queue that the server's WhatsApp background service drains, through 005 on a database
''' that the server's bootstrap makes, and a stamped CFDI mailed through the server (EntornoCfdi's),
''' against the stand-ins in stubs/mensajeria. The other routes: TELTAREL.Server.Tests'
''' MensajeriaServidorTests.</summary>
<Collection("BaseDeDatos")>
Public Class MensajeriaTests

    ''' <summary>
    ''' The country-prefixed form of the ten-digit 5512345678 passed to Encolar; the window is
    ''' opened for this form, and the text message is expected to be addressed to it.
    ''' </summary>
    Private Const Telefono As String = "525512345678"

    <Fact>
    Public Sub WhatsApp_PlantillaFueraDeVentanaYTextoDentroLleganAlStandIn()
        If Not EntornoMensajeria.Preparar() Then Return
        ' The single declared variable "nombre" fills {{1}}, so parametros below yields "Hola
        ' Ana". The returned id links the template to the event.
        Dim plantilla = WhatsAppPlantillasPos.Guardar(New WhatsAppPlantillasPos.PlantillaDTO With {
            .Codigo = "aviso_prueba", .EmpresaId = 1, .NombreMeta = "aviso_prueba", .Nombre = "Aviso",
            .Cuerpo = "Hola {{1}}", .Variables = New List(Of String) From {"nombre"}, .EstadoMeta = "APROBADA"})
        ' Uses the alphabetically first seeded event, so the bootstrap must have left at least one
        ' row in wha_eventos.
        Dim evento = CStr(EntornoMensajeria.Escalar("SELECT codigo FROM wha_eventos ORDER BY codigo LIMIT 1"))
        WhatsAppEventosPos.GuardarConfiguracion(1, New WhatsAppEventosPos.EventoDTO With {.Codigo = evento, .Activo = True, .PlantillaId = plantilla})
        WhatsAppPos.RegistrarConsentimiento(1, "CLIENTE", 1, "5512345678", "ACEPTADO", "prueba", "", 0)
        Dim parametros As New Dictionary(Of String, String) From {{"nombre", "Ana"}}

        ' Without an open window the queue sends the approved template; inside it, the text.
        Dim fuera = WhatsAppPos.Encolar(1, evento, "CLIENTE", 1, "5512345678", parametros)
        ' ignorarHorario skips the sending-hours check. The expected 1 is the one row just queued.
        Assert.Equal(1, WhatsAppPos.DrenarCola(ignorarHorario:=True))
        Dim plantillaEnviada = Mensajeria.WhatsAppEnviados.Last()
        Assert.Equal("template", plantillaEnviada("type").ToString())
        Assert.Equal("aviso_prueba", plantillaEnviada("template")("name").ToString())
        ' The first parameter of the first component carries the value of the first declared
        ' variable.
        Assert.Equal("Ana", plantillaEnviada("template")("components")(0)("parameters")(0)("text").ToString())
        ' The queued row must end as ENVIADO and store the message id that came back in the reply.
        Assert.Equal(plantillaEnviada("id").ToString(), CStr(EntornoMensajeria.Escalar("SELECT wa_message_id FROM wha_cola WHERE estado='ENVIADO' AND id=" & fuera)))

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Opens a 24-hour window for company 1 and the prefixed number, which switches the
            ' next drain from template to plain text.
            WhatsAppPos.AbrirVentana(cn, 1, Telefono, 24, "ORGANICA")
        End Using
        WhatsAppPos.Encolar(1, evento, "CLIENTE", 1, "5512345678", parametros)
        Assert.Equal(1, WhatsAppPos.DrenarCola(ignorarHorario:=True))
        Dim texto = Mensajeria.WhatsAppEnviados.Last()
        Assert.Equal(Telefono, texto("to").ToString())
        Assert.Equal("Hola Ana", texto("text")("body").ToString())
    End Sub

    <Fact>
    Public Sub WhatsApp_LaFacturaDelMesSeAvisaAunqueYaSeAvisoLaAnterior()
        If Not EntornoMensajeria.Preparar() Then Return
        ' HoraEnvio is the current hour so the sweep treats the event as due now; DiasOffset 3
        ' matches the invoice due on CURRENT_DATE + 3.
        WhatsAppEventosPos.GuardarConfiguracion(1, New WhatsAppEventosPos.EventoDTO With {.Codigo = "CXC_PROXIMO_VENCER", .Activo = True, .DiasOffset = 3, .HoraEnvio = Date.Now.Hour})
        Dim cliente = CInt(EntornoMensajeria.Escalar("INSERT INTO cat_clientes (empresa_id, nombre, telefono, activo) VALUES (1, 'Cliente mensual', '5512345679', true) RETURNING id"))
        ' Last month's invoice was reminded 40 days ago; this month's falls due in three days.
        EntornoMensajeria.Escalar("INSERT INTO wha_cola (empresa_id, evento_codigo, destinatario_tipo, destinatario_id, telefono, estado, created_at) VALUES (1, 'CXC_PROXIMO_VENCER', 'CLIENTE', " & cliente & ", '525512345679', 'ENVIADO', now() - interval '40 days')")
        Dim sucursal = EntornoMensajeria.Escalar("INSERT INTO sis_sucursales (nombre, empresa_id) VALUES ('Cobranza', 1) RETURNING id")
        EntornoMensajeria.Escalar("INSERT INTO ven_documentos (sucursal_id, folio, cliente_id, fecha, fecha_vencimiento, total, saldo, estatus) VALUES (" &
            sucursal & ", 1, " & cliente & ", now() - interval '27 days', CURRENT_DATE + 3, 500, 500, 'ABIERTO')")
        WhatsAppProgramadosPos.CorrerBarrido()
        ' The old row plus one new row gives 2, so the earlier reminder did not suppress this
        ' month's.
        Assert.Equal(2L, Convert.ToInt64(EntornoMensajeria.Escalar("SELECT count(*) FROM wha_cola WHERE evento_codigo='CXC_PROXIMO_VENCER' AND destinatario_id=" & cliente)))
    End Sub

    <Fact>
    Public Sub Telegram_UnaEmpresaSinTokenNoDetieneLaColaDeLasDemas()
        If Not EntornoMensajeria.Preparar() Then Return
        ' Telegram calls go to the same local server set up by Preparar, so this line must come
        ' after it.
        Environment.SetEnvironmentVariable("TELTAREL_TELEGRAM_URL", Environment.GetEnvironmentVariable("TELTAREL_GRAPH_URL"))
        Dim conToken As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only company 1 gets a bot token; company 2's destination is created with none.
            TelegramPos.GuardarConfig(cn, 1, True, "4242:CLAVE", "bot4242")
            Dim sinToken = TelegramPos.CrearDestino(cn, 2, "Otra empresa")
            conToken = TelegramPos.CrearDestino(cn, 1, "Gerencia")
            ' Both destinations get a chat id, and company 2's row is inserted first so it sits
            ' ahead in tel_cola.
            Using cmd As New NpgsqlCommand("UPDATE tel_destinos SET chat_id = '9911' WHERE id IN (@a, @b);
                INSERT INTO tel_cola (empresa_id, destino_id, texto) VALUES (2, @a, 'aviso'), (1, @b, 'corte de caja')", cn)
                cmd.Parameters.AddWithValue("@a", sinToken)
                cmd.Parameters.AddWithValue("@b", conToken)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' One row per pass: the row of the company without a bot comes first in the queue.
        For i As Integer = 1 To 6
            ' Six passes leave room for company 1's row, queued second, to be reached.
            TelegramPos.DrenarCola(1)
        Next
        Assert.Equal("ENVIADO", CStr(EntornoMensajeria.Escalar("SELECT estado FROM tel_cola WHERE destino_id = " & conToken)))
    End Sub


    <Fact>
    Public Sub Correo_UnCfdiTimbradoSeMandaPorElServidorYLlegaAlSmtpConSuZipYSuPdf()
        If Not EntornoCfdi.Preparar() Then Return
        ' Outgoing mail is configured through the server's API to reach the local SMTP port
        ' without TLS. The user and password match those ServidorSmtp starts with. ZIP_PDF asks
        ' for both attachments checked below.
        EntornoCfdi.Api("POST", "/api/correo-salida", New With {.Servidor = "127.0.0.1", .Puerto = EntornoMensajeria.ServidorSmtp(), .Seguridad = "NINGUNA",
            .Usuario = "ventas@ejemplo.mx", .NuevaContrasena = EntornoMensajeria.ContrasenaSmtp, .Activo = True, .Adjuntos = "ZIP_PDF"})
        Dim factura = EntornoCfdi.Facturada(100D)
        Dim id = factura.GetProperty("documentoId").GetInt64()
        Dim r = EntornoCfdi.Api("POST", "/api/facturacion/" & id & "/enviar-correo", New With {.Para = "cliente@ejemplo.mx"})
        ' On failure, the server's mensaje becomes the assertion message.
        Assert.True(r.GetProperty("exito").GetBoolean(), r.GetProperty("mensaje").GetString())
        Dim correo = Smtp.Recibidos.Last()
        Assert.Contains("cliente@ejemplo.mx", correo)
        ' The ZIP attachment is named after the stamped invoice's UUID.
        Assert.Contains(factura.GetProperty("uuid").GetString() & ".zip", correo)
        Assert.Contains("application/pdf", correo)
    End Sub

End Class

''' <summary>One database made by the server's bootstrap, with WhatsApp configured for company 1 and
''' 005 pointed at the Graph stand-in; the SMTP stand-in on demand. Free loopback ports.</summary>
Friend Module EntornoMensajeria
    Friend Const ContrasenaSmtp As String = "clave-smtp"
    Private puertoSmtp As Integer
    ''' <summary>
    ''' Set only after every setup step succeeds, so a failed setup is attempted again in full on
    ''' the next call.
    ''' </summary>
    Private listo As Boolean
    Private Const Nombre As String = "teltarel_mensajeria_test"

    Friend Function PuertoLibre() As Integer
        ' Port 0 lets the operating system choose a free loopback port. The listener is stopped at
        ' once so the caller can bind that port.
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
        ' Keeps host, port, user and password from TELTAREL_TEST_PG but targets the dedicated test
        ' database.
        Dim b As New NpgsqlConnectionStringBuilder(pg) With {.Database = Nombre}
        ' Read only on the first call and before the assignments below, so the saved file cannot
        ' replace them.
        If Not listo Then Conexion.CargarConfiguracionConexion()
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = b.Database : Conexion.EsquemaEmpresa = "emp01"
        ' Repeated on every call because other test classes point Conexion at their own databases.
        Conexion.ConfigurarComoServidor()
        If listo Then Return True
        Using cn As New NpgsqlConnection(pg)
            cn.Open()
            ' This connection uses the database named in TELTAREL_TEST_PG; FORCE drops the test
            ' database even while connections remain open.
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & Nombre & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Recreates the database named Nombre through the Conexion values set above.
        SistemaBootstrap.AsegurarBase()

        Dim stub = Mensajeria.Crear(PuertoLibre())
        stub.StartAsync().GetAwaiter().GetResult()
        Environment.SetEnvironmentVariable("TELTAREL_GRAPH_URL", stub.Urls.First())
        WhatsAppPos.GuardarConfig(New WhatsAppPos.WhatsAppConfigDTO With {
            .EmpresaId = 1, .Habilitado = True, .PhoneNumberId = "1055", .NuevoToken = "token-de-meta", .HoraInicio = 0, .HoraFin = 0, .EnviarDomingos = True})
        listo = True
        Return True
    End Function

    ''' <summary>The SMTP stand-in, started on the first call; its port.</summary>
    Friend Function ServidorSmtp() As Integer
        ' Zero means not started yet, so the SMTP server starts once per process and saves mail in
        ' a fresh directory named with a Guid.
        If puertoSmtp = 0 Then
            puertoSmtp = PuertoLibre()
            Smtp.Iniciar(puertoSmtp, "ventas@ejemplo.mx", ContrasenaSmtp, IO.Path.Combine(IO.Path.GetTempPath(), "teltarel-correo-" & Guid.NewGuid().ToString("N")))
        End If
        Return puertoSmtp
    End Function

    ''' <summary>
    ''' Opens a new connection for each query and returns the first column of the first row. It is
    ''' also used for INSERT ... RETURNING and for plain statements whose result is ignored.
    ''' </summary>
    Friend Function Escalar(sql As String) As Object
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
