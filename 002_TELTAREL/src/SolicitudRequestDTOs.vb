''' <summary>
''' Internal property bags without logic: the creation request names a target by Entidad and
''' EntidadId and carries old and new values as strings, while the rejection request holds only
''' MotivoRechazo.
''' </summary>
Friend Class CrearSolicitudRequestDTO
    Public Property SucursalId As Integer
    Public Property TipoOperacionCodigo As String
    Public Property Motivo As String
    Public Property Entidad As String
    Public Property EntidadId As String
    Public Property ValorOriginal As String
    Public Property ValorNuevo As String
    Public Property Detalle As String
End Class
Friend Class RechazarSolicitudRequestDTO
    Public Property MotivoRechazo As String
End Class
