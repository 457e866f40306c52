' Holds cost, list price, resulting price, a mode defaulting to "VENTA", and a list-price margin.
Namespace TELTAREL
Public Class PrecioPorMargenDTO
  Public Property Costo As Decimal
  Public Property PrecioLista As Decimal
  Public Property Precio As Decimal
  Public Property Modo As String = "VENTA"
  Public Property MargenDelPrecioLista As Decimal
End Class
End Namespace
