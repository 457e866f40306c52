''' <summary>
''' Requests for a physical count: starting one over an almacen with optional LineaIds,
''' Clasificaciones and ArticuloIds lists, recording a count against a marbete, and resolving a
''' marbete to a final quantity. A one-field response returns the count status.
''' </summary>
Public Class IniciarInventarioFisicoRequestDTO
    Public Property AlmacenId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property Observaciones As String
    Public Property Tipo As String
    Public Property ConteosRequeridos As Integer
    Public Property LineaIds As List(Of Integer)
    Public Property Clasificaciones As List(Of String)
    Public Property Politica As String
    Public Property ArticuloIds As List(Of Integer)
    Public Property BloqueaMovimientos As Boolean
End Class

Public Class RegistrarConteoRequestDTO
    Public Property MarbeteId As Long
    Public Property Cantidad As Decimal
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' ContadorId is nullable, so a count can be recorded without one.
    ''' </summary>
    Public Property ContadorId As Integer?
    Public Property Observaciones As String
    Public Property Ubicacion As String
    Public Property OtraUbicacion As Boolean
    Public Property CapturadoEnPeso As Boolean
End Class

Public Class EstatusConteoResponseDTO
    Public Property Estatus As String
End Class

Public Class ResolverMarbeteRequestDTO
    Public Property MarbeteId As Long
    Public Property CantidadFinal As Decimal
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
