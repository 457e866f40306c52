''' <summary>
''' Holds one ArticuloId with a Decimal CantidadRecibida and CostoMaquilaUnitario, plus AlmacenPtId,
''' UsuarioId, Observaciones and a Consumo list of LineaConsumoMaquilaDTO. UnidadId and OrdenId are
''' nullable.
''' </summary>
Class RegistrarRecepcionMaquilaRequestDTO
    Public Property MaquiladorId As Integer
    Public Property ArticuloId As Integer
    Public Property CantidadRecibida As Decimal
    Public Property AlmacenPtId As Integer
    Public Property CostoMaquilaUnitario As Decimal
    Public Property Consumo As List(Of LineaConsumoMaquilaDTO)
    Public Property UsuarioId As Integer
    Public Property Observaciones As String
    Public Property UnidadId As Integer?
    Public Property OrdenId As Integer?
    Public Property Presentacion As String
End Class
