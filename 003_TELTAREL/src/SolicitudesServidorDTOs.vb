Namespace TELTAREL
' Cuerpos de peticion que solo lee el servidor, con los miembros que leen sus endpoints.

''' <summary>Paquetes (zip en base64) de la descarga masiva del SAT por analizar.</summary>
Public Class AnalizarCfdiSatRequestDTO
    Public Property PaquetesBase64 As List(Of String)
    Public Property RfcPropio As String
End Class

''' <summary>Paquetes por guardar en el archivo de CFDI; con IdSolicitud cierra esa solicitud.</summary>
Public Class GuardarArchivoCfdiRequestDTO
    Public Property IdSolicitud As String
    Public Property PaquetesBase64 As List(Of String)
    Public Property RfcPropio As String
End Class

Public Class ConsultarEstatusArchivoRequestDTO
    Public Property Uuids As List(Of String)
End Class

Public Class CrearEmpresaRequestDTO
    Public Property Codigo As String
    Public Property Esquema As String
    Public Property RazonSocial As String
    Public Property Rfc As String
End Class

Public Class GuardarEstatusOrdenTallerRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Orden As Integer
    Public Property EstatusPrecedenteId As Integer?
    Public Property Activo As Boolean
End Class

Public Class GuardarTallerExternoRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property ProveedorId As Integer?
    Public Property Telefono As String
    Public Property Contacto As String
    Public Property Direccion As String
    Public Property Ciudad As String
    Public Property Estado As String
    Public Property CarreteraKm As String
    Public Property Especialidad As String
    Public Property AtiendeEnCarretera As Boolean
    Public Property Horario As String
    Public Property Observaciones As String
    Public Property Activo As Boolean
End Class

''' <summary>Lo que se conto al recibir un envio de dinero y, si no cuadra, el motivo.</summary>
Public Class RecibirEnvioRequestDTO
    Public Property Contado As Decimal
    Public Property Motivo As String
    Public Property UsuarioId As Integer
End Class
End Namespace
