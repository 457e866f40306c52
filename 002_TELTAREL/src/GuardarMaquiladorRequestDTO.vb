''' <summary>
''' Holds ids, a Decimal CostoMaquilaDefault and ToleranciaVariacionPct, and AplicaIva and Activo
''' flags. UnidadCobroId and ImpuestoId are nullable, so either may be Nothing.
''' </summary>
Class GuardarMaquiladorRequestDTO
    Public Property Id As Integer
    Public Property ProveedorId As Integer
    Public Property AlmacenId As Integer
    Public Property SucursalId As Integer
    Public Property CostoMaquilaDefault As Decimal
    Public Property UnidadCobroId As Integer?
    Public Property AplicaIva As Boolean
    Public Property ImpuestoId As Integer?
    Public Property ToleranciaVariacionPct As Decimal
    Public Property Observaciones As String
    Public Property Activo As Boolean
End Class
