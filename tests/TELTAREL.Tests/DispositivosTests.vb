Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>The devices through 005's code against their stand-ins in stubs/ (python3; the recorder
''' needs ffmpeg, remote support Xvfb and x11vnc), on a database the server's bootstrap makes.</summary>
<Collection("BaseDeDatos")>
Public Class DispositivosTests

    <Fact>
    Public Sub Bascula_SeLeeElPesoDelPuente()
        Dim plato = Path.GetTempFileName()
        File.WriteAllText(plato, "2.345")
        Using b As New Aparato("bascula/bascula.py", plato)
            Try
                BasculaPos.Conectar("127.0.0.1:" & b.Puerto, 9600, BasculaPos.ProtocoloBascula.Torrey)
                Dim l = BasculaPos.LeerPesoSincrono(2000)
                Assert.Equal(2.345D, l.Peso)
                Assert.True(l.Estable)
            Finally
                BasculaPos.Desconectar()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Bascula_PuenteQueNoContestaDaElMensajeDelCodigo()
        ' A bridge whose queue is full never completes the connection, as one without power.
        Dim lleno As New TcpListener(IPAddress.Loopback, 0)
        lleno.Start(0)
        Dim puerto = CType(lleno.LocalEndpoint, IPEndPoint).Port
        Dim colgados As New List(Of TcpClient)
        Try
            For i = 1 To 3
                Dim c As New TcpClient()
                c.ConnectAsync("127.0.0.1", puerto).Wait(300)
                colgados.Add(c)
            Next
            Dim ex = Assert.Throws(Of TimeoutException)(Sub() BasculaPos.Conectar("127.0.0.1:" & puerto, 9600, BasculaPos.ProtocoloBascula.Torrey))
            Assert.Equal("El puente de la bascula en 127.0.0.1:" & puerto & " no contesto en 3 segundos.", ex.Message)
            Assert.False(BasculaPos.Conectado)
        Finally
            colgados.ForEach(Sub(c) c.Dispose())
            lleno.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Impresora_ElTicketDeUnaVentaLlegaALaImpresoraDeRed()
        If Not Dispositivos.Preparar() Then Return
        Dim venta = Dispositivos.Venta()
        Dim carpeta = Dispositivos.CarpetaNueva()
        Using imp As New Aparato("impresora-red/impresora.py", carpeta)
            For Each t In TicketServerPos.ConstruirTicketsDeVenta(venta)
                ImpresionTicketRedPos.Imprimir(t, "127.0.0.1:" & imp.Puerto)
            Next
            Dim trabajo = Text.Encoding.ASCII.GetString(Dispositivos.Trabajos(carpeta, 1)(0))
            Assert.Contains("Cuaderno", trabajo)
            Assert.Contains("116.00", trabajo)
            Assert.EndsWith(Text.Encoding.ASCII.GetString({29, 86, 66, 0}), trabajo) ' corte
        End Using
    End Sub

    <Fact>
    Public Sub Impresora_ElPulsoDelCajonLlegaALaImpresora()
        Dim carpeta = Dispositivos.CarpetaNueva()
        Using imp As New Aparato("impresora-red/impresora.py", carpeta)
            ImpresionTicketRedPos.AbrirCajon("127.0.0.1:" & imp.Puerto)
            Assert.Equal(New Byte() {27, 112, 0, 25, 250}, Dispositivos.Trabajos(carpeta, 1)(0))
        End Using
    End Sub

    <Fact>
    Public Sub Video_SeDaDeAltaUnGrabadorYSeTomaLaFotoDeUnDocumento()
        If Not Dispositivos.Preparar() Then Return
        Using g As New Aparato("grabador/grabador.py", "admin", "clave12", "2")
            Dim id = VideoPos.GuardarGrabador(New VideoPos.GrabadorDTO With {.Nombre = "Mostrador", .Host = "127.0.0.1", .PuertoHttp = g.Puerto, .Usuario = "admin", .Clave = "clave12"}, Dispositivos.UsuarioId)
            Assert.StartsWith("Conectado: DS-7608NI-Q2", VideoPos.ProbarGrabador(id))
            Assert.Equal({1, 2}, VideoPos.CanalesDeGrabador(id).Select(Function(c) c.Canal).ToArray())
            Assert.True(VideoPos.AlternarCamara(Dispositivos.CajaId, id, 2, "Cajon"))
            Dim venta = Dispositivos.Venta()
            Assert.Equal(1, VideoPos.TomarFotosDelTicket(venta, Dispositivos.CajaId))
            Dim foto = VideoPos.FotosDeDocumento(venta).Single()
            Assert.Equal("OK", foto.Estado)
            Dim jpg = VideoPos.JpgDeFoto(foto.Id)
            Assert.Equal({&HFF, &HD8}, jpg.Take(2).Select(Function(b) CInt(b)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Terminal_UnCobroSeApruebaYOtroSinFondosSeRechaza()
        If Not Dispositivos.Preparar() Then Return
        Using t As New Aparato("terminal-clip/terminal.py", "500")
            Environment.SetEnvironmentVariable("TELTAREL_CLIP_HOST", "http://127.0.0.1:" & t.Puerto)
            Dim terminal As Integer
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim repo = Dispositivos.Escalar(cn, "INSERT INTO tes_repositorios_financieros (nombre, tipo, activo) VALUES ('Banco terminal', 'BANCO', true) RETURNING id")
                terminal = CInt(Dispositivos.Escalar(cn, "INSERT INTO cat_terminales_bancarias (caja_id, repositorio_id, proveedor, serial_pos, activo) VALUES (" & Dispositivos.CajaId & ", " & repo & ", 'CLIP', 'P8-0001', true) RETURNING id"))
            End Using
            CobroTerminalPos.GuardarCredenciales("CLIP", "dXN1YXJpbzpjbGF2ZQ==", "", True)
            Dim cobrar = Function(importe As Decimal) CobroTerminalPos.Consultar(CobroTerminalPos.Cobrar(New CobroTerminalSolicitudDTO With {.TerminalId = terminal, .Importe = importe, .Referencia = "Venta", .UsuarioId = Dispositivos.UsuarioId}).Id)
            Dim aprobado = cobrar(300D)
            Assert.Equal("COMPLETADO", aprobado.Estado)
            Assert.Matches("^\d{6}$", aprobado.Autorizacion)
            Dim rechazado = cobrar(300D)
            Assert.Equal("CANCELADO", rechazado.Estado)
            Assert.Equal("Fondos insuficientes", rechazado.Mensaje)
        End Using
    End Sub

    <Fact>
    Public Sub Soporte_LaPantallaDelEquipoConectaConElBoleto()
        If Not Dispositivos.Preparar() Then Return
        Using x As New Aparato("Xvfb", "-displayfd", "1", "-screen", "0", "640x480x24")
            Dim puerto = Dispositivos.PuertoLibre()
            Using vnc As New Aparato("x11vnc", "-display", ":" & x.Pantalla, "-rfbport", CStr(puerto), "-passwd", "soporte1", "-localhost", "-forever", "-quiet")
                SoporteRemotoPos.GuardarConfig(New GuardarSoporteConfigDTO With {.Activo = True, .ModoInicial = "VER"})
                Dim equipo = SoporteRemotoPos.GuardarEquipo(New GuardarSoporteEquipoDTO With {.Nombre = "Caja 1", .Host = "127.0.0.1", .Puerto = puerto, .Clave = "soporte1"})
                Dim bo = SoporteRemotoPos.CanjearBoleto(SoporteRemotoPos.EmitirBoleto(New PedirBoletoSoporteDTO With {.EquipoId = equipo}).Boleto)
                ' RFB 3.8 with VNC authentication, as the bridge opens the screen.
                Using c As New TcpClient(bo.Host, bo.Puerto), s = c.GetStream()
                    Dim leer = Function(n As Integer)
                                   Dim b(n - 1) As Byte
                                   s.ReadExactly(b, 0, n)
                                   Return b
                               End Function
                    Assert.StartsWith("RFB 003.", Text.Encoding.ASCII.GetString(leer(12)))
                    s.Write(Text.Encoding.ASCII.GetBytes("RFB 003.008" & vbLf))
                    Assert.Contains(CByte(2), leer(leer(1)(0)))
                    s.WriteByte(2)
                    s.Write(SoporteRemotoPos.RespuestaRetoVnc(bo.Clave, leer(16)))
                    Assert.Equal(New Byte() {0, 0, 0, 0}, leer(4))
                    s.WriteByte(1)
                    Dim init = leer(4)
                    Assert.Equal(640, init(0) * 256 + init(1))
                    Assert.Equal(480, init(2) * 256 + init(3))
                End Using
            End Using
        End Using
    End Sub

End Class

''' <summary>A stand-in from stubs/ (or a program) on a free loopback port, stopped on Dispose.</summary>
Friend Class Aparato
    Implements IDisposable
    Public ReadOnly Puerto As Integer
    Public ReadOnly Pantalla As String
    Private ReadOnly proceso As Process

    Public Sub New(programa As String, ParamArray args As String())
        Dim psi As ProcessStartInfo
        If programa.EndsWith(".py") Then
            Puerto = Dispositivos.PuertoLibre()
            psi = New ProcessStartInfo("python3") With {.RedirectStandardOutput = True}
            psi.ArgumentList.Add(Path.Combine(Dispositivos.Raiz(), "stubs", programa))
            psi.ArgumentList.Add(CStr(Puerto))
        Else
            psi = New ProcessStartInfo(programa) With {.RedirectStandardOutput = True}
        End If
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        psi.RedirectStandardError = True
        proceso = Process.Start(psi)
        proceso.BeginErrorReadLine()
        If programa = "Xvfb" Then
            Pantalla = proceso.StandardOutput.ReadLine()
            Return
        End If
        proceso.BeginOutputReadLine()
        Dim escucha = If(Puerto > 0, Puerto, CInt(args(Array.IndexOf(args, "-rfbport") + 1)))
        Dim limite = Date.Now.AddSeconds(15)
        Do
            Try
                Using c As New TcpClient("127.0.0.1", escucha)
                    Return
                End Using
            Catch ex As SocketException When Date.Now < limite AndAlso Not proceso.HasExited
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            proceso.Kill()
            proceso.WaitForExit(5000)
        Catch
        End Try
    End Sub
