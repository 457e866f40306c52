''' <summary>
''' Bundles RecepcionId, UsuarioId and a Motivo text, with no behaviour of its own.
''' </summary>
Class CancelarRecepcionMaquilaRequestDTO
    Public Property RecepcionId As Integer
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
