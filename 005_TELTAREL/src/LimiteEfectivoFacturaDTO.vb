''' <summary>
''' Carries company settings and license status between EmpresaConfigPos and its callers. Property
''' initializers give a new EmpresaConfiguracionDTO its defaults, while LicenciaEstadoDTO derives
''' Vencida from DiasRestantes.
''' </summary>
Public Class EmpresaConfiguracionDTO
    Public Property Nombre As String
    Public Property Direccion As String
    Public Property Telefono As String
    Public Property Rfc As String
    Public Property VersionLicencia As String
    Public Property EstadoLicencia As String
    Public Property SerieLicencia As String
    Public Property LimiteUsuarios As Integer
    Public Property LimiteEmpleados As Integer
    Public Property FacturamaUsuario As String
    Public Property FacturamaApiKey As String
    Public Property TieneFacturamaApiKey As Boolean
    Public Property FacturamaModo As String
    ''' <summary>
    ''' The defaults for decimals, date format and cash limit match the COALESCE fallbacks that
    ''' ObtenerConfiguracion applies to null columns.
    ''' </summary>
    Public Property DecimalesGeneral As Integer = 2
    Public Property FormatoFecha As String = "dd/MM/yyyy"
    Public Property LimiteEfectivoFactura As Decimal = 2000
    Public Property SustituirConFolioNuevo As Boolean = True
    Public Property DecimalesFiscal As Integer = 4
    Public Property BuscarSoloConSaldo As Boolean = False
    Public Property FechaVencimientoLicencia As DateTime?
    Public Property MargenModo As String = "VENTA"
End Class
'Estado de licencia POS
Public Class LicenciaEstadoDTO
    Public Property Estado As String 'EVALUACION/ACTIVA/GRACIA/VENCIDA
    Public Property VersionLicencia As String 'BASICA/EMPRENDEDOR/ESTANDAR/AVANZADO/CORPORATIVO
    Public Property VersionApp As String 'version del binario
    Public Property DiasRestantes As Integer?
    Public Property FechaVencimiento As DateTime?
    Public ReadOnly Property Vencida As Boolean
        Get
            ' Nothing counts as not expired, and zero (expiry is today) is still valid; only -1
            ' and below mean expired.
            Return DiasRestantes.HasValue AndAlso DiasRestantes.Value < 0
        End Get
    End Property
    ''' <summary>
    ''' ObtenerEstadoLicencia fills this only when Vencida is true, and sets it to 0 once
    ''' LicenciaPos.Apagada holds.
    ''' </summary>
    Public Property DiasParaApagar As Integer? 'Dias para apagar cuando la licencia esta vencida;
    'Nothing en los demas estados
End Class
''' <summary>
''' Wraps a single decimal limit with no rounding or range rule of its own; it is zero when unset.
''' </summary>
Public Class LimiteEfectivoFacturaDTO
    Public Property Limite As Decimal
End Class
