''' <summary>Una linea del desglose de inventario auxiliar de un renglon de documento.</summary>
''' <remarks>Agrupa los atributos que identifican una pieza o lote del articulo:
''' serie, lote, pedimento, ubicacion, talla, modelo y color. La suma de
''' <see cref="Cantidad"/> del desglose debe coincidir con la <c>cantidad</c> del
''' renglon.</remarks>
Public Class DesgloseAuxiliarDTO
    ''' <summary>
    ''' Defaults are empty strings, not Nothing: stock rows are matched by equality on all seven
    ''' attributes, and SQL equality never matches NULL.
    ''' </summary>
    Public Property Serie As String = ""
    Public Property Lote As String = ""
    Public Property Pedimento As String = ""
    Public Property Ubicacion As String = ""
    Public Property Talla As String = ""
    Public Property Modelo As String = ""
    Public Property Color As String = ""
    Public Property Cantidad As Decimal
End Class
