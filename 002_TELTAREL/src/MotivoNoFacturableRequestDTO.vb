''' <summary>
''' Carries a list of ArticuloIds plus optional ClienteId and SucursalId.
''' </summary>
Friend Class MotivoNoFacturableRequestDTO
    Public Property ArticuloIds As List(Of Integer)
    Public Property ClienteId As Integer?
    Public Property SucursalId As Integer?
End Class
