' Links an employee to a concept by ids, with an optional override value and optional start and
' end dates.
Namespace TELTAREL
Public Class AsignarConceptoRequestDTO
    Public Property EmpleadoId As Integer
    Public Property ConceptoId As Integer
    Public Property ValorOverride As Decimal?
    Public Property FechaInicio As Date?
    Public Property FechaFin As Date?
    ''' <summary>
    ''' Starts as True when the caller does not set it.
    ''' </summary>
    Public Property Activo As Boolean = True
End Class
End Namespace
