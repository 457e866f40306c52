''' <summary>
''' Four Friend classes for client requests and replies, holding only properties, with no validation
''' and no defaults beyond the language's own.
''' </summary>
Friend Class ReactivarClienteRequestDTO
    Public Property ClienteId As Integer
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class

Friend Class ValidarRfcClienteRequestDTO
    Public Property Rfc As String
    ''' <summary>
    ''' This is an Integer, so an unset value reads as 0 rather than Nothing.
    ''' </summary>
    Public Property IdExcluir As Integer
    Public Property EmpresaId As Integer
End Class

Friend Class GuardarClienteResponseDTO
    Public Property Id As Integer
    Public Property Duplicado As Boolean
    Public Property Codigo As String
    Public Property Mensaje As String
End Class

Friend Class CodigoSugeridoDTO
    Public Property Codigo As String
End Class
