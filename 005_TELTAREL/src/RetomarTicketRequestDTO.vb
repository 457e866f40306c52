''' <summary>
''' Bundles a session id, a user id and an AlmacenId value.
''' </summary>
Public Class RetomarTicketRequestDTO
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property AlmacenId As Integer
End Class
