''' <summary>
''' Carries a UsuarioId and a Ficha string; holds no logic or validation.
''' </summary>
Public Class PasarTurnoEquipoRequestDTO
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class
