''' <summary>
''' Payload for one authorization event: who requested it and who authorized it, the affected
''' entity, the original and new values as strings, and optional DocumentoId and CajaId links.
''' </summary>
Class RegistrarAutorizacionRequestDTO
    Property TipoDocumentoId As Integer?
    Property TipoDocumentoCodigo As String
    Property Motivo As String
    Property UsuarioSolicitoId As Integer
    Property UsuarioAutorizoId As Integer
    Property UsuarioAutorizoNombre As String
    Property Entidad As String
    Property EntidadId As String
    Property ValorOriginal As String
    Property ValorNuevo As String
    Property Detalle As String
    Property DocumentoId As Long?
    Property CajaId As Integer?
    Property Ficha As String
End Class
