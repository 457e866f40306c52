' Request body pairing a PendienteId with the requesting user's id.
Namespace TELTAREL
    Public Class GenerarEnlaceRequestDTO
        Public Property PendienteId As Long
        Public Property UsuarioId As Integer
    End Class
End Namespace
