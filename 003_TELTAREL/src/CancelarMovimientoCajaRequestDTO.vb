' Request to cancel one movement in a cash session, carrying user, reason and Ficha.
Namespace TELTAREL
Public Class CancelarMovimientoCajaRequestDTO
    Public Property MovimientoId As Long
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    Public Property Ficha As String
End Class
End Namespace
