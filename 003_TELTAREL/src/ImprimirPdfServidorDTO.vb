' Request body carrying a title and PDF Base64 text, both defaulting empty.
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Class ImprimirPdfServidorDTO
    Public Property Titulo As String = ""
    Public Property PdfBase64 As String = ""
End Class
End Namespace
