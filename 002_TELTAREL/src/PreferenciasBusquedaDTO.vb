''' <summary>
''' DTO para preferencias de búsqueda del usuario.
''' </summary>
Friend Class PreferenciasBusquedaDTO
    ''' <summary>
    ''' Defaults to False when the field is absent from the payload.
    ''' </summary>
    Public Property SoloConSaldoPorDefecto As Boolean
End Class
