''' <summary>
''' Holds raw image content as a byte array returned in a response.
''' </summary>
Friend Class ContenidoImagenResponseDTO
    Public Property Contenido As Byte()
End Class
