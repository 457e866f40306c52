' Request body that carries only a free-text reason.
Namespace TELTAREL
Public Class MotivoRequestDTO
    Public Property Motivo As String
End Class
End Namespace
