' Plain data holder that returns a single client value as a string.
Namespace TELTAREL
    Public Class CambiarClienteDocumentoResponseDTO
        Public Property Cliente As String
    End Class
End Namespace
