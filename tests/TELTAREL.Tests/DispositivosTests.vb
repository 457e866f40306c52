Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.Json
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>The devices against their stand-ins in stubs/ (python3; the recorder needs ffmpeg, remote
''' support Xvfb and x11vnc): the scale, card terminal and remote support through the server's API
''' (the build copies the server beside the tests, in Servidor/); the printer and the recorder through
''' 005's code, as the server's printing goes by CUPS and its cameras wait for a licensed module.</summary>
<Collection("BaseDeDatos")>
Public Class DispositivosTests
    Implements IClassFixture(Of ServidorDePrueba)
    ''' <summary>
    ''' One server for the whole class. Settings saved by one test, such as the scale on till 7, are
    ''' still there for the tests that follow.
    ''' </summary>
    Private ReadOnly api As ServidorDePrueba

    Public Sub New(servidor As ServidorDePrueba)
        api = servidor
    End Sub

    <Fact>
    Public Sub Bascula_SeLeeElPesoDelPuente()
        If Not api.Listo Then Return
        Dim plato = Path.GetTempFileName()
        File.WriteAllText(plato, "2.345")
        Using b As New Aparato("bascula/bascula.py", Dispositivos.PuertoLibre(), plato)
            api.Pedir("POST", "/api/bascula/configurar", "{""Puerto"":""127.0.0.1:" & b.Puerto & """,""CajaId"":7}")
            Dim peso = api.Pedir("GET", "/api/bascula/peso?cajaId=7")
            Assert.Equal(2.345D, peso.GetProperty("peso").GetDecimal())
            Assert.True(peso.GetProperty("estable").GetBoolean())
        End Using
    End Sub

    <Fact>
    Public Sub Bascula_InalcanzableDaElMensajeDelCodigo()
        If Not api.Listo Then Return
        ' Nothing listens on a port that was just released, so the server's connection attempt is
        ' refused.
        Dim puerto = Dispositivos.PuertoLibre()
        api.Pedir("POST", "/api/bascula/configurar", "{""Puerto"":""127.0.0.1:" & puerto & """,""CajaId"":7}")
        Dim r = api.Pedir("GET", "/api/bascula/peso?cajaId=7", esperado:=HttpStatusCode.Conflict)
        ' The expected message ends with the socket error text, so this assertion depends on the
        ' platform's wording of that error.
        Assert.Equal("No se pudo hablar con el puente de la bascula en 127.0.0.1:" & puerto & ": Connection refused", r.GetProperty("mensaje").GetString())
    End Sub

    <Fact>
    Public Sub Bascula_ConSusAjustesOcupadosNoSeGuardaYElArchivoSeQueda()
        If Not api.Listo Then Return
        Dim ajustes = Path.Combine(AppContext.BaseDirectory, "Servidor", "appsettings.Production.json")
        Dim antes = File.ReadAllText(ajustes)
        ' The server rereads the file a moment after each save (and other classes copy it): wait for the lock.
        Dim ocupado As FileStream = Nothing
        ' Up to 100 tries, 100 ms apart, which is about 10 seconds. The When filter lets the
        ' IOException of the last try escape and fail the test.
        For intento = 1 To 100
            Try
                ' FileShare.None holds the file exclusively, so the server can neither read nor
                ' rewrite it while the stream is open.
                ocupado = New FileStream(ajustes, FileMode.Open, FileAccess.Read, FileShare.None)
                Exit For
            Catch ex As IOException When intento < 100
                Threading.Thread.Sleep(100)
            End Try
        Next
        Using ocupado
            ' The save must fail with 400 while the lock is held. Leaving the Using releases the
            ' lock before the file is compared.
            api.Pedir("POST", "/api/bascula/configurar", "{""Puerto"":""127.0.0.1:1"",""CajaId"":7}", esperado:=HttpStatusCode.BadRequest)
        End Using
        Assert.Equal(antes, File.ReadAllText(ajustes))
    End Sub

    <Fact>
    Public Sub Impresora_ElTicketDeUnaVentaSaleEnLaImpresoraDeRedDeLaCaja()
        If Not api.Listo Then Return
        Dim carpeta = Dispositivos.CarpetaNueva()
        Using imp As New Aparato("impresora-red/impresora.py", Dispositivos.PuertoLibre(), carpeta)
            Dim caja = api.Escalar("INSERT INTO cat_cajas (sucursal_id, impresora_tickets) VALUES (1, '127.0.0.1:" & imp.Puerto & "') RETURNING id")
            Dim venta = api.Con(Function(cn) Dispositivos.Venta(cn))
            api.Pedir("POST", "/api/tickets/venta/" & venta & "/imprimir?cajaId=" & caja)
            Dim trabajo = Text.Encoding.ASCII.GetString(Dispositivos.Trabajos(carpeta, 1)(0))
            Assert.Contains("Cuaderno", trabajo)
            ' 116.00 is the total that Dispositivos.Venta writes: 100 plus 16 tax.
            Assert.Contains("116.00", trabajo)
            Assert.EndsWith(Text.Encoding.ASCII.GetString({29, 86, 66, 0}), trabajo) ' corte
        End Using
    End Sub

    ' No till printer: the server's own, a CUPS raw queue (lpadmin) to the same stand-in; the ticket's layout codes go out as ESC/POS.
    <Fact>
    Public Sub Impresora_ElTicketSaleEnEscPosPorLaColaCupsDelServidor()
        If Not api.Listo Then Return
        Dim carpeta = Dispositivos.CarpetaNueva()
        Using imp As New Aparato("impresora-red/impresora.py", Dispositivos.PuertoLibre(), carpeta)
            Dim cola = "Tickets_" & imp.Puerto
            Process.Start("lpadmin", $"-p {cola} -E -v socket://127.0.0.1:{imp.Puerto}").WaitForExit()
            Try
                ' Selects that queue as the server's own printer, used for a sale printed without
                ' a till.
                api.Pedir("POST", "/api/tickets/impresora-servidor", "{""Elegida"":""" & cola & """}")
                Dim venta = api.Con(Function(cn) Dispositivos.Venta(cn))
                api.Pedir("POST", "/api/tickets/venta/" & venta & "/imprimir")
                Dim trabajo = Text.Encoding.ASCII.GetString(Dispositivos.Trabajos(carpeta, 1, 60)(0))
                Assert.Contains(Text.Encoding.ASCII.GetString({29, 33, 17}) & "TOTAL", trabajo) ' GS ! 17: doble ancho y alto
                ' The layout markers must be turned into printer codes, not sent through as text.
                Assert.DoesNotContain("[[G]]", trabajo)
                Assert.DoesNotContain("#TELTAREL-TICKET", trabajo)
            Finally
                ' Clearing the selection with an empty name and deleting the queue run even on
                ' failure, so later tests do not print to a removed queue.
                api.Pedir("POST", "/api/tickets/impresora-servidor", "{""Elegida"":""""}")
                Process.Start("lpadmin", "-x " & cola).WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Impresora_ElCajonDeLaCajaAbre()
        If Not api.Listo Then Return
        Dim carpeta = Dispositivos.CarpetaNueva()
        Using imp As New Aparato("impresora-red/impresora.py", Dispositivos.PuertoLibre(), carpeta)
            Dim caja = api.Escalar("INSERT INTO cat_cajas (sucursal_id, impresora_tickets) VALUES (1, '127.0.0.1:" & imp.Puerto & "') RETURNING id")
            api.Pedir("POST", "/api/caja/" & caja & "/abrir-cajon")
            ' The drawer command arrives as the only job, and its bytes must match exactly.
            Assert.Equal(New Byte() {27, 112, 0, 25, 250}, Dispositivos.Trabajos(carpeta, 1)(0))
        End Using
    End Sub

    <Fact>
    Public Sub Video_SeDaDeAltaUnGrabadorYSeTomaLaFotoDeUnDocumento()
        If Not api.Listo Then Return
        ' The cameras module goes past the licence only through its one-time trial (once per machine).
        Dim demo = api.Pedir("POST", "/api/sistema/licencia/demo", "{""Modulos"":[""CAMARAS""],""Dias"":30}")
        If Not demo.GetProperty("exito").GetBoolean() Then
            Assert.Contains("Ya se probaron", demo.GetProperty("mensaje").GetString())
            Dim r = api.Pedir("GET", "/api/video/grabadores", esperado:=HttpStatusCode.Forbidden)
            Assert.Equal("El modulo de Camaras no esta activo en esta instalacion.", r.GetProperty("mensaje").GetString())
            VideoPor005()
            Return
        End If
        Using g As New Aparato("grabador/grabador.py", Dispositivos.PuertoLibre(), "admin", "clave12", "2")
            ' The id of the new recorder comes back in the "mensaje" property.
            Dim id = api.Pedir("POST", "/api/video/grabadores", "{""Nombre"":""Mostrador"",""Host"":""127.0.0.1"",""PuertoHttp"":" & g.Puerto & ",""Usuario"":""admin"",""Clave"":""clave12""}").GetProperty("mensaje").GetString()
            Assert.StartsWith("Conectado: DS-7608NI-Q2", api.Pedir("POST", "/api/video/grabadores/" & id & "/probar").GetProperty("mensaje").GetString())
            Assert.Equal(2, api.Pedir("GET", "/api/video/grabadores/" & id & "/canales").GetArrayLength())
            ' foto_ticket is set on the till, so its sales take photos.
            Dim caja = api.Escalar("INSERT INTO cat_cajas (sucursal_id, codigo, foto_ticket, cobra, activo) VALUES (1, 'VID', true, true, true) RETURNING id")
            Assert.True(api.Pedir("POST", "/api/video/cajas/" & caja & "/camaras/alternar?grabadorId=" & id & "&canal=2&nombre=Cajon").GetProperty("exito").GetBoolean())
            ' A sale on a shift of that till takes the photos of its cameras.
            Dim cajero = api.Escalar("SELECT id FROM sis_usuarios WHERE usuario = 'caja'")
            Dim turno = api.Escalar("INSERT INTO ven_caja_sesiones (caja_id, usuario_apertura_id, fecha_apertura, fondo_inicial, estatus) VALUES (" & caja & ", " & cajero & ", now(), 0, 'ABIERTA') RETURNING id")
            Dim art = api.Pedir("POST", "/api/articulos/guardar", "{""id"":0,""empresaId"":1,""codigo"":""VID1"",""descripcion"":""Cuaderno"",""precio1"":116,""activo"":true}").GetProperty("id").GetInt32()
            ' Stock entry of 5 units at cost 50, so the sale of one unit has stock to draw from.
            api.Pedir("POST", "/api/inventario/movimiento", "{""TipoDocumentoCodigo"":""IE0201"",""SucursalId"":1,""AlmacenId"":1,""UsuarioId"":1,""Lineas"":[{""ArticuloId"":" & art & ",""Cantidad"":5,""CostoUnitario"":50}]}")
            ' A new IntentoId for each run, so the sale is never treated as a repeat of an earlier
            ' attempt.
            Dim venta = api.Pedir("POST", "/api/documentos/venta", "{""TipoDocumentoCodigo"":""VS0201"",""SucursalId"":1,""AlmacenId"":1,""UsuarioId"":" & cajero & ",""CajaSesionId"":" & turno & ",""MonedaId"":1," &
                """Lineas"":[{""ArticuloId"":" & art & ",""AlmacenId"":1,""Cantidad"":1,""PrecioUnitario"":116}],""Pagos"":[{""FormaPagoId"":1,""Importe"":116}],""IntentoId"":""" & Guid.NewGuid().ToString() & """}").GetProperty("documentoId").GetInt64()
            Dim fotos As JsonElement
            ' Photos are taken after the sale returns. The loop polls up to 100 × 200 ms, about 20
            ' seconds.
            For i = 1 To 100
                fotos = api.Pedir("GET", "/api/video/documentos/" & venta & "/fotos")
                If fotos.GetArrayLength() > 0 Then Exit For
                Threading.Thread.Sleep(200)
            Next
            ' Single() fails both when the wait ran out with no photo and when more than one was
            ' taken. Only channel 2 was added to the till.
            Dim foto = fotos.EnumerateArray().Single()
            Assert.Equal("OK", foto.GetProperty("estado").GetString())
            Dim jpg = api.Bytes("/api/video/fotos/" & foto.GetProperty("id").GetInt64())
            Assert.Equal({&HFF, &HD8}, jpg.Take(2).Select(Function(b) CInt(b)).ToArray())
        End Using
    End Sub

    ''' <summary>Behind the licence the recorder job runs through 005, as the server's code calls it.</summary>
    Private Sub VideoPor005()
        ' This path uses the in-process database from Preparar, not the server's database.
        If Not Dispositivos.Preparar() Then Return
        Using g As New Aparato("grabador/grabador.py", Dispositivos.PuertoLibre(), "admin", "clave12", "2")
            Dim id = VideoPos.GuardarGrabador(New VideoPos.GrabadorDTO With {.Nombre = "Mostrador", .Host = "127.0.0.1", .PuertoHttp = g.Puerto, .Usuario = "admin", .Clave = "clave12"}, Dispositivos.UsuarioId)
            Assert.StartsWith("Conectado: DS-7608NI-Q2", VideoPos.ProbarGrabador(id))
            Assert.Equal({1, 2}, VideoPos.CanalesDeGrabador(id).Select(Function(c) c.Canal).ToArray())
            ' Dispositivos.CajaId is the till Preparar created with foto_ticket set.
            Assert.True(VideoPos.AlternarCamara(Dispositivos.CajaId, id, 2, "Cajon"))
            Dim venta As Long
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                venta = Dispositivos.Venta(cn)
            End Using
            ' In-process, taking the photos returns at once with the number taken: one for the
            ' single camera.
            Assert.Equal(1, VideoPos.TomarFotosDelTicket(venta, Dispositivos.CajaId))
            Dim foto = VideoPos.FotosDeDocumento(venta).Single()
            Assert.Equal("OK", foto.Estado)
            Dim jpg = VideoPos.JpgDeFoto(foto.Id)
            Assert.Equal({&HFF, &HD8}, jpg.Take(2).Select(Function(b) CInt(b)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Terminal_UnCobroSeApruebaYOtroSinFondosSeRechaza()
        If Not api.Listo Then Return
        Using t As New Aparato("terminal-clip/terminal.py", api.PuertoClip, "500")
            ' One statement creates a till and a bank repository, then the terminal that links the
            ' two, and returns the terminal's id.
            Dim terminal = api.Escalar("WITH c AS (INSERT INTO cat_cajas (sucursal_id) VALUES (1) RETURNING id), r AS (INSERT INTO tes_repositorios_financieros (nombre, tipo, activo) VALUES ('Banco', 'BANCO', true) RETURNING id)" &
                " INSERT INTO cat_terminales_bancarias (caja_id, repositorio_id, activo) SELECT c.id, r.id, true FROM c, r RETURNING id")
            api.Pedir("POST", "/api/terminal/configurar", "{""TerminalId"":" & terminal & ",""Proveedor"":""CLIP"",""SerialPos"":""P8-0001""}")
            api.Pedir("POST", "/api/terminal/credenciales", "{""Proveedor"":""CLIP"",""Token"":""dXN1YXJpbzpjbGF2ZQ=="",""Activo"":true}")
            ' Each charge is posted, and then read back by the id it returned.
            Dim cobrar = Function(importe As Integer)
                             Dim id = api.Pedir("POST", "/api/terminal/cobrar", "{""TerminalId"":" & terminal & ",""Importe"":" & importe & ",""Referencia"":""Venta""}").GetProperty("id").GetInt64()
                             Return api.Pedir("GET", "/api/terminal/cobro/" & id)
                         End Function
            Dim aprobado = cobrar(300)
            Assert.Equal("COMPLETADO", aprobado.GetProperty("estado").GetString())
            Assert.Matches("^\d{6}$", aprobado.GetProperty("autorizacion").GetString())
            Dim rechazado = cobrar(300)
            Assert.Equal("CANCELADO", rechazado.GetProperty("estado").GetString())
            Assert.Equal("Fondos insuficientes", rechazado.GetProperty("mensaje").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub Soporte_LaPantallaDelEquipoConectaPorElPuente()
        If Not api.Listo Then Return
        ' Port 0 tells Aparato not to wait on a port. It reads the display number that Xvfb writes
        ' to standard output instead.
        Using x As New Aparato("Xvfb", 0, "-displayfd", "1", "-screen", "0", "640x480x24")
            Dim puerto = Dispositivos.PuertoLibre()
            ' x11vnc serves that display on a free port, on localhost only, with a password and
            ' without exiting after a viewer disconnects.
            Using vnc As New Aparato("x11vnc", puerto, "-display", ":" & x.Pantalla, "-rfbport", CStr(puerto), "-passwd", "soporte1", "-localhost", "-forever", "-quiet")
                api.Pedir("POST", "/api/soporte/config", "{""Activo"":true,""ModoInicial"":""VER""}")
                Dim equipo = api.Pedir("POST", "/api/soporte/equipos/guardar", "{""Nombre"":""Caja 1"",""Host"":""127.0.0.1"",""Puerto"":" & puerto & ",""Clave"":""soporte1""}").GetProperty("id").GetInt32()
                ' The boleto from this call authorizes the WebSocket connection to the screen
                ' bridge.
                Dim boleto = api.Pedir("POST", "/api/soporte/boleto", "{""EquipoId"":" & equipo & "}").GetProperty("boleto").GetString()
                ' The viewer's side of RFB 3.8 through the WebSocket; the bridge answers the VNC's key itself.
                Using ws As New WebSockets.ClientWebSocket()
                    ws.ConnectAsync(New Uri(api.Url.Replace("http", "ws") & "/api/soporte/pantalla?boleto=" & boleto), Nothing).Wait()
                    Dim recibido As New List(Of Byte)
                    ' RFB bytes do not line up with WebSocket messages. This reads messages into a
                    ' buffer until n bytes are there, returns the first n and keeps the rest for
                    ' the next read. A Close message fails the test with the close description.
                    Dim leer = Function(n As Integer)
                                   While recibido.Count < n
                                       Dim b(65535) As Byte
                                       Dim r = ws.ReceiveAsync(New ArraySegment(Of Byte)(b), Nothing).Result
                                       Assert.True(r.MessageType <> WebSockets.WebSocketMessageType.Close, ws.CloseStatusDescription)
                                       recibido.AddRange(b.Take(r.Count))
                                   End While
                                   Dim res = recibido.Take(n).ToArray()
                                   recibido.RemoveRange(0, n)
                                   Return res
                               End Function
                    Dim enviar = Sub(b As Byte()) ws.SendAsync(New ArraySegment(Of Byte)(b), WebSockets.WebSocketMessageType.Binary, True, Nothing).Wait()
                    ' RFB opens with a 12-byte version string in each direction, and the client
                    ' echoes the same version.
                    Assert.Equal("RFB 003.008" & vbLf, Text.Encoding.ASCII.GetString(leer(12)))
                    enviar(Text.Encoding.ASCII.GetBytes("RFB 003.008" & vbLf))
                    ' One security type is offered, type 1, which needs no password from the
                    ' viewer, because the bridge answers the VNC password itself.
                    Assert.Equal(New Byte() {1, 1}, leer(2))
                    enviar({1})
                    ' Four zero bytes: the security result reports success.
                    Assert.Equal(New Byte() {0, 0, 0, 0}, leer(4))
                    enviar({1}) ' ClientInit: the desktop's size comes back
                    Dim init = leer(4)
                    ' The ServerInit starts with width and height as big-endian 16-bit values. For
                    ' 640 the bytes are 2 and 128, since 2 × 256 + 128 = 640.
                    Assert.Equal(640, init(0) * 256 + init(1))
                    Assert.Equal(480, init(2) * 256 + init(3))
                End Using
            End Using
        End Using
    End Sub

End Class

''' <summary>A stand-in from stubs/ (or a program) listening on <paramref name="puerto"/>, stopped on Dispose.</summary>
Friend Class Aparato
    Implements IDisposable
    Public ReadOnly Puerto As Integer
    Public ReadOnly Pantalla As String
    Private ReadOnly proceso As Process

    Public Sub New(programa As String, puerto As Integer, ParamArray args As String())
        Me.Puerto = puerto
        ' Scripts ending in .py run under python3, with the script path under stubs/ and the port
        ' as their first two arguments. Other programs get only the extra arguments.
        Dim psi = New ProcessStartInfo(If(programa.EndsWith(".py"), "python3", programa)) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        If programa.EndsWith(".py") Then
            psi.ArgumentList.Add(Path.Combine(Dispositivos.Raiz(), "stubs", programa))
            psi.ArgumentList.Add(CStr(puerto))
        End If
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        proceso = Process.Start(psi)
        ' Standard error is drained in the background, so a full pipe cannot stall the process.
        proceso.BeginErrorReadLine()
        If puerto = 0 Then
            ' Only with port 0: the first line of standard output is the display number, read
            ' before the background reading starts.
            Pantalla = proceso.StandardOutput.ReadLine() ' Xvfb -displayfd 1
            Return
        End If
        proceso.BeginOutputReadLine()
        ' Returns once the port accepts a connection. Throws a SocketException if 15 seconds pass
        ' or the process exits first.
        Dispositivos.Esperar(puerto, proceso)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Kill, then wait up to 5 seconds. An exception from a process that has already ended
            ' is ignored.
            proceso.Kill()
            proceso.WaitForExit(5000)
        Catch
        End Try
    End Sub
End Class

''' <summary>The server (Servidor/ beside the tests) on its own database and a free port, logged in as
''' the factory admin; TELTAREL_CLIP_HOST points it at the card terminal stand-in's port.</summary>
Public Class ServidorDePrueba
    Implements IDisposable
    ''' <summary>
    ''' Stays False when TELTAREL_TEST_PG is unset, because the constructor returns before starting
    ''' anything.
    ''' </summary>
    Public ReadOnly Listo As Boolean
    Public ReadOnly Url As String
    ''' <summary>
    ''' Chosen before the server starts, because its value goes into the server's environment.
    ''' </summary>
    Public ReadOnly PuertoClip As Integer = Dispositivos.PuertoLibre()
    Private proceso As Process
    Private ReadOnly cadena As String
    ''' <summary>
    ''' Shared by every call. The bearer token is added to its default headers after login.
    ''' </summary>
    Private ReadOnly http As New HttpClient()

    Public Sub New()
        Me.New("teltarel_servidor_dispositivos", New Dictionary(Of String, String))
    End Sub

    ''' <summary>A server of its own on database <paramref name="base"/>, with <paramref name="entorno"/> added to its
    ''' environment and <paramref name="ajustes"/> applied to its settings; <paramref name="copia"/> runs it from a copy
    ''' of Servidor/, for a second server at the same time (Kestrel follows its settings file when it changes).</summary>
    Friend Sub New(base As String, entorno As Dictionary(Of String, String), Optional ajustes As Action(Of Nodes.JsonNode) = Nothing, Optional copia As Boolean = False)
        Dim pg = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        ' Early return: there is no process and no login, and Dispose copes with the null process.
        If String.IsNullOrWhiteSpace(pg) Then Return
        Dim b As New NpgsqlConnectionStringBuilder(pg) With {.Database = base}
        cadena = b.ConnectionString
        Using cn As New NpgsqlConnection(pg)
            cn.Open()
            ' Drops any database of this name left by an earlier run, before the server starts on
            ' it.
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & b.Database & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim carpeta = Path.Combine(AppContext.BaseDirectory, "Servidor")
        ' A copy gives a second server its own settings file. Without it, both servers would
        ' rewrite and follow the same file.
        If copia Then
            Dim origen = carpeta
            carpeta = Dispositivos.CarpetaNueva()
            For Each f In Directory.GetFiles(origen, "*", SearchOption.AllDirectories)
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(carpeta, Path.GetRelativePath(origen, f))))
                File.Copy(f, Path.Combine(carpeta, Path.GetRelativePath(origen, f)))
            Next
        End If
        Dim puerto = Dispositivos.PuertoLibre()
        Url = "http://127.0.0.1:" & puerto
        ' The settings file in the chosen folder is rewritten in place: database connection,
        ' Kestrel URL and the optional adjustments. The Bascula section is removed, so the scale
        ' starts unconfigured.
        Dim config = Nodes.JsonNode.Parse(File.ReadAllText(Path.Combine(carpeta, "appsettings.Production.json")))
        config("Conexion") = New Nodes.JsonObject From {{"Host", b.Host}, {"Puerto", CStr(b.Port)}, {"Usuario", b.Username}, {"Password", b.Password}, {"BaseDatos", b.Database}}
        config("Kestrel")("Endpoints")("Http")("Url") = Url
        config.AsObject().Remove("Bascula")
        ajustes?.Invoke(config)
        File.WriteAllText(Path.Combine(carpeta, "appsettings.Production.json"), config.ToJsonString())
        Dim psi As New ProcessStartInfo("dotnet", "TELTAREL.Server.dll") With {.WorkingDirectory = carpeta, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.Environment("TELTAREL_CLIP_HOST") = "http://127.0.0.1:" & PuertoClip
        psi.Environment("TELTAREL_PUERTO_HTTPS") = CStr(Dispositivos.PuertoLibre())
        For Each v In entorno
            psi.Environment(v.Key) = v.Value
        Next
        ' A second try when another server took port 80 (which it also opens when free) first.
        Dim salida As New Text.StringBuilder()
        ' Up to three starts. The SocketException is caught only when the process has already
        ' exited. A server still running when the 180-second wait runs out lets the exception
        ' escape at once.
        For intento = 1 To 3
            proceso = Process.Start(psi)
            Dim anotar As DataReceivedEventHandler = Sub(o, e)
                                                         ' Both streams call this handler on background
                                                         ' threads, so appending to the builder is done under
                                                         ' a lock.
                                                         SyncLock salida
                                                             salida.AppendLine(e.Data)
                                                         End SyncLock
                                                     End Sub
            AddHandler proceso.OutputDataReceived, anotar
            AddHandler proceso.ErrorDataReceived, anotar
            proceso.BeginOutputReadLine()
            proceso.BeginErrorReadLine()
            Try
                Dispositivos.Esperar(puerto, proceso, 180)
                Exit For
            Catch ex As SocketException When proceso.HasExited
                ' After the third failed start, the exception carries the last 4000 characters of
                ' the server's output.
                If intento = 3 Then Throw New InvalidOperationException("El servidor termino al arrancar:" & vbLf & Right(salida.ToString(), 4000))
            End Try
        Next
        ' Logs in as the admin user. Every later request carries this token.
        Dim token = Pedir("POST", "/api/sesion/login", "{""Usuario"":""admin"",""Password"":""TeltaRel2026""}").GetProperty("token").GetString()
        http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)
        ' Set only once the server answers and the login has worked.
        Listo = True
    End Sub

    ''' <summary>Calls the API and returns the JSON answer, which must come with <paramref name="esperado"/>.</summary>
    Public Function Pedir(metodo As String, ruta As String, Optional cuerpo As String = Nothing, Optional esperado As HttpStatusCode = HttpStatusCode.OK) As Text.Json.JsonElement
        Using req As New HttpRequestMessage(New HttpMethod(metodo), Url & ruta)
            If cuerpo IsNot Nothing Then req.Content = New StringContent(cuerpo, Text.Encoding.UTF8, "application/json")
            Using r = http.Send(req)
                Dim texto = r.Content.ReadAsStringAsync().Result
                ' A status other than the expected one fails the test, with the method, route,
                ' code and body in the message.
                Assert.True(r.StatusCode = esperado, metodo & " " & ruta & ": " & CInt(r.StatusCode) & " " & texto)
                ' An empty body is read as {}. Clone gives an element that does not depend on the
                ' JsonDocument it was parsed from.
                Return Text.Json.JsonDocument.Parse(If(texto = "", "{}", texto)).RootElement.Clone()
            End Using
        End Using
    End Function

    Public Function Bytes(ruta As String) As Byte()
        Using r = http.GetAsync(Url & ruta).Result
            Assert.Equal(HttpStatusCode.OK, r.StatusCode)
            Return r.Content.ReadAsByteArrayAsync().Result
        End Using
    End Function

    ''' <summary>
    ''' Opens a connection straight to the server's database, bypassing the API, for inserting and
    ''' reading test rows.
    ''' </summary>
    Public Function Con(Of T)(hacer As Func(Of NpgsqlConnection, T)) As T
        Using cn As New NpgsqlConnection(cadena)
            cn.Open()
            Return hacer(cn)
        End Using
    End Function

    Public Function Escalar(sql As String) As Long
        ' An empty result converts to 0.
        Return Con(Function(cn) Convert.ToInt64(Dispositivos.Escalar(cn, sql)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The null checks cover a fixture whose constructor returned before starting the
            ' process.
            proceso?.Kill()
            proceso?.WaitForExit(10000)
        Catch
        End Try
    End Sub
End Class

Friend Module Dispositivos
    ''' <summary>
    ''' Set once by the first successful Preparar, then shared by every test that calls it.
    ''' </summary>
    Friend UsuarioId, CajaId As Integer
    Private listo As Boolean
    ''' <summary>
    ''' A database of its own, apart from the server fixture's and from BaseDePrueba's.
    ''' </summary>
    Private ReadOnly nombre As String = "teltarel_dispositivos_test"

    Friend Function Raiz(<Runtime.CompilerServices.CallerFilePath> Optional fuente As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(fuente), "..", ".."))
    End Function

    Friend Function PuertoLibre() As Integer
        ' Port 0 makes the system pick a free port. The listener is stopped again at once, so the
        ' caller can bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>Waits until something listens on the port (while the process lives).</summary>
    Friend Sub Esperar(puerto As Integer, proceso As Process, Optional segundos As Integer = 15)
        Dim limite = Date.Now.AddSeconds(segundos)
        Do
            Try
                ' A successful connection means something is listening. The connection is closed
                ' right away.
                Using c As New TcpClient("127.0.0.1", puerto)
                    Return
                End Using
            Catch ex As SocketException When Date.Now < limite AndAlso Not proceso.HasExited
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Friend Function CarpetaNueva() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "teltarel-impresora-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>The jobs the printer stand-in kept, once it holds <paramref name="cuantos"/>.</summary>
    Friend Function Trabajos(carpeta As String, cuantos As Integer, Optional segundos As Integer = 5) As List(Of Byte())
        Dim limite = Date.Now.AddSeconds(segundos)
        ' Polls every 50 ms until enough files are there or time runs out. It then returns
        ' whatever is present, sorted by file name, which may be fewer than asked for.
        While Directory.GetFiles(carpeta, "*.bin").Length < cuantos AndAlso Date.Now < limite
            Threading.Thread.Sleep(50)
        End While
        Return Directory.GetFiles(carpeta, "*.bin").OrderBy(Function(f) f).Select(Function(f) File.ReadAllBytes(f)).ToList()
    End Function

    ''' <summary>False without TELTAREL_TEST_PG. Points Conexion at this database on every call.</summary>
    Friend Function Preparar() As Boolean
        Dim pg = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        If String.IsNullOrWhiteSpace(pg) Then Return False
        Dim b As New NpgsqlConnectionStringBuilder(pg) With {.Database = nombre}
        ' Conexion is reset on every call, not only on the first, so each caller works against
        ' this database.
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = b.Database : Conexion.EsquemaEmpresa = "emp01"
        Conexion.ConfigurarComoServidor()
        ' The database is built only once per process. Later calls only set Conexion again.
        If listo Then Return True
        Using cn As New NpgsqlConnection(pg)
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & nombre & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' After the drop, SistemaBootstrap.AsegurarBase builds the database again through the
        ' freshly set Conexion.
        SistemaBootstrap.AsegurarBase()
        AdminSistemaPos.AplicarModulosLicenciados()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' One cashier and one till with foto_ticket set, shared by the tests that use
            ' Preparar.
            UsuarioId = CInt(Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Cajero', 'cajero', true) RETURNING id"))
            CajaId = CInt(Escalar(cn, "INSERT INTO cat_cajas (sucursal_id, foto_ticket) VALUES (1, true) RETURNING id"))
        End Using
        listo = True
        Return True
    End Function

    ''' <summary>A paid sale (VS0201) of one notebook, 100 plus 16% VAT.</summary>
    Friend Function Venta(cn As NpgsqlConnection) As Long
        Dim articulo = Escalar(cn, "INSERT INTO cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'C" & Guid.NewGuid().ToString("N").Substring(0, 8) & "', 'Cuaderno', true) RETURNING id")
        ' The paid sale is written straight to the tables, with the next folio in the table and
        ' totals 100 + 16 = 116, bypassing the sale logic.
        Dim id = CLng(Escalar(cn, "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, usuario_id, moneda_id, tipo_cambio, fecha, subtotal, descuento_total, impuesto_total, total, saldo, estatus) " &
            "SELECT id, 1, (SELECT COALESCE(MAX(folio),0)+1 FROM ven_documentos), 1, 1, 1, now(), 100, 0, 16, 116, 0, 'LIQUIDADO' FROM ven_tipos_documento WHERE codigo='VS0201' RETURNING id"))
        ' The single detail line repeats the same amounts, so the document and its line agree.
        Escalar(cn, "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, cantidad, precio_unitario, importe_neto, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, total_linea) VALUES (" &
            id & ", 1, " & articulo & ", 'C1', 'Cuaderno', 1, 100, 100, 0, 1, 16, 0.16, 116) RETURNING id")
        Return id
    End Function

    Friend Function Escalar(cn As NpgsqlConnection, sql As String) As Object
        Using cmd As New NpgsqlCommand(sql, cn)
            ' Returns the raw scalar. Each caller converts it.
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
