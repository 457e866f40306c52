''' <summary>
''' Holds ids, a Decimal Dias that can be fractional and a Fecha; Tipo starts as "GOCE" unless the
''' caller sets it.
''' </summary>
Class ConsumirVacacionesRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Dias As Decimal
    Public Property Fecha As Date
    Public Property Tipo As String = "GOCE"
    Public Property Observaciones As String
    Public Property VacacionEmpleadoId As Integer

End Class
