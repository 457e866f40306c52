''' <summary>
''' Public shapes for registering, describing and removing counters and temporary counting helpers.
''' Nothing here validates or converts the values.
''' </summary>
Public Class ContadorRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Telefono As String
    Public Property Identificacion As String
    Public Property Observaciones As String
    Public Property Activo As Boolean
    ''' <summary>
    ''' UsuarioId and both validity dates are nullable, so an omitted value stays Nothing rather
    ''' than defaulting to zero or the minimum date.
    ''' </summary>
    Public Property UsuarioId As Integer?
    Public Property EsTemporal As Boolean
    Public Property VigenciaDesde As Date?
    Public Property VigenciaHasta As Date?
    Public Property AlmacenIds As List(Of Integer)
End Class

Public Class AltaContadorUsuarioRequestDTO
    Public Property UsuarioId As Integer
End Class

Public Class AltaAyudanteConteoRequestDTO
    Public Property Nombre As String
    Public Property Usuario As String
    Public Property Password As String
    Public Property VigenciaHasta As Date
    Public Property AlmacenIds As List(Of Integer)
End Class
Public Class BajaAyudanteConteoRequestDTO
    Public Property ContadorId As Integer
End Class
