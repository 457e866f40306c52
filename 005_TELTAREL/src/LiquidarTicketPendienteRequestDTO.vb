''' <summary>
''' Request carrying a document id, cash session id, payments list and user id.
''' </summary>
Public Class LiquidarTicketPendienteRequestDTO
    Public Property DocumentoId As Long
    Public Property CajaSesionId As Long
    Public Property Pagos As List(Of PagoDTO)
    Public Property UsuarioId As Integer
End Class
