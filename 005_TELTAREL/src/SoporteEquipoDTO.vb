Imports System.Text.Json.Serialization

''' <summary>
''' Equipo al que soporte puede abrir acceso remoto.
''' </summary>
Public Class SoporteEquipoDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property Host As String = ""
    ''' <summary>
    ''' Defaults to 5900 when no port is given.
    ''' </summary>
    Public Property Puerto As Integer = 5900
    Public Property TieneClave As Boolean    ' solo indica que hay clave; la clave real no sale al cliente
    Public Property Activo As Boolean = True
    Public Property Reportado As Boolean
End Class

''' <summary>
''' Reporte de un equipo hacia soporte: nombre, puerto y clave de acceso que conoce el servicio.
''' </summary>
Public Class ReportarSoporteEquipoDTO
    Public Property Nombre As String = ""
    ''' <summary>
    ''' Defaults to 5900 when the report omits the port.
    ''' </summary>
    Public Property Puerto As Integer = 5900
    Public Property Clave As String = ""    ' el servicio si la conoce (es su sesion); el cliente no
End Class

''' <summary>
''' Clave de acceso de un equipo.
''' </summary>
Public Class ClaveSoporteDTO
    Public Property Equipo As String = ""    ' <host>:<puerto>
    ''' <summary>
    ''' Carries the real key, unlike SoporteEquipoDTO, which only exposes TieneClave.
    ''' </summary>
    Public Property Clave As String = ""
End Class
