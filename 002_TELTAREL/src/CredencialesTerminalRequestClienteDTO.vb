''' <summary>
''' Groups a provider's token, webhook URL and active flag as terminal credentials.
''' </summary>
Friend Class CredencialesTerminalRequestClienteDTO
    Public Property Proveedor As String
    Public Property Token As String
    Public Property WebhookUrl As String
    Public Property Activo As Boolean
End Class
