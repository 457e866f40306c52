''' <summary>
''' Names a terminal by id, with its provider and POS serial as strings.
''' </summary>
Friend Class ConfigurarTerminalRequestClienteDTO
    Public Property TerminalId As Integer
    Public Property Proveedor As String
    Public Property SerialPos As String
End Class
