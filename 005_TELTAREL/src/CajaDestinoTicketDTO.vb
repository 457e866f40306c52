''' <summary>
''' Carries a cash session id and an Etiqueta label that defaults to empty.
''' </summary>
Public Class CajaDestinoTicketDTO
    Public Property CajaSesionId As Long
    Public Property Etiqueta As String = ""
End Class
