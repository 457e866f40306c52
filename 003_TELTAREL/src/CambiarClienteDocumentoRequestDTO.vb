' Plain data holder pairing a client identifier with a user identifier.
Namespace TELTAREL
    Public Class CambiarClienteDocumentoRequestDTO
        Public Property ClienteId As Integer
        Public Property UsuarioId As Integer
    End Class
End Namespace
