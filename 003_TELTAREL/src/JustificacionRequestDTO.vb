' One employee's dated entry with a free-text type and observations.
Namespace TELTAREL
Public Class JustificacionRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Fecha As Date
    Public Property Tipo As String
    Public Property Observaciones As String
End Class
End Namespace
