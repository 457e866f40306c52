Namespace TELTAREL
''' <summary>
''' Request to open a shift. Automatica defaults to False, so manual openings need not send it. An
''' omitted FondoInicial arrives as 0, not Nothing.
''' </summary>
Public Class AbrirCajaRequestDTO
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property FondoInicial As Decimal
    Public Property Observaciones As String
    ''' <summary>
    ''' CajaId opcional: el cajón de la estación que abre el turno.
    ''' Null respeta la inferencia anterior por fallback.
    ''' </summary>
    Public Property CajaId As Integer?
    ''' <summary>
    ''' Ficha opcional: candado operativo para multiusuario (trasladada de cliente).
    ''' </summary>
    Public Property Ficha As String
    ''' <summary>
    ''' Indica que la apertura proviene del auto-apertura de amanecer por hora.
    ''' </summary>
    Public Property Automatica As Boolean
    ''' <summary>
    ''' Si presente y el turno se crea nuevo con bandera ContingenciaGlobal=True,
    ''' se persiste encima del snapshot bloqueante. Nivel 1 (forzar apertura).
    ''' </summary>
    Public Property Contingencia As ContingenciaTurnoDTO
End Class
End Namespace
