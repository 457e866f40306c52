''' <summary>
''' Wraps a single Contenido string; no other fields or logic.
''' </summary>
Friend Class RespuestaSatRequestDTO
    Public Property Contenido As String
End Class
