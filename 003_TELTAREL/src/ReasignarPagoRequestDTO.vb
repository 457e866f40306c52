' Holds the payment ID, target repository, optional terminal, reason and user for reassigning a
' payment.
Namespace TELTAREL
Public Class ReasignarPagoRequestDTO
    Public Property PagoId As Long
    Public Property TerminalId As Integer?
    Public Property RepositorioId As Integer
    Public Property Motivo As String
    Public Property UsuarioId As Integer
End Class
End Namespace
