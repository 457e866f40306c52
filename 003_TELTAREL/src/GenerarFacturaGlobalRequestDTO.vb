' Carries a list of Long ticket identifiers and the requesting user identifier.
Namespace TELTAREL
    Public Class GenerarFacturaGlobalRequestDTO
        Public Property TicketIds As List(Of Long)
        Public Property UsuarioId As Integer
    End Class
End Namespace
