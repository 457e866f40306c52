' Request naming an employee, period and branch by id, with a date range and a reason.
Namespace TELTAREL
Public Class DiferirRequestDTO
    Public Property EmpleadoId As Integer
    Public Property PeriodoId As Integer
    Public Property SucursalId As Integer
    Public Property FechaInicio As Date
    Public Property FechaFin As Date
    Public Property Motivo As String
End Class
End Namespace
