Imports System.Text.Json
Imports TELTAREL.Offline

' La contingencia de esta terminal (Offline/) al entrar: completa los ganchos EntrarSinServidor e
' IniciarContingencia de LoginForm.vb.
Partial Public Class LoginForm

    Private Sub EntrarSinServidor(esquema As String, usuario As String, clave As String,
                                  ByRef contexto As String, ByRef mensaje As String)
        contexto = ContingenciaCliente.LoginLocal(ClienteApi.UrlBase, esquema, usuario, clave, mensaje)
    End Sub

    ''' <summary>Arranca la contingencia y recuerda a este usuario para que pueda entrar sin servidor.</summary>
    Private Sub IniciarContingencia()
        ContingenciaCliente.Iniciar(ClienteApi.UrlBase, _esquemaAutenticado, ConfigCliente.TerminalId())
        ContingenciaCliente.RecordarUsuario(txtUsuario.Text.Trim(), txtClave.Text, JsonSerializer.Serialize(Sesion.Actual))
    End Sub

End Class
