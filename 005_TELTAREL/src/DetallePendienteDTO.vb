''' <summary>
''' Un renglon de origen usable por el motor de enlaces: trae el articulo origen y ya las cantidades
''' resueltas de presentacion a base (factor). Aqui no hay UI, solo datos planos.
''' </summary>
Public Class DetallePendienteDTO
    Public Property ArticuloOrigenId As Integer
    Public Property DescripcionOrigen As String = ""
    Public Property Cantidad As Decimal
    Public Property Precio As Decimal
End Class
