' Input for a production run: quantity of one article, source and destination warehouses,
' component consumptions, notes and a waste weight in kilograms.
Namespace TELTAREL
Public Class ProducirRequestDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property SucursalId As Integer
    Public Property AlmacenMateriaPrimaId As Integer
    Public Property AlmacenProductoTerminadoId As Integer
    Public Property Consumos As List(Of ConsumoProduccionDTO)
    Public Property Observaciones As String
    Public Property MermaKg As Decimal
End Class
End Namespace
