' Optional period id, periodicity text, three decimal amounts and a reason for restructuring a
' loan.
Namespace TELTAREL
Public Class ReestructurarPrestamoRequestDTO
    Public Property PeriodoId As Integer?
    Public Property Periodicidad As String
    Public Property NuevoDescuento As Decimal
    Public Property AbonoExtra As Decimal
    Public Property Sobreprestamo As Decimal
    Public Property Motivo As String
End Class
End Namespace
