''' <summary>Un renglon por lista de precios que define un articulo, que el buscador
''' de precios de caja usa para vender off-line.</summary>
Public Class LineaPrecioCajaDTO
    'Lista de precios (1..5)
    Public Property ListaPrecioId As Integer
    ''' <summary>
    ''' Defaults to an empty string so the name is never Nothing.
    ''' </summary>
    Public Property Lista As String = ""
    'Rango de cantidades contra el que la caja cobra ese precio
    Public Property Desde As Decimal
    ''' <summary>
    ''' The register charges Precio when the quantity sold falls between Desde and Hasta.
    ''' </summary>
    Public Property Hasta As Decimal
    Public Property Precio As Decimal
End Class

''' <summary>Los precios y el costo de un articulo en la sucursal donde esta el
''' buscador de caja, como los conoce caja para vender off-line: las
''' listas por rangos (vacio = el articulo no trae esa lista o todavia no ha
''' sincronizado), si la sucursal hereda lo general o maneja excepciones propias,
''' y los costos que usan los candados de venta bajo costo.</summary>
Public Class PreciosCajaDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property SucursalId As Integer
    Public Property Sucursal As String = "" 'Codigo corto
    Public Property HeredaGeneral As Boolean 'Sin excepciones propias de la sucursal
    'Costos de esa sucursal
    Public Property Costos As VentaBajoCostoPos.CostosArticuloDTO
    ''' <summary>
    ''' Starts as an empty list, never Nothing. An empty list means no lists or no sync yet.
    ''' </summary>
    Public Property Lineas As New List(Of LineaPrecioCajaDTO)
End Class
