' Plain data holder that returns a single UsoCfdi string value.
Namespace TELTAREL
    Public Class CambiarUsoCfdiResponseDTO
        Public Property UsoCfdi As String
    End Class
End Namespace
