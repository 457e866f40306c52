''' <summary>Solicitud de activación de sitio (instalar rol central/sucursal).</summary>
Public Class ActivarSitioRequestDTO
    ''' <summary>Código físico del sitio — identifica a la instalación.</summary>
    Property Codigo As String = ""
    ''' <summary>Alias visible.</summary>
    Property Nombre As String = ""
    ''' <summary>True cuando el rol es central; false cuando es sucursal.</summary>
    Property EsCentral As Boolean
    ''' <summary>Bloque del negocio del lado central, en cualquiera de los dos roles.</summary>
    Property BloqueId As Integer
    ''' <summary>Dirección del central (para sucursal). Vacía cuando el rol es central.</summary>
    Property UrlCentral As String = ""
    Property EmpresaId As Integer
    Property Sucursales As List(Of Integer)
    Property Reemplazar As Boolean
End Class

''' <summary>Resultado del cambio de rol.</summary>
Public Class ActivarSitioResponseDTO
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Property Codigo As String = ""
End Class

''' <summary>Captura el nombre y acceso del central.</summary>
Public Class ConfigurarCentralRequestDTO
    ''' <summary>
    ''' Codigo and Nombre have defaults; Url and Token start empty, never Nothing.
    ''' </summary>
    Property Codigo As String = "CENTRAL"
    Property Nombre As String = "Central"
    Property Url As String = ""
    Property Token As String = ""
End Class

''' <summary>Empuje manual de precios a un sitio suscrito desde Empresas Suscritas.</summary>
Public Class EmpujarPreciosRequestDTO
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Property SitioCodigo As String = ""
End Class

''' <summary>
''' Sitio has no default and starts as Nothing, while Sucursales starts as an empty list.
''' </summary>
Public Class RegistrarSitioRequestDTO
    ''' <summary>Datos del sitio que solicita el alta.</summary>
    Property Sitio As SitioSyncDTO
    ''' <summary>IDs de las sucursales que quedarán en el alcance del sitio.</summary>
    Property Sucursales As New List(Of Integer)
    ''' <summary>Sucursal cuya tarifa de precios se publica al sitio en el primer envío.</summary>
    Property SucursalFuentePrecios As Integer
End Class

Public Class RegistrarSitioResponseDTO
    ''' <summary>Código único asignado por el central al sitio.</summary>
    Property Token As String = ""
End Class

''' <summary>
''' Renglones starts as an empty list, so an unfilled request carries zero rows.
''' </summary>
Public Class EvaluarPreciosRequestDTO
    Property Renglones As New List(Of RenglonPrecioDTO)
End Class
