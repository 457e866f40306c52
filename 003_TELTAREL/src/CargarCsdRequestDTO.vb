' Holds a company identifier, the certificate and key as Base64 strings, and the key's password.
Namespace TELTAREL
    Public Class CargarCsdRequestDTO
        Public Property EmpresaId As Integer
        Public Property CertificadoBase64 As String
        Public Property LlaveBase64 As String
        Public Property ContrasenaLlave As String
    End Class
End Namespace
