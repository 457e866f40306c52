' Print request with text defaulting empty, plus optional barcode, QR and CajaId.
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Class ImprimirTextoServidorDTO
    Public Property Texto As String = ""
    Public Property CodigoBarras As String
    Public Property Qr As String
    Public Property CajaId As Integer?
End Class
End Namespace
