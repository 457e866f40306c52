' Request bodies for moving stock between warehouses: a request raised by a warehouse, a direct
' send from an origin to a destination, a fulfilment registered against a request id, and a
' reception or a return registered against a fulfilment id. Each carries the acting user, line
' items and observations. All of them except the direct send also carry a branch id and Rama. The
' classes only hold data, and no property is validated here.
Imports System
Imports System.Collections.Generic
Namespace TELTAREL
Public Class CrearSolicitudTraspasoRequestDTO

    Public Property AlmacenSolicitanteId As Integer

    Public Property SucursalId As Integer

    Public Property UsuarioId As Integer

    Public Property Lineas As List(Of LineaSolicitudTraspasoDTO)

    Public Property Observaciones As String

    Public Property Rama As String

End Class

''' <summary>
''' The direct send names both warehouses and carries no request or fulfilment id, and it reuses the
''' request line type for its items.
''' </summary>
Public Class EnvioDirectoTraspasoRequestDTO
    Public Property AlmacenOrigenId As Integer
    Public Property AlmacenDestinoId As Integer
    Public Property UsuarioId As Integer
    Public Property Lineas As List(Of LineaSolicitudTraspasoDTO)
    Public Property Observaciones As String
End Class

Public Class RegistrarSurtidoRequestDTO

    Public Property AlmacenSurtidorId As Integer

    Public Property SucursalId As Integer

    Public Property UsuarioId As Integer

    ''' <summary>
    ''' SolicitudId is a Long, unlike the Integer warehouse and user ids, and it links this
    ''' fulfilment to the request it serves.
    ''' </summary>
    Public Property SolicitudId As Long

    Public Property Lineas As List(Of LineaSurtidoTraspasoDTO)

    Public Property Observaciones As String
    Public Property Rama As String

End Class


' -- Recepción --

Public Class RegistrarRecepcionRequestDTO

    Public Property AlmacenReceptorId As Integer

    Public Property SucursalId As Integer

    Public Property UsuarioId As Integer

    ''' <summary>
    ''' SurtidoId ties the reception to an earlier fulfilment rather than to the original request.
    ''' </summary>
    Public Property SurtidoId As Long

    Public Property Lineas As List(Of LineaRecepcionTraspasoDTO)

    Public Property Observaciones As String
    Public Property Rama As String

End Class

Public Class RegistrarRegresoRequestDTO
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Like a reception, a return points at a fulfilment, and it adds MotivoIncidencia for the
    ''' reason behind the incident.
    ''' </summary>
    Public Property SurtidoId As Long
    Public Property Lineas As List(Of LineaRegresoTraspasoDTO)
    Public Property MotivoIncidencia As String
    Public Property Observaciones As String
    Public Property Rama As String
End Class
End Namespace
