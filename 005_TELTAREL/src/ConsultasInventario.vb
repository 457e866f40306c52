''' <summary>
''' Plain data holders for an article's inventory setup: base unit, optional alternate unit with a
''' conversion factor that defaults to 1, per-warehouse minimum/reorder/maximum levels and
''' per-warehouse location text.
''' </summary>
Public Class UnidadesArticuloInfo
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String
    Public Property UnidadAlternaId As Integer?
    Public Property UnidadAlternaCodigo As String
    Public Property FactorConversion As Decimal = 1
End Class

Public Class LineaLimiteInventarioInfo
    Public Property AlmacenId As Integer
    Public Property Minimo As Decimal
    Public Property PuntoReorden As Decimal
    Public Property Maximo As Decimal
End Class

Public Class LineaUbicacionInfo
    Public Property AlmacenId As Integer
    Public Property Ubicacion As String
End Class