End Class

Friend Module Dispositivos
    Friend UsuarioId, CajaId As Integer
    Private listo As Boolean
    Private ReadOnly nombre As String = "teltarel_dispositivos_test"

    Friend Function Raiz(<Runtime.CompilerServices.CallerFilePath> Optional fuente As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(fuente), "..", ".."))
    End Function

    Friend Function PuertoLibre() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Friend Function CarpetaNueva() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "teltarel-impresora-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>The jobs the printer stand-in kept, once it holds <paramref name="cuantos"/>.</summary>
    Friend Function Trabajos(carpeta As String, cuantos As Integer) As List(Of Byte())
        Dim limite = Date.Now.AddSeconds(5)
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
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = b.Database : Conexion.EsquemaEmpresa = "emp01"
        Conexion.ConfigurarComoServidor()
        If listo Then Return True
        Using cn As New NpgsqlConnection(pg)
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & nombre & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        SistemaBootstrap.AsegurarBase()
        AdminSistemaPos.AplicarModulosLicenciados()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            UsuarioId = CInt(Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Cajero', 'cajero', true) RETURNING id"))
            CajaId = CInt(Escalar(cn, "INSERT INTO cat_cajas (sucursal_id, foto_ticket) VALUES (1, true) RETURNING id"))
        End Using
        listo = True
        Return True
    End Function

    ''' <summary>A paid sale (VS0201) of one notebook, 100 plus 16% VAT.</summary>
    Friend Function Venta() As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim articulo = Escalar(cn, "INSERT INTO cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'C" & Guid.NewGuid().ToString("N").Substring(0, 8) & "', 'Cuaderno', true) RETURNING id")
            Dim id = CLng(Escalar(cn, "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, usuario_id, moneda_id, tipo_cambio, fecha, subtotal, descuento_total, impuesto_total, total, saldo, estatus) " &
                "SELECT id, 1, (SELECT COALESCE(MAX(folio),0)+1 FROM ven_documentos), " & UsuarioId & ", 1, 1, now(), 100, 0, 16, 116, 0, 'LIQUIDADO' FROM ven_tipos_documento WHERE codigo='VS0201' RETURNING id"))
            Escalar(cn, "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, cantidad, precio_unitario, importe_neto, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, total_linea) VALUES (" &
                id & ", 1, " & articulo & ", 'C1', 'Cuaderno', 1, 100, 100, 0, 1, 16, 0.16, 116) RETURNING id")
            Return id
        End Using
    End Function

    Friend Function Escalar(cn As NpgsqlConnection, sql As String) As Object
        Using cmd As New NpgsqlCommand(sql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
