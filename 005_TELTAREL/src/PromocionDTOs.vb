''' <summary>
''' Plain data holders with auto-implemented properties and no behavior: a cart line, the context a
''' promotion is evaluated in, and a calculated prize row. Quantities and amounts are Decimal, so
''' fractional values are kept exactly.
''' </summary>
Public Class LineaCarritoPromoDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property PrecioUnitario As Decimal
    Public Property EsPromocion As Boolean
End Class

Public Class ContextoPromocionDTO
    Public Property SucursalId As Integer
    Public Property ListaPrecioId As Integer
    ''' <summary>
    ''' Nullable, so Nothing stays distinct from an id of zero; Momento below works the same way.
    ''' </summary>
    Public Property ClienteId As Integer?
    Public Property Momento As Date?
End Class

Public Class PremioCalculadoDTO
    Public Property PromocionId As Integer
    Public Property PromocionCodigo As String
    Public Property PromocionNombre As String
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    Public Property PrecioUnitario As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property CostoPromedio As Decimal
    Public Property TomadoDelCarrito As Decimal
End Class
