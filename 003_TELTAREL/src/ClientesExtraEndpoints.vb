' Request bodies for client endpoints: reactivation carries client, user and a text field, while
' the SAT calls carry a client id, raw content, or a token with captcha.
Namespace TELTAREL
Public Class ReactivarClienteRequestDTO
    Public Property ClienteId As Integer
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class

Public Class ValidarSatClienteRequestDTO
    Public Property ClienteId As Integer
End Class

Public Class RespuestaSatRequestDTO
    Public Property Contenido As String
End Class

Public Class CaptchaSatRequestDTO
    Public Property Token As String
    Public Property Captcha As String
End Class
End Namespace
