''' <summary>
''' Plain data holder with an integer count, a decimal amount and an optional date that may be
''' Nothing.
''' </summary>
Public Class MorosidadResumenDTO
    Public Property DocumentosVencidos As Integer
    Public Property MontoVencido As Decimal
    Public Property VencioDesde As Date?
End Class
