''' <summary>Peso unitario por articulo.</summary>
Public Class PesoArticuloDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' Weight of one unit of the article in ArticuloId.
    ''' </summary>
    Public Property Peso As Decimal
End Class
