''' <summary>
''' Carries session and user ids, Motivo and Nombre text that default to empty, and a destination
''' session id.
''' </summary>
Public Class TicketAccionRequestDTO
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String = ""
    Public Property Nombre As String = ""
    Public Property CajaSesionDestinoId As Long
End Class
