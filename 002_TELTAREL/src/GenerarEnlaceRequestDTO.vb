''' <summary>
''' Carries two identifiers: a Long PendienteId and an Integer UsuarioId.
''' </summary>
Class GenerarEnlaceRequestDTO
    Property PendienteId As Long
    Property UsuarioId As Integer
End Class
