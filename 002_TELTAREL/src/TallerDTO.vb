''' <summary>
''' Property-only request shapes for workshop orders: registering one with its lines and an optional
''' external provider or workshop, cancelling one with a reason, and moving one to a new status
''' given as a string.
''' </summary>
Friend Class RegistrarOrdenTallerRequestDTO
    Public Property VehiculoId As Integer
    ''' <summary>
    ''' The nullable ids for driver, provider, external workshop and shipment can be left out, since
    ''' Nothing means not supplied, while plain Integer fields fall back to 0.
    ''' </summary>
    Public Property ChoferId As Integer?
    Public Property SucursalId As Integer
    Public Property AlmacenRefaccionesId As Integer
    Public Property Kilometraje As Decimal
    Public Property DescripcionServicio As String
    Public Property Lineas As List(Of LineaOrdenTallerDTO)
    Public Property Observaciones As String
    Public Property UsuarioId As Integer
    Public Property ProveedorId As Integer?
    Public Property CostoServicioExterno As Decimal
    ''' <summary>
    ''' This flag defaults to True, so a caller that never sets it asks for immediate application.
    ''' </summary>
    Public Property AplicarInmediato As Boolean = True
    Public Property TallerExternoId As Integer?
    Public Property EmbarqueId As Integer?
End Class

Friend Class CancelarOrdenTallerRequestDTO
    Public Property OrdenId As Integer
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class

Friend Class EstatusOrdenTallerRequestDTO
    Public Property OrdenId As Integer
    ''' <summary>
    ''' NuevoEstatus is a free string, and no set of allowed values is enforced here.
    ''' </summary>
    Public Property NuevoEstatus As String
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
