''' <summary>
''' Holds one sale line available for use, keyed by DetalleReferenciaId, with available quantity,
''' unit and list price, average cost, discount percent and notes, plus a base and an alternate unit
''' related by FactorConversion.
''' </summary>
Public Class LineaVentaDisponibleDTO
    Public Property DetalleReferenciaId As Long
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property CantidadDisponible As Decimal
    Public Property PrecioUnitario As Decimal
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String
    Public Property UnidadAltId As Integer
    Public Property UnidadAltCodigo As String
    Public Property FactorConversion As Decimal
    Public Property PrecioLista As Decimal
    Public Property CostoPromedio As Decimal
    Public Property UnidadCodigo As String
    Public Property DescuentoPct As Decimal
    Public Property Observaciones As String
End Class
