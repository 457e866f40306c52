''' <summary>
''' Returns raw image bytes in Contenido; the array is Nothing until assigned.
''' </summary>
Class ImagenResponseDTO
    Property Contenido As Byte()
End Class
