''' <summary>
''' Plain data holders with auto-properties and no logic, grouping a request's status, a Boolean
''' result with a text field, and a generation number paired with a list of pending entries.
''' </summary>
Public Class SolicitudEstadoDTO
    Public Property Id As Long
    Public Property Estado As String
    Public Property TipoOperacionCodigo As String
    Public Property Motivo As String
    Public Property FechaSolicitud As DateTime
    ''' <summary>
    ''' Nullable, so Nothing is allowed; check HasValue before reading Value.
    ''' </summary>
    Public Property FechaResolucion As DateTime?
    Public Property UsuarioAutorizoId As Integer?
    Public Property UsuarioAutorizoNombre As String
End Class

Public Class ConsumoSolicitudDTO
    Public Property Valor As Boolean
    Public Property Ficha As String
End Class

Public Class EsperaSolicitudesDTO
    Public Property Generacion As Long
    ''' <summary>
    ''' Never initialized here, so it stays Nothing until assigned.
    ''' </summary>
    Public Property Pendientes As List(Of SolicitudPendienteDTO)
End Class

Public Class SolicitudPendienteDTO
    Public Property Id As Long
    Public Property UsuarioSolicitoNombre As String
    Public Property SucursalNombre As String
    Public Property TipoOperacionCodigo As String
    Public Property TipoOperacionDescripcion As String
    Public Property Motivo As String
    Public Property FechaSolicitud As DateTime
End Class
