''' <summary>
''' Base class carrying the signature files as Base64 text plus the password for every request.
''' </summary>
Public Class FirmaSatRequestDTO
    Public Property CerBase64 As String
    Public Property KeyBase64 As String
    Public Property Contrasena As String
End Class

' Solicitar - acepta tambien los campos opcionales del SAT.
Public Class SolicitarDescargaSatRequestDTO
    Inherits FirmaSatRequestDTO
    ''' <summary>
    ''' Sent without zone or offset, so the Kind of these values is not carried.
    ''' </summary>
    Public Property Desde As DateTime
    Public Property Hasta As DateTime
    Public Property Emitidos As Boolean = True
    Public Property Tipo As String = "CFDI"
    ''' <summary>
    ''' Nothing gives "Vigente" for received requests. An empty string omits the filter.
    ''' </summary>
    Public Property EstadoComprobante As String
End Class

' Verificar - trae el IdSolicitud que devuelve la solicitud.
Public Class VerificarDescargaSatRequestDTO
    Inherits FirmaSatRequestDTO
    Public Property IdSolicitud As String
End Class

' Descargar - trae el IdPaquete que sale de la verificacion.
Public Class PaqueteDescargaSatRequestDTO
    Inherits FirmaSatRequestDTO
    Public Property IdPaquete As String
End Class
