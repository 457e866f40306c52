' A single test runs a throwaway HTTP server on a background task and drives the real client
' against it. The loop answers the login route with a token only when the body carries the right
' password, and answers 401 to it otherwise. It logs the headers of every other request under a
' lock before answering 401. The test logs in badly, then well, then makes one more call, and
' checks what that call sent.
Imports System.Net
Imports System.Text

' 002: the client logs in to the server it is pointed at (ClienteApi.Login), sends the session
' token and the terminal headers on later calls, and turns a 401 with a session open into
' SesionExpiradaException. A small HttpListener on loopback plays the server's login route.
Public Class ClienteLoginTests
    <Fact>
    Public Sub Login_ContrasenaMalaDaNothingBuenaAbreSesionY401LaVence()
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Path.Combine(Path.GetTempPath(), "datos_" & Guid.NewGuid().ToString("N")))
        ' Next's upper bound is exclusive, so the port falls in 20000 to 39999.
        Dim puerto = New Random().Next(20000, 40000)
        Dim url = "http://127.0.0.1:" & puerto
        Dim oyente As New HttpListener()
        oyente.Prefixes.Add(url & "/")
        oyente.Start()
        Dim cabeceras As New List(Of String)
        Dim servidor = Threading.Tasks.Task.Run(
            Sub()
                While oyente.IsListening
                    Dim ctx As HttpListenerContext
                    Try
                        ' Stop in the Finally makes GetContext throw, which ends the loop.
                        ctx = oyente.GetContext()
                    Catch
                        Return
                    End Try
                    Dim cuerpo = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                    Dim respuesta = ""
                    If ctx.Request.Url.AbsolutePath = "/api/sesion/login" Then
                        ' The match is on the raw JSON text, so it needs the client to write
                        ' "Password":"bien" with no spaces.
                        If cuerpo.Contains("""Password"":""bien""") Then
                            respuesta = "{""token"":""t-123"",""contexto"":{""usuarioActualID"":7,""nombreUsuarioActual"":""Admin""}}"
                        Else
                            ctx.Response.StatusCode = 401
                        End If
                    Else
                        SyncLock cabeceras
                            cabeceras.Add(ctx.Request.Headers("Authorization") & "|" & ctx.Request.Headers("X-TELTAREL-Terminal"))
                        End SyncLock
                        ' Every route except login answers 401, so any call made after login finds
                        ' the session expired.
                        ctx.Response.StatusCode = 401
                    End If
                    Dim bytes = Encoding.UTF8.GetBytes(respuesta)
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    ctx.Response.Close()
                End While
            End Sub)
        Try
            TELTAREL.ClienteApi.AplicarUrlServidor(url)
            Assert.Null(TELTAREL.ClienteApi.Login("admin", "mal", ""))
            Dim contexto = TELTAREL.ClienteApi.Login("admin", "bien", "")
            Assert.NotNull(contexto)
            Assert.Equal(7, contexto.UsuarioActualID)
            Assert.Throws(Of TELTAREL.SesionExpiradaException)(Sub() TELTAREL.ClienteApi.ObtenerJson(Of Object)("/api/sistema/algo"))
            ' Only the ObtenerJson call reaches a non-login route, so exactly one header pair is
            ' logged.
            Assert.Single(cabeceras)
            Assert.StartsWith("Bearer t-123|", cabeceras(0))
            ' A pair equal to "Bearer t-123|" would mean an empty terminal header.
            Assert.NotEqual("Bearer t-123|", cabeceras(0))
        Finally
            oyente.Stop()
        End Try
    End Sub
End Class
