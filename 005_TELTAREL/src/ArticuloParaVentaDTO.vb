''' <summary>
''' Sale item data carries average cost instead of last cost, plus scale and kit flags that purchase
''' data lacks.
''' </summary>
Public Class ArticuloParaVentaDTO
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property CostoPromedio As Decimal
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String
    Public Property UnidadAltId As Integer
    Public Property UnidadAltCodigo As String
    Public Property FactorConversion As Decimal
    'El artículo se vende por báscula.
    Public Property RequiereBascula As Boolean
    'El artículo es un kit.
    Public Property EsKit As Boolean
End Class
