''' <summary>
''' Both Exige flags are nullable Booleans, so either can stay unset independently of the other.
''' </summary>
Friend Class GuardarCandadosCajaRequestDTO
    Public Property CajaId As Integer
    Public Property ExigeAutorizacionCambioPrecio As Boolean?
    Public Property ExigeAutorizacionCancelarMovimiento As Boolean?
    Public Property EquipoTurno As String
    Public Property UsuarioId As Integer
End Class
