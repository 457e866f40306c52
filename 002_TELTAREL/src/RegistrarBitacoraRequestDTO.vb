''' <summary>
''' Carries four strings describing an action on an entity: Accion, Entidad, EntidadId, Detalle.
''' </summary>
Class RegistrarBitacoraRequestDTO
    Property Accion As String
    Property Entidad As String
    Property EntidadId As String
    Property Detalle As String
End Class
