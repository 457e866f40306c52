''' <summary>Un rango de precio de la pantalla de Precios del catalogo de articulos:
''' por cada lista de precios, lo que cuesta la unidad base en cada tramo
''' de cantidades.</summary>
Public Class LineaPrecioRangoInfo
    'Lista de precios (1..5; la 1 Precio Base no genera rangos)
    Public Property ListaPrecioId As Integer
    'Desde / Hasta del rango, en la unidad base del articulo
    Public Property LimiteInferior As Decimal
    ''' <summary>
    ''' Compare these limits against quantities in the article's base unit, not the unit used on a
    ''' document.
    ''' </summary>
    Public Property LimiteSuperior As Decimal
    'Precio por unidad base de esa lista en ese tramo, impuestos incluidos
    Public Property Precio As Decimal
End Class
