''' <summary>
''' ConceptoGastoId, EmpleadoId, ValePrestamoId, RepositorioDestinoId and ProyectoId, plus
''' Descuentos, are Integer? and may stay unset. Importe is Decimal, CajaSesionId Long, Ampliacion a
''' Boolean defaulting to False, and Contingencia nests a ContingenciaTurnoDTO.
''' </summary>
Friend Class RegistrarMovimientoManualRequestDTO
    Public Property CajaSesionId As Long
    Public Property TipoMovimiento As String
    Public Property Naturaleza As String
    Public Property Importe As Decimal
    Public Property Concepto As String
    Public Property UsuarioId As Integer
    Public Property ConceptoGastoId As Integer?
    Public Property Ficha As String
    Public Property EmpleadoId As Integer?
    Public Property Descuentos As Integer?
    Public Property ValePrestamoId As Integer?
    Public Property RecibeNombre As String
    Public Property Contingencia As ContingenciaTurnoDTO
    Public Property RepositorioDestinoId As Integer?
    Public Property FichaCruce As String
    Public Property ProyectoId As Integer?
    Public Property FichaProyecto As String
    Public Property Ampliacion As Boolean
End Class
