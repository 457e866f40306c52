''' <summary>
''' Describes one movement with MaquiladorId, AlmacenDestinoId, UsuarioId, Observaciones and
''' LineaMaterialMaquilaDTO lines; OrdenId is nullable.
''' </summary>
Class RegistrarDevolucionMaquilaRequestDTO
    Public Property MaquiladorId As Integer
    Public Property AlmacenDestinoId As Integer
    Public Property Lineas As List(Of LineaMaterialMaquilaDTO)
    Public Property UsuarioId As Integer
    Public Property Observaciones As String
    Public Property OrdenId As Integer?
End Class
