' Combines a Long document identifier and a user identifier with UsoCfdi, payment form and payment
' method strings.
Namespace TELTAREL
    Public Class TimbrarDocumentoRequestDTO
        Public Property DocumentoId As Long
        Public Property UsuarioId As Integer
        Public Property UsoCfdi As String
        Public Property FormaPago As String
        Public Property MetodoPago As String
    End Class
End Namespace
