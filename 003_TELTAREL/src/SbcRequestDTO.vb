' Employee id with a decimal SBC value and the date it applies from.
Namespace TELTAREL
Public Class SbcRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Sbc As Decimal
    Public Property VigenteDesde As Date
End Class
End Namespace
