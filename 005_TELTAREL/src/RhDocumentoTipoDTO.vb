''' <summary>Catalogo de documentos del expediente RH.</summary>
Public Class RhDocumentoTipoDTO
    Public Property Id As Integer
    Public Property Clave As String
    Public Property Nombre As String
    Public Property Obligatorio As Boolean
    Public Property Vence As Boolean
    ''' <summary>
    ''' Starts at 30 on every new instance, whether or not Vence is set, so a type that never
    ''' expires still carries this value.
    ''' </summary>
    Public Property DiasAlerta As Integer = 30
    ''' <summary>
    ''' New catalog entries start active unless the caller clears this.
    ''' </summary>
    Public Property Activo As Boolean = True
End Class

''' <summary>Cedula de un documento de un empleado.</summary>
Public Class RhEmpleadoDocumentoDTO
    Public Property Id As Integer
    Public Property EmpleadoId As Integer
    Public Property DocumentoTipoId As Integer
    Public Property FechaEmision As Date?
    ''' <summary>
    ''' Both dates are nullable, and nothing here requires expiry to fall after emission.
    ''' </summary>
    Public Property FechaVencimiento As Date?
    ''' <summary>
    ''' New records start as PENDIENTE; this class checks no other state values.
    ''' </summary>
    Public Property Estado As String = "PENDIENTE"
    Public Property Observaciones As String
End Class

''' <summary>Archivo con su contenido en base64.</summary>
Public Class RhArchivoDTO
    Public Property Nombre As String
    Public Property ContenidoBase64 As String
    Public Property Bytes As Integer
    Public Property HashSha256 As String
End Class
