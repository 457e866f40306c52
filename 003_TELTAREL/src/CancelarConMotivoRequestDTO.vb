' Carries the document, user, reason and optional cash-session id for a cancellation request.
Namespace TELTAREL
Public Class CancelarConMotivoRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    Public Property CajaSesionId As Long?
End Class
End Namespace
