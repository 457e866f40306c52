''' <summary>
''' Plain data carriers for the fingerprint-clock integration: a clock's connection settings, one
''' punch read from a clock, per-clock and batch sync results, helper availability, and a clock-time
''' check or adjustment. They hold no logic; their defaults let a freshly built object be used at
''' once, with text fields starting as "" and lists already created, so callers fill only what they
''' learn and the rest still reports cleanly.
''' </summary>
Public Class RelojDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Ip As String
    ''' <summary>
    ''' Unless set, a clock uses BuscarRelojesRedPos.PuertoZk as its port and machine number 1, is
    ''' active, and has type "RED".
    ''' </summary>
    Public Property Puerto As Integer = BuscarRelojesRedPos.PuertoZk
    Public Property Serial As String
    Public Property SucursalId As Integer?
    Public Property MachineNumber As Integer = 1
    Public Property Activo As Boolean = True
    Public Property UsaAdms As Boolean
    Public Property TipoChecador As String = "RED"
End Class

Public Class LecturaRelojDTO
    Public Property RelojId As Integer
    Public Property NumeroChecada As String
    Public Property FechaHora As DateTime
    Public Property TipoMarca As Integer
    Public Property VerifyMode As Integer
    Public Property WorkCode As Integer
End Class

Public Class ResultadoSincronizacionRelojDTO
    Public Property RelojId As Integer
    Public Property Reloj As String = ""
    Public Property Ok As Boolean
    Public Property Conecto As Boolean
    Public Property Mensaje As String = ""
    Public Property Leidas As Integer
    Public Property Insertados As Integer
    Public Property Duplicados As Integer
    Public Property Errores As Integer
    Public Property Padron As Integer
    Public Property FotosPedidas As Integer
    Public Property FotosGuardadas As Integer
    Public Property Diagnostico As String = ""
    Public Property DiagnosticoFotos As String = ""
    ''' <summary>
    ''' Left Nothing when no clock time came back.
    ''' </summary>
    Public Property HoraReloj As Date?
    ''' <summary>
    ''' Stamped when the object is created, so in a sync it holds the server time before the helper
    ''' ran, not when the clock answered.
    ''' </summary>
    Public Property HoraServidor As DateTime = DateTime.Now
    ''' <summary>
    ''' Starts as an empty list, so a result returned early still has a non-null detail list.
    ''' </summary>
    Public Property Detalle As List(Of ResultadoLecturaDTO) = New List(Of ResultadoLecturaDTO)()
End Class

Public Class ResultadoSincronizacionDTO
    Public Property Relojes As List(Of ResultadoSincronizacionRelojDTO) = New List(Of ResultadoSincronizacionRelojDTO)()
End Class

Public Class EstadoAgenteRelojDTO
    Public Property Disponible As Boolean
    Public Property Mensaje As String = ""
End Class

Public Class HoraRelojDTO
    Public Property Reloj As String = ""
    Public Property HoraReloj As Date?
    Public Property HoraServidor As DateTime = DateTime.Now
    Public Property Ajustada As Boolean
    Public Property Mensaje As String = ""
End Class
