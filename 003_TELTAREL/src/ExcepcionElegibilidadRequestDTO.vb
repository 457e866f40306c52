' Employee id plus an entity name and a reason, both free text.
Namespace TELTAREL
Public Class ExcepcionElegibilidadRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Entidad As String
    Public Property Motivo As String
End Class
End Namespace
