''' <summary>
''' Pairs a list price with an average cost as two decimals.
''' </summary>
Public Class PrecioListaYCostoDTO
    Public Property PrecioLista As Decimal
    Public Property CostoPromedio As Decimal
End Class
