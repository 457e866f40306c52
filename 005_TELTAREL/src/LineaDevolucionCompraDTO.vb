''' <summary>
''' Pairs a Long detail identifier with a Decimal quantity and holds no logic.
''' </summary>
Public Class LineaDevolucionCompraDTO
    Public Property DetalleId As Long
    Public Property Cantidad As Decimal
End Class
