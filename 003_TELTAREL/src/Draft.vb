Namespace TELTAREL

''' <summary>
''' Only the new tax use and the acting user travel in this body; the invoice is not identified
''' here.
''' </summary>
Public Class CambiarUsoCfdiRequestDTO
  Public Property UsoCfdi As String
  ''' Usuario que ejecuta el cambio (para auditoria). El servidor lo valida
  ''' contra UsuariosAutorizadosUsoCfdi. Si es 0 o invalido no se registra.
  Public Property UsuarioId As Integer
End Class

Public Class CambiarUsoCfdiResponseDTO
  Public Property UsoCfdi As String
End Class

''' <summary>
''' Only the new customer id and the acting user travel in this body.
''' </summary>
Public Class CambiarClienteDocumentoRequestDTO
  Public Property ClienteId As Integer
  ''' Usuario que ejecuta el cambio (para auditoria). El servidor lo valida
  ''' contra UsuariosAutorizadosCambioCliente. Si es 0 o invalido no se registra.
  Public Property UsuarioId As Integer
End Class

Public Class CambiarClienteDocumentoResponseDTO
  ''' Formato "ID • Nombre" para mostrar al usuario.
  Public Property Cliente As String
End Class

End Namespace
