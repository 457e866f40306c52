' Request data for a loan payment: date, decimal amount, reference and free-text observations.
Namespace TELTAREL
Public Class AbonoPrestamoRequestDTO
    Public Property Fecha As Date
    Public Property Importe As Decimal
    Public Property Referencia As String
    Public Property Observaciones As String
End Class
End Namespace
