Imports System.Net
Imports System.Windows.Forms

''' <summary>The panel's server started with the messaging stand-in (stubs/mensajeria, its built dll) on TELTAREL_GRAPH_URL.</summary>
Public Class ServidorConMensajeria
    Inherits ServidorDelPanel
    Implements IDisposable
    Public Shared ReadOnly UrlStub As String
    Private Shared ReadOnly stub As Process

    ' Before the server starts, so that it is started pointing at it.
    Shared Sub New()
        Dim raiz = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim psi As New ProcessStartInfo("dotnet", $"{Path.Combine(raiz, "stubs", "mensajeria", "bin", "Debug", "net10.0", "TELTAREL.Stubs.Mensajeria.dll")} {puerto}") With {.UseShellExecute = False}
        psi.EnvironmentVariables("Logging__LogLevel__Default") = "Warning"
        stub = Process.Start(psi)
        UrlStub = "http://127.0.0.1:" & puerto
        Environment.SetEnvironmentVariable("TELTAREL_GRAPH_URL", UrlStub)
        PanelContraServidor.Esperar(Function()
                                       Try
                                           Using c As New Sockets.TcpClient("127.0.0.1", puerto)
                                               Return True
                                           End Using
                                       Catch
                                           Return False
                                       End Try
                                   End Function, 30)
    End Sub

    Private Sub Terminar() Implements IDisposable.Dispose
        stub.Kill()
        MyBase.Dispose()
        Environment.SetEnvironmentVariable("TELTAREL_GRAPH_URL", Nothing)
    End Sub
End Class

' 002: the WhatsApp conversation: the number set in WhatsAppConfigForm, a customer's message received through
' the server's webhook (posted by the stand-in, signed with the App Secret) shown in WhatsAppConversacionesForm and
' answered there; the stand-in receives the answer.
Public Class ClienteWhatsAppTests
    Inherits ClienteContraServidor(Of ServidorConMensajeria)

    Public Sub New(s As ServidorConMensajeria)
        MyBase.New(s, enCaja:=True)
    End Sub

    <Fact>
    Public Sub Conversacion_SinPhoneIdNoSeHabilita_ElMensajeDelWebhookSeContestaYLlegaAlStandIn()
        Using f As New TELTAREL.WhatsAppConfigForm()
            f.Show()
            Application.DoEvents()
            PanelContraServidor.Campo(Of CheckBox)(f, "chkHabilitado").Checked = True
            PanelContraServidor.Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Para habilitar WhatsApp captura el phone number id de Meta.", PanelContraServidor.Campo(Of Label)(f, "lblEstado").Text)
            PanelContraServidor.Campo(Of TextBox)(f, "txtPhoneNumberId").Text = "1055"
            PanelContraServidor.Campo(Of TextBox)(f, "txtToken").Text = "token-de-meta"
            PanelContraServidor.Campo(Of TextBox)(f, "txtAppSecret").Text = "secreto-de-la-app"
            PanelContraServidor.Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Configuracion de WhatsApp guardada.", PanelContraServidor.Campo(Of Label)(f, "lblEstado").Text)
        End Using
        ' The server's next start makes the number's channel from the saved configuration: its base preparation, run as the panel runs it.
        Using p = Process.Start(New ProcessStartInfo("dotnet", "TELTAREL.Server.dll --preparar-base") With {.WorkingDirectory = servidor.Carpeta, .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim salida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, salida)
        End Using
        Using w As New WebClient()
            w.Headers(HttpRequestHeader.ContentType) = "application/json"
            w.UploadString(ServidorConMensajeria.UrlStub & "/stub/whatsapp/webhook",
                $"{{""url"":""http://127.0.0.1:{servidor.Puerto}/api/whatsapp/webhook"",""secreto"":""secreto-de-la-app"",""de"":""525587654321"",""texto"":""quiero hablar con alguien""}}")
        End Using

        Using dialogos As New Dialogos(), f As New TELTAREL.WhatsAppConversacionesForm()
            f.Show()
            Application.DoEvents()
            Dim grid = PanelContraServidor.Campo(Of DataGridView)(f, "gridConv")
            ' The bot already answered with its menu: the conversation waits for nobody, so the user shows them all.
            Assert.Equal(0, grid.Rows.Count)
            PanelContraServidor.Campo(Of CheckBox)(f, "chkPendientes").Checked = False
            Assert.Equal("525587654321", CStr(grid.SelectedRows(0).Cells("telefono").Value))
            Assert.Contains("Cliente  quiero hablar con alguien", PanelContraServidor.Campo(Of TextBox)(f, "txtPlatica").Text)
            PanelContraServidor.Campo(Of TextBox)(f, "txtRespuesta").Text = "Con gusto le atendemos"
            PanelContraServidor.Llamar(f, "Contestar", Nothing, EventArgs.Empty)
            Application.DoEvents()
            Assert.Empty(dialogos.Textos)
            Assert.Equal("", PanelContraServidor.Campo(Of TextBox)(f, "txtRespuesta").Text)
        End Using
        Using w As New WebClient()
            Dim enviados = w.DownloadString(ServidorConMensajeria.UrlStub & "/stub/whatsapp/enviados")
            Assert.Matches("""to"":""525587654321"".*""body"":""Con gusto le atendemos""", enviados)
        End Using
    End Sub
End Class
