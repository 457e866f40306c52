''' <summary>
''' Holds one time clock's settings. New instances default to port 4370, machine number 1, active,
''' and connection type "RED". SucursalId can stay Nothing.
''' </summary>
Public Class RelojDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Ip As String
    Public Property Puerto As Integer = 4370
    Public Property Serial As String
    Public Property SucursalId As Integer?
    Public Property MachineNumber As Integer = 1
    Public Property Activo As Boolean = True
    Public Property UsaAdms As Boolean
    ' Tipo de conexion del checador; por omision RED (TCP).
    Public Property TipoChecador As String = "RED"
End Class
