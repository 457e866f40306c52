''' <summary>
''' Nullable SucursalId and CajaSesionId may be absent; AccesoTodasSucursales and Activo are plain
''' Booleans defaulting to False.
''' </summary>
Friend Class GuardarSurtidorRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property SucursalId As Integer?
    Public Property AccesoTodasSucursales As Boolean
    Public Property Activo As Boolean
    Public Property CajaSesionId As Long?
End Class
