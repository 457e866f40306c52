' Request bodies for restructuring a loan and for registering an eligibility exception; both are
' plain data holders with no validation or behavior of their own.
Namespace TELTAREL
Public Class ReestructurarPrestamoRequestDTO
    Public Property PeriodoId As Integer?
    Public Property Periodicidad As String
    Public Property NuevoDescuento As Decimal
    Public Property AbonoExtra As Decimal
    Public Property Sobreprestamo As Decimal
    Public Property Motivo As String
End Class
Public Class ExcepcionElegibilidadRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Entidad As String
    Public Property Motivo As String
End Class
End Namespace
