' Request bodies bound from JSON by the authorization-request endpoints: one carries the fields of
' a new request, the other an optional rejection reason.
Namespace TELTAREL
Public Class CrearSolicitudRequestDTO
    Public Property SucursalId As Integer
    Public Property TipoOperacionCodigo As String
    Public Property Motivo As String
    Public Property Entidad As String
    Public Property EntidadId As String
    Public Property ValorOriginal As String
    Public Property ValorNuevo As String
    Public Property Detalle As String
End Class

Public Class RechazarSolicitudRequestDTO
    Public Property MotivoRechazo As String
End Class
End Namespace
