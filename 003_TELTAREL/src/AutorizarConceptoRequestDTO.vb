' Employee and concept ids with a non-nullable start and end date and a note.
Namespace TELTAREL
Public Class AutorizarConceptoRequestDTO
    Public Property EmpleadoId As Integer
    Public Property ConceptoId As Integer
    Public Property FechaInicio As Date
    Public Property FechaFin As Date
    Public Property Nota As String
End Class
End Namespace
