' Carries a list of Long ticket identifiers and a user identifier.
Namespace TELTAREL
    Public Class FacturaTicketsRequestDTO
        Public Property TicketIds As List(Of Long)
        Public Property UsuarioId As Integer
    End Class
End Namespace
