' Request body that carries a caja id, optional lock flags, a team-shift text and the acting
' user's id.
Namespace TELTAREL
Public Class GuardarCandadosCajaRequestDTO
    Public Property CajaId As Integer
    Public Property ExigeAutorizacionCambioPrecio As Boolean?
    Public Property ExigeAutorizacionCancelarMovimiento As Boolean?
    Public Property EquipoTurno As String
    Public Property ArqueoOtroEquipo As Boolean?
    Public Property UsuarioId As Integer
End Class
End Namespace
