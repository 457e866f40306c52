''' <summary>
''' Has the same shape as RegistrarDevolucionMaquilaRequestDTO, except that AlmacenOrigenId takes
''' the place of AlmacenDestinoId.
''' </summary>
Class RegistrarEnvioMaquilaRequestDTO
    Public Property MaquiladorId As Integer
    Public Property AlmacenOrigenId As Integer
    Public Property Lineas As List(Of LineaMaterialMaquilaDTO)
    Public Property UsuarioId As Integer
    Public Property Observaciones As String
    Public Property OrdenId As Integer?
End Class
