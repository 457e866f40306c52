''' <summary>
''' Plain data containers with no behaviour: five classes whose public properties carry defaults so
''' text properties start as strings rather than Nothing, while nullable Integer and DateTime
''' properties let an absent value stay distinct from zero or a default date.
''' </summary>
Public Class TurnoServicioDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Prefijo As String = ""
    Public Property Nombre As String = ""
    Public Property Tipo As String = "NORMAL"
    Public Property Prioridad As Integer
    Public Property Activo As Boolean = True
End Class

Public Class TurnoPuestoDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Nombre As String = ""
    Public Property UsuarioId As Integer?
    ''' <summary>
    ''' Held as one string, empty by default; nothing in this class splits or checks it.
    ''' </summary>
    Public Property Servicios As String = ""
    Public Property Activo As Boolean = True
End Class

Public Class TurnoBotonDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property Accion As String = "SACAR"
    Public Property ServicioId As Integer?
    Public Property PuestoId As Integer?
    Public Property Activo As Boolean = True
    Public Property UltimoUso As DateTime?
End Class

Public Class TurnoDTO
    ''' <summary>
    ''' Declared Long, unlike the Integer identifiers of the other classes.
    ''' </summary>
    Public Property Id As Long
    Public Property SucursalId As Integer
    Public Property ServicioId As Integer
    Public Property Tipo As String = ""
    Public Property Codigo As String = ""
    Public Property Estado As String = ""
    Public Property PuestoId As Integer?
    Public Property Puesto As String = ""
    Public Property Origen As String = ""
    Public Property Nota As String = ""
    Public Property Creado As DateTime
    Public Property Llamado As DateTime?
    Public Property Inicio As DateTime?
    Public Property Fin As DateTime?
    Public Property Delante As Integer
End Class

Public Class TurnosPantallaDTO
    Public Property SucursalId As Integer
    ''' <summary>
    ''' No initializer, so it starts False, unlike the Activo properties above that start True.
    ''' </summary>
    Public Property Activo As Boolean
    Public Property ImprimeTicket As Boolean
    ''' <summary>
    ''' Each list is created per instance, so a new object can be filled without a null check,
    ''' though the setters still accept Nothing.
    ''' </summary>
    Public Property EnAtencion As New List(Of TurnoDTO)()
    Public Property Siguientes As New List(Of TurnoDTO)()
    Public Property EnSurtido As New List(Of TurnoDTO)()
    Public Property EnEspera As Integer
    Public Property Atendidos As Integer
End Class
