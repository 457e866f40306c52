' Runs the clock agent executable under mono as a child process and checks its single JSON reply
' for each action. Pedir writes the clock data below to a fresh temp file, hands its path to the
' agent through TELTAREL_RELOJ_ZKTECO, sends one serialized SolicitudRelojDTO on stdin and parses
' stdout as a RespuestaRelojDTO. Every test goes through Pedir with the same request fields,
' changing only the action and sometimes the IP. So each test sees the same clock: its users, its
' punches, its serial and its time offset.
Imports System.Text.Json
Imports TELTAREL

' Runs the clock agent as the server does (one JSON request on stdin) against the ZKTeco stand-in.
Public Class RelojAgenteTests
    ''' <summary>
    ''' One clock with a time offset of -3600 seconds. User 1 is active and is the only one with a
    ''' photo, user 2 is inactive, and user X9 has a number that is not numeric. One punch falls
    ''' before the request's Corte date and one falls after it.
    ''' </summary>
    Private Const Reloj As String = "{""Relojes"":[{""Ip"":""127.0.0.1"",""Puerto"":4370,""Serial"":""SIM123"",""DesfaseSegundos"":-3600," &
        """Usuarios"":[{""Numero"":""1"",""Nombre"":""Ana"",""Activo"":true,""Foto"":""/9j/4A==""},{""Numero"":""2"",""Nombre"":""Beto"",""Activo"":false},{""Numero"":""X9"",""Nombre"":""Otro""}]," &
        """Checadas"":[{""Numero"":""1"",""FechaHora"":""2026-12-01T08:00:00"",""TipoMarca"":0},{""Numero"":""2"",""FechaHora"":""2026-12-10T09:05:00"",""TipoMarca"":1}]}]}"

    Private Shared Function Pedir(accion As String, Optional ip As String = "127.0.0.1") As RespuestaRelojDTO
        ' A new GUID name on each call keeps calls from sharing or overwriting each other's clock
        ' file.
        Dim archivo = Path.Combine(Path.GetTempPath(), "reloj_" & Guid.NewGuid().ToString("N") & ".json")
        File.WriteAllText(archivo, Reloj)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TELTAREL.RelojAgente.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("TELTAREL_RELOJ_ZKTECO") = archivo
        Dim solicitud As New SolicitudRelojDTO With {.Accion = accion, .RelojId = 7, .Ip = ip,
            .Corte = New Date(2026, 12, 5), .NumerosSinFoto = New List(Of String) From {"1", "2"}}
        Using p = Process.Start(psi)
            p.StandardInput.Write(JsonSerializer.Serialize(solicitud))
            ' Closing stdin gives the agent end-of-input after the one request.
            p.StandardInput.Close()
            ' Stdout is read to the end before WaitForExit, so a full output pipe cannot stall the
            ' child while the test waits for it to exit.
            Dim salida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Failures are reported inside the reply (Ok and Error), not through the exit code, so
            ' even the failing actions in the last test must exit with 0.
            Assert.Equal(0, p.ExitCode)
            File.Delete(archivo)
            Return JsonSerializer.Deserialize(Of RespuestaRelojDTO)(salida)
        End Using
    End Function

    <Fact>
    Public Sub SincronizarTraeChecadasDesdeElCortePadronYFotos()
        Dim r = Pedir("sincronizar")
        Assert.True(r.Ok, r.Error)
        ' Corte lies between the two punches, so only the later one (employee 2, TipoMarca 1)
        ' comes back, stamped with the request's RelojId 7.
        Dim c = Assert.Single(r.Checadas)
        Assert.Equal("2", c.NumeroChecada) : Assert.Equal(7, c.RelojId) : Assert.Equal(1, c.TipoMarca)
        Assert.Equal(New Date(2026, 12, 10, 9, 5, 0), c.FechaHora)
        ' Two of the three users come back because X9 is skipped.
        Assert.Equal(2, r.Empleados.Count)
        ' NumerosSinFoto asks for users 1 and 2, but only user 1 has a photo on the clock. So one
        ' photo comes back, with its base64 decoded to bytes.
        Dim f = Assert.Single(r.Fotos)
        Assert.Equal("1", f.NumeroChecada) : Assert.Equal(Convert.FromBase64String("/9j/4A=="), f.Datos)
        Assert.True(r.HoraReloj.HasValue)
    End Sub

    <Fact>
    Public Sub PadronSaltaNumerosNoNumericos()
        Dim r = Pedir("padron")
        Assert.True(r.Ok, r.Error)
        ' Numbers come back as integers in the clock's order, with X9 dropped and Beto second.
        Assert.Equal({1, 2}, r.Empleados.Select(Function(e) e.NumeroChecada).ToArray())
        Assert.False(r.Empleados(1).Activo)
    End Sub

    <Fact>
    Public Sub HoraDaLaDelReloj()
        Dim r = Pedir("hora")
        Assert.True(r.Ok, r.Error)
        ' With the offset of -3600 seconds, the clock reads one hour behind the computer. Five
        ' seconds of slack covers process start-up.
        Assert.InRange((Date.Now.AddHours(-1) - r.HoraReloj.Value).TotalSeconds, -5, 5)
    End Sub

    <Fact>
    Public Sub SerialDelReloj()
        Assert.Equal("SIM123", Pedir("serial").Serial)
    End Sub

    <Fact>
    Public Sub AjustarHoraPoneLaDeLaComputadora()
        Dim r = Pedir("ajustar-hora")
        Assert.True(r.Ok AndAlso r.HoraAjustada, r.Error)
        ' After the adjustment the reported clock time matches the computer's, with no hour of
        ' offset left.
        Assert.InRange((Date.Now - r.HoraReloj.Value).TotalSeconds, -5, 5)
    End Sub

    <Fact>
    Public Sub RelojQueNoContestaYAccionDesconocidaDanOkFalse()
        ' No clock in the data file has this IP, so the agent reports that it could not connect.
        Dim r = Pedir("hora", "127.0.0.2")
        Assert.False(r.Ok) : Assert.False(r.Conecto) : Assert.Contains("no contesta", r.Error)
        r = Pedir("borrar")
        Assert.False(r.Ok) : Assert.Equal("Accion desconocida: borrar", r.Error)
    End Sub
End Class
