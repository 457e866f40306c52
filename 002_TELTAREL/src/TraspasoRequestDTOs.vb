''' <summary>
''' Request bodies for a transfer chain between almacenes, with no behavior of their own. Each step
''' after the first points back to an earlier record by a Long id. Surtido points to SolicitudId,
''' recepcion and regreso point to SurtidoId, devolucion points to RecepcionId, and closing points
''' to SolicitudId again. Every class except CerrarSolicitudRequestDTO also carries SucursalId,
''' UsuarioId, Observaciones and Rama.
''' </summary>
Friend Class CrearSolicitudTraspasoRequestDTO
    Public Property AlmacenSolicitanteId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Lineas is never initialized here, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Lineas As List(Of LineaSolicitudTraspasoDTO)
    Public Property Observaciones As String
    Public Property Rama As String
End Class

Friend Class RegistrarSurtidoRequestDTO
    Public Property AlmacenSurtidorId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property SolicitudId As Long
    Public Property Lineas As List(Of LineaSurtidoTraspasoDTO)
    Public Property Observaciones As String
    Public Property Rama As String
End Class

Friend Class RegistrarRecepcionRequestDTO
    Public Property AlmacenReceptorId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property SurtidoId As Long
    Public Property Lineas As List(Of LineaRecepcionTraspasoDTO)
    Public Property Observaciones As String
    Public Property Rama As String
End Class

''' <summary>
''' Unlike the other steps, regreso names no almacen id and adds MotivoIncidencia to describe the
''' problem.
''' </summary>
Friend Class RegistrarRegresoRequestDTO
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property SurtidoId As Long
    Public Property Lineas As List(Of LineaRegresoTraspasoDTO)
    Public Property MotivoIncidencia As String
    Public Property Observaciones As String
    Public Property Rama As String
End Class

Friend Class RegistrarDevolucionTraspasoRequestDTO
    Public Property AlmacenDevuelveId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property RecepcionId As Long
    Public Property Lineas As List(Of LineaDevolucionTraspasoDTO)
    Public Property Observaciones As String
    Public Property Rama As String
End Class

''' <summary>
''' Closing needs only the solicitud, the user and a reason, with no sucursal, lines or Rama.
''' </summary>
Friend Class CerrarSolicitudRequestDTO
    Public Property SolicitudId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
