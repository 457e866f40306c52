' Request body for assigning a provider and a POS serial to a terminal; omitted fields default to
' MANUAL and an empty serial.
Namespace TELTAREL
Public Class ConfigurarTerminalRequestDTO
  Public Property TerminalId As Integer
  Public Property Proveedor As String = "MANUAL"
  Public Property SerialPos As String = ""
End Class
End Namespace
