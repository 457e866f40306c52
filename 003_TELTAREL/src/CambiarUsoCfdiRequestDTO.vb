' Holds a UsoCfdi string and the identifier of the requesting user.
Namespace TELTAREL
    Public Class CambiarUsoCfdiRequestDTO
        Public Property UsoCfdi As String
        Public Property UsuarioId As Integer
    End Class
End Namespace
