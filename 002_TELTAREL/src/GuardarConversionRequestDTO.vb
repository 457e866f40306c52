''' <summary>
''' Friend request carrier; unset Booleans default to False, so Activo is off unless a caller sets
''' it.
''' </summary>
Friend Class GuardarConversionRequestDTO
    Public Property ConsumidorArticuloId As Integer
    Public Property FuenteArticuloId As Integer
    Public Property FactorNominal As Decimal
    Public Property OrdenSurtido As Integer
    Public Property FactorExacto As Boolean
    Public Property Activo As Boolean
End Class
