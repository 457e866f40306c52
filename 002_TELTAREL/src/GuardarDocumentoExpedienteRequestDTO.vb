''' <summary>
''' Wraps a RhEmpleadoDocumentoDTO and a RhArchivoDTO together in one object.
''' </summary>
Class GuardarDocumentoExpedienteRequestDTO

    Public Property Documento As RhEmpleadoDocumentoDTO
    Public Property Archivo As RhArchivoDTO

End Class
