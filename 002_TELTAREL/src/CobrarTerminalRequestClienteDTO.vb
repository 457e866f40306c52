' Carries one terminal charge: amount and tip as separate decimals, a reference and the acting
' user.
Imports System

Friend Class CobrarTerminalRequestClienteDTO
    Public Property TerminalId As Integer
    Public Property Importe As Decimal
    Public Property Propina As Decimal
    Public Property Referencia As String
    ''' <summary>
    ''' Nullable, so a charge can be sent with no cash session.
    ''' </summary>
    Public Property CajaSesionId As Long?
    Public Property UsuarioId As Integer
End Class
