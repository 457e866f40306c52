Imports System.Reflection
Imports System.Windows.Forms

' 002: the factory admin logs in on the login screen against the built server; the terminal's
' contingency starts and remembers him, so the serverless login (ContingenciaCliente.LoginLocal)
' knows him and refuses a wrong password.
Public Class ClienteInicioTests
    Implements IClassFixture(Of ServidorDelCliente), IDisposable

    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    ' The other client tests run in this process: the contingency goes back off after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        TELTAREL.Offline.ModoOffline.Habilitada = False
    End Sub

    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(GetType(TELTAREL.LoginForm).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    <Fact>
    Public Sub Entrada_ElAdminEntraYLaTerminalLoRecuerdaParaEntrarSinServidor()
        Using forma As New TELTAREL.LoginForm()
            forma.Show()
            Application.DoEvents()
            Campo(Of TextBox)(forma, "txtUsuario").Text = "admin"
            Campo(Of TextBox)(forma, "txtClave").Text = "TeltaRel2026"
            Campo(Of Button)(forma, "btnEntrar").PerformClick()
            Assert.True(TELTAREL.ClienteApi.ConSesion)
            Assert.Equal("admin", TELTAREL.ConfigCliente.LeerUltimoAcceso().Usuario)
        End Using
        ' A user the terminal never saw gets "no ha entrado antes"; the admin is known, so a wrong
        ' password is checked against his remembered verifier.
        Dim mensaje As String = Nothing
        Assert.Null(TELTAREL.Offline.ContingenciaCliente.LoginLocal(servidor.Url, "", "admin", "otra", mensaje))
        Assert.Equal("Usuario o contrasena incorrectos.", mensaje)
    End Sub

    ' The till prepared for working without the server (package and key from the server) opens a
    ' turn offline; delivered later, the server checks the terminal's signature first and only then
    ' turns the opening down for the admin's profile (no cashier profile), which proves the canon held.
    <Fact>
    Public Sub Contingencia_LaAperturaSinServidorLlegaFirmadaAlServidor()
        TELTAREL.ClienteApi.PostearJson(Of Object, Object)("/api/caja/1/casilla?nombre=vende_sin_servidor&valor=true", Nothing)
        TELTAREL.Offline.ContingenciaCliente.Iniciar(servidor.Url, "", TELTAREL.ConfigCliente.TerminalId())
        TELTAREL.Offline.ContingenciaCliente.Preparar(1)
        Dim limite = Date.Now.AddSeconds(60)
        While Not TELTAREL.Offline.ModoOffline.Habilitada AndAlso Date.Now < limite
            Threading.Thread.Sleep(200)
        End While
        Assert.True(TELTAREL.Offline.ModoOffline.Habilitada)
        Dim r = TELTAREL.Offline.ContingenciaCliente.RespuestaPostLocal(servidor.Url & "/api/caja/abrir",
            "{""SucursalId"":1,""UsuarioId"":1,""FondoInicial"":150,""CajaId"":1}", Guid.NewGuid().ToString())
        Assert.Equal(200, CInt(r.StatusCode))
        Assert.Contains("""documentoId"":-", r.Content.ReadAsStringAsync().Result)
        TELTAREL.Offline.ContingenciaCliente.Entregar()
        Dim rechazada = Assert.Single(TELTAREL.Offline.ContingenciaCliente.ListarRechazadas())
        Assert.Equal("ABRIR", rechazada.Tipo)
        Assert.StartsWith("Solo un empleado con perfil de caja", rechazada.Motivo)
    End Sub
End Class
