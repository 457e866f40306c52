''' <summary>Un renglon de la excepcion &quot;lista de precios distinta a la general por
''' sucursal&quot; del catalogo de articulos (Precios x Sucursal):
''' el precio de las listas del articulo para una sucursal concreta. Cada columna trae
''' el numero capturado para esa sucursal o el precio base del articulo cuando no
''' estaba capturado.</summary>
Public Class LineaPrecioSucursalInfo
    Public Property SucursalId As Integer
    ''' <summary>
    ''' Every column always holds a number. A list not captured for the branch arrives as the
    ''' article's base price, never as zero.
    ''' </summary>
    Public Property Publico As Decimal
    Public Property MedioMayoreo As Decimal
    Public Property Mayoreo As Decimal
    Public Property EspecialDistribuidor As Decimal
    Public Property Ruta As Decimal
End Class
