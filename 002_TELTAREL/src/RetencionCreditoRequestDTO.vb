''' <summary>
''' Holds a Fecha, a Decimal Importe and Observaciones; PrenominaId is 0 if never set.
''' </summary>
Class RetencionCreditoRequestDTO
    Public Property Fecha As Date
    Public Property Importe As Decimal
    Public Property Observaciones As String
    Public Property PrenominaId As Integer
End Class
