' Carries the inputs for registering a manual movement as plain auto-properties, with no
' validation or behaviour of its own.
Namespace TELTAREL
Public Class RegistrarMovimientoManualRequestDTO
    Public Property CajaSesionId As Long
    Public Property TipoMovimiento As String
    Public Property Naturaleza As String
    ''' <summary>
    ''' Decimal keeps the amount exact, and it is zero when unset.
    ''' </summary>
    Public Property Importe As Decimal
    Public Property Concepto As String
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' This and the other Integer? ids stay Nothing when unset, so a missing id is distinct from 0.
    ''' </summary>
    Public Property ConceptoGastoId As Integer?
    Public Property Ficha As String
    Public Property EmpleadoId As Integer?
    Public Property ValePrestamoId As Integer?
    Public Property PrenominaId As Integer?
    Public Property RecibeNombre As String
    Public Property Descuentos As Integer?
    Public Property Contingencia As ContingenciaTurnoDTO
    Public Property RepositorioDestinoId As Integer?
    Public Property FichaCruce As String
    Public Property ProyectoId As Integer?
    Public Property FichaProyecto As String
    ''' <summary>
    ''' Defaults to False when not set.
    ''' </summary>
    Public Property Ampliacion As Boolean
End Class
End Namespace
