'-----------------------------------------------------------
'  MODELOS  (JSON idéntico al contrato de la API)
'-----------------------------------------------------------
Public Class SolicitudRelojDTO
    Public Property Accion As String = "sincronizar"
    Public Property RelojId As Integer
    Public Property Ip As String
    Public Property Puerto As Integer = BuscarRelojesRedPos.PuertoZk
    Public Property MachineNumber As Integer = 1
    Public Property Corte As DateTime
    ''' <summary>
    ''' Starts as an empty list, so the request always serializes the field even when nothing is
    ''' added.
    ''' </summary>
    Public Property NumerosSinFoto As New List(Of String)()
End Class

Public Class FotoRelojDTO
    ''' <summary>
    ''' Kept as text here, while EmpleadoRelojDTO holds NumeroChecada as Integer, so matching a
    ''' photo to an employee needs a conversion.
    ''' </summary>
    Public Property NumeroChecada As String
    Public Property Datos As Byte()        ' se serializa a base64 automáticamente
End Class

Public Class RespuestaRelojDTO
    Public Property Ok As Boolean
    Public Property Conecto As Boolean
    Public Property [Error] As String = ""
    'Diagnostico del descargador remoto: temporal, para comparar con el local.
    Public Property Diagnostico As String = ""
    Public Property DiagnosticoFotos As String = ""

    ''' <summary>
    ''' These lists start empty, so callers can iterate them even when the response omits them.
    ''' </summary>
    Public Property Checadas As New List(Of LecturaRelojDTO)
    Public Property Empleados As New List(Of EmpleadoRelojDTO)
    Public Property Fotos As New List(Of FotoRelojDTO)
    ' Hora real del reloj (leída en el servidor del agente). Si HoraAjustada,
    ' el reloj se corrigió a la hora del sistema.
    Public Property HoraReloj As DateTime?
    Public Property HoraAjustada As Boolean
    Public Property Serial As String = ""
End Class
