''' <summary>
''' Holds only a Nombre string, which starts empty instead of Nothing.
''' </summary>
Public Class TicketAccionRespuestaDTO
    Public Property Nombre As String = ""
End Class
