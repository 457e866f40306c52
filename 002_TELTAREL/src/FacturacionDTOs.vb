''' <summary>
''' Plain request and response shapes for invoicing operations, holding only identifiers and text
''' values with no validation or behavior of their own. Every type here is Friend, so only code in
''' the same assembly can create or read them.
''' </summary>
Friend Class TimbrarDocumentoRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property UsoCfdi As String
End Class

Friend Class CambiarUsoCfdiRequestDTO
    Public Property UsoCfdi As String
    Public Property UsuarioId As Integer
End Class

Friend Class CambiarUsoCfdiResponseDTO
    Public Property UsoCfdi As String
End Class

Friend Class CambiarClienteDocumentoRequestDTO
    Public Property ClienteId As Integer
    Public Property UsuarioId As Integer
End Class

Friend Class CambiarClienteDocumentoResponseDTO
    Public Property Cliente As String
End Class

Friend Class GenerarFacturaGlobalRequestDTO
    ''' <summary>
    ''' As an auto-property of a reference type, TicketIds starts as Nothing, so a caller must
    ''' assign a list before adding ticket identifiers to it.
    ''' </summary>
    Public Property TicketIds As List(Of Long)
    Public Property UsuarioId As Integer
End Class

Friend Class CancelarCfdiRequestDTO
    Public Property DocumentoId As Long
    Public Property Motivo As String
    Public Property UsuarioId As Integer
    Public Property UuidSustitucion As String
    Public Property Ficha As String
End Class

Friend Class CargarCsdRequestDTO
    Public Property EmpresaId As Integer
    Public Property CertificadoBase64 As String
    Public Property LlaveBase64 As String
    Public Property ContrasenaLlave As String
End Class
