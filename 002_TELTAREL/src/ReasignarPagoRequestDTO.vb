' Requests reassigning one payment to a repository and an optional terminal, with a reason and the
' acting user.
Imports System

Friend Class ReasignarPagoRequestDTO
    Public Property PagoId As Long
    Public Property TerminalId As Integer?
    Public Property RepositorioId As Integer
    Public Property Motivo As String
    Public Property UsuarioId As Integer
End Class
