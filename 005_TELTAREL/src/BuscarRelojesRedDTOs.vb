''' <summary>Networks to scan for clocks ("192.168.1.0/24, ..."); empty scans the server's own.</summary>
Public Class BuscarRedRequestDTO
    Public Property Redes As String
End Class

''' <summary>What a scan of the network found, with the message shown to the person.</summary>
Public Class ResultadoBuscarRedDTO
    Public Property Redes As String
    Public Property Revisadas As Integer
    Public Property SerialDisponible As Boolean
    Public Property Mensaje As String
    Public Property Hallazgos As New List(Of HallazgoRedDTO)
End Class

''' <summary>
''' One address that answered on a clock port. Estado: YA_REGISTRADO, CAMBIO_IP, IP_OTRO_EQUIPO or NUEVO.
''' </summary>
Public Class HallazgoRedDTO
    Public Property Ip As String
    Public Property Puerto As Integer
    Public Property Serial As String = ""
    Public Property Estado As String
    Public Property Texto As String
    Public Property RegistradoId As Integer
    Public Property RegistradoNombre As String
    Public Property RegistradoIp As String
    Public Property Candidatos As New List(Of RelojCandidatoDTO)
End Class

''' <summary>A registered clock that did not answer and may be the one found at a new address.</summary>
Public Class RelojCandidatoDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Ip As String
End Class

''' <summary>The new address (and serial when read) of a registered clock.</summary>
Public Class AplicarIpRequestDTO
    Public Property Ip As String
    Public Property Puerto As Integer
    Public Property Serial As String
End Class
