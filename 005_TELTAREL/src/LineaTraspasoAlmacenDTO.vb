''' <summary>
''' Holds an article id, a quantity, the EnKg flag and an optional (nullable) unit id, with no logic
''' or validation.
''' </summary>
Public Class LineaTraspasoAlmacenDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property EnKg As Boolean
    Public Property UnidadId As Integer?
End Class
