' Checks LoginForm against a loopback HttpListener. A background task answers one request at a
' time until the listener is stopped. Campo reads the form's private controls by reflection, and
' Entrar fills and clicks them. The Finally stops the listener, which ends that task's loop.
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

' 002: the login screen (LoginForm) against a loopback HttpListener playing the server's
' /api/sistema/empresas and /api/sesion/login. A wrong password (the server's bare 401) shows
' "Usuario o contrasena incorrectos."; a refusal with a message (403 + ErrorResponseDTO) shows
' the server's message; both leave the session closed and the form open.
Public Class ClienteEntradaTests
    ''' <summary>
    ''' Looks the field up on LoginForm by name among non-public instance fields; if the name is not
    ''' found, GetField returns Nothing and GetValue throws.
    ''' </summary>
    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(GetType(TELTAREL.LoginForm).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    ''' <summary>
    ''' Both text boxes are filled before the click, so the click handler reads the new values.
    ''' </summary>
    Private Shared Sub Entrar(forma As Form, usuario As String, clave As String)
        Campo(Of TextBox)(forma, "txtUsuario").Text = usuario
        Campo(Of TextBox)(forma, "txtClave").Text = clave
        Campo(Of Button)(forma, "btnEntrar").PerformClick()
    End Sub

    <Fact>
    Public Sub Entrada_ContrasenaMalaYRechazoDelServidorSeMuestran()
        ' Gives this run a data folder of its own under a unique GUID directory, so nothing saved
        ' by an earlier run is read.
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Path.Combine(Path.GetTempPath(), "datos_" & Guid.NewGuid().ToString("N")))
        ' Random.Next excludes its upper bound, so the port falls in 40001..59999.
        Dim puerto = New Random().Next(40001, 60000)
        Dim url = "http://127.0.0.1:" & puerto
        Dim oyente As New HttpListener()
        oyente.Prefixes.Add(url & "/")
        oyente.Start()
        Dim servidor = Threading.Tasks.Task.Run(
            Sub()
                While oyente.IsListening
                    Dim ctx As HttpListenerContext
                    Try
                        ' GetContext blocks until a request arrives; once Stop is called it
                        ' throws, and the Catch ends the task.
                        ctx = oyente.GetContext()
                    Catch
                        Return
                    End Try
                    Dim cuerpo = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                    Dim respuesta = ""
                    Select Case ctx.Request.Url.AbsolutePath
                        Case "/api/sistema/empresas"
                            respuesta = "[{""esquema"":""rp1"",""nombre"":""Empresa uno""}]"
                        Case "/api/sesion/login"
                            ' The match is on the raw request text, so it only hits when the JSON
                            ' is written exactly as "Usuario":"baja" with no spaces.
                            If cuerpo.Contains("""Usuario"":""baja""") Then
                                ctx.Response.StatusCode = 403
                                respuesta = "{""mensaje"":""Tu usuario en esta empresa esta dado de baja.""}"
                            Else
                                ' Bare 401 with an empty body: the text the form shows has to come
                                ' from the client itself.
                                ctx.Response.StatusCode = 401
                            End If
                        Case Else
                            ctx.Response.StatusCode = 404
                    End Select
                    ' On 401 and 404 the body stays empty and zero bytes are written; Close sends
                    ' the status either way.
                    Dim bytes = Encoding.UTF8.GetBytes(respuesta)
                    ctx.Response.ContentType = "application/json"
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    ctx.Response.Close()
                End While
            End Sub)
        Try
            TELTAREL.ClienteApi.AplicarUrlServidor(url)
            Using forma As New TELTAREL.LoginForm()
                forma.Show()
                ' Pumps pending messages so the form's startup work (the company list request)
                ' runs before the combo is counted.
                Application.DoEvents()
                Dim empresas = Campo(Of ComboBox)(forma, "cboEmpresa")
                Assert.Equal(1, empresas.Items.Count)
                Dim mensaje = Campo(Of Label)(forma, "lblMensaje")

                Entrar(forma, "admin", "mal")
                Assert.Equal("Usuario o contrasena incorrectos.", mensaje.Text)

                Entrar(forma, "baja", "bien")
                Assert.Equal("Tu usuario en esta empresa esta dado de baja.", mensaje.Text)

                ' Neither refusal may leave a session open.
                Assert.False(TELTAREL.ClienteApi.ConSesion)
                Assert.True(forma.Visible)
            End Using
        Finally
            oyente.Stop()
        End Try
    End Sub
End Class
