''' <summary>
''' Holds one line's article id, an optional (nullable) unit id, a quantity, a unit cost and a
''' description, with no logic or validation.
''' </summary>
Public Class LineaMovimientoInventarioDTO
    Public Property ArticuloId As Integer
    Public Property UnidadId As Integer?
    Public Property Cantidad As Decimal
    Public Property CostoUnitario As Decimal
    Public Property Descripcion As String
End Class
