''' <summary>Existencia disponible de un articulo mas las listas de precios con sus escalas.</summary>
Public Class ExistenciaEscalasDTO
    ''' <summary>
    ''' The nullable values use Nothing for "no data", which is distinct from zero.
    ''' </summary>
    Public Property Disponible As Decimal?
    Public Property EscalasTexto As String
    Public Property PrecioBase As Decimal?
    Public Property PrecioAlterna As Decimal?
    ' Todas las listas con sus escalones y precio propio.
    Public Property Listas As New List(Of ListaEscalaVentaDTO)
    Public Property Minimo As Decimal?
    Public Property Maximo As Decimal?
    Public Property PuntoReorden As Decimal?
    Public Property VentaDiaria As Decimal?
    Public Property DiasAlcanza As Decimal?
End Class

''' <summary>Una lista de precios con sus escalas.</summary>
Public Class ListaEscalaVentaDTO
    Public Property ListaId As Integer
    Public Property Nombre As String
    Public Property Precio As Decimal?
    ''' <summary>
    ''' Starts as an empty list, so it can be iterated without a Nothing check.
    ''' </summary>
    Public Property Escalones As New List(Of EscalonPrecioDTO)
    Public Property Desde As Decimal?
    Public Property Hasta As Decimal?
End Class

''' <summary>Un escalon de precio por volumen (desde cantidad X aplica precio Y).</summary>
Public Class EscalonPrecioDTO
    ''' <summary>
    ''' Quantity from which this tier's price applies.
    ''' </summary>
    Public Property Desde As Decimal
    Public Property Precio As Decimal
End Class

''' <summary>Linea ya presente en el carrito.</summary>
Public Class LineaCarritoExistenteDTO
    Public Property Cantidad As Decimal
    ''' <summary>
    ''' Nothing means the line has no recorded unit.
    ''' </summary>
    Public Property UnidadId As Integer?
End Class
