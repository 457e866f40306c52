''' <summary>
''' Holds one register's settings as plain properties; strings default to empty rather than Nothing,
''' ArqueoOtroEquipo defaults to True, and the other flags default to False.
''' </summary>
Public Class CandadosCajaDTO
    Public Property CajaId As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property ExigeAutorizacionCambioPrecio As Boolean
    Public Property ExigeAutorizacionCancelarMovimiento As Boolean
    Public Property EquipoTurno As String = ""
    Public Property ArqueoOtroEquipo As Boolean = True
End Class
