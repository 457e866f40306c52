' Credential payload for the terminal provider routes. On save, every field except TieneToken is
' passed on.
Namespace TELTAREL
Public Class CredencialesTerminalDTO
  Public Property Proveedor As String = ""
  Public Property Token As String = ""
  Public Property WebhookUrl As String = ""
  Public Property Activo As Boolean = True
  Public Property TieneToken As Boolean
End Class
End Namespace
