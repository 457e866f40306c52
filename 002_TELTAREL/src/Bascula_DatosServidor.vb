''' <summary>
''' DTO de configuración de bascula en servidor.
''' </summary>
Public Class BasculaServidorConfigDTO
    ''' <summary>
    ''' Defaults for a new instance: empty port, 9600 baud, Torrey protocol, caja 0.
    ''' </summary>
    Public Property Puerto As String = ""
    Public Property BaudRate As Integer = 9600
    Public Property Protocolo As String = "Torrey"
    Public Property CajaId As Integer = 0
End Class

''' <summary>
''' DTO de estado de bascula en servidor.
''' </summary>
Public Class BasculaServidorEstadoDTO
#Region "Propiedades"
    ''' <summary> Indica si hay configuración persistida (puerto + baudrate). </summary>
    Public Property Configurada As Boolean

    ''' <summary> Indica si la báscula está conectada actualmente. </summary>
    Public Property Conectada As Boolean

    ''' <summary> Puerto COM actual (si hay) </summary>
    Public Property Puerto As String

    ''' <summary> BaudRate actual (si hay) </summary>
    Public Property BaudRate As Integer

    ''' <summary> Protocolo actual </summary>
    Public Property Protocolo As String

    ''' <summary> Caja activa para la sesión </summary>
    Public Property CajaId As Integer

    ''' <summary> Lista de puertos disponibles en el servidor. </summary>
    Public Property PuertosDisponibles As List(Of String)

    ''' <summary> Ruta del config usada por el servidor. </summary>
    Public Property RutaConfiguracion As String

    ''' <summary> Mensaje de advertencia devuelto por el servidor. </summary>
    Public Property Advertencia As String
#End Region
End Class

''' <summary>
''' DTO de lectura de peso (servidor).
''' </summary>
Public Class PesoBasculaDTO
    ''' <summary>
    ''' Peso and Estable belong to the same reading.
    ''' </summary>
    Public Property Peso As Decimal
    Public Property Estable As Boolean
End Class

''' <summary>
''' DTO para trabajos de impresión de la cola.
''' </summary>
Friend Class TrabajoImpresionClienteDTO
    Public Property Impresora As String = ""
    Public Property Id As Integer
    Public Property Documento As String = ""
    ''' <summary>
    ''' Nullable, so a job may have no send time.
    ''' </summary>
    Public Property Enviado As DateTime?
    Public Property Estado As String = ""
End Class

''' <summary>
''' DTO contenedor para jobs de la cola.
''' </summary>
Friend Class ColaImpresionRespuestaDTO
    Public Property Windows As Boolean
    ''' <summary>
    ''' Starts as an empty list, so a newly built instance can be enumerated without a null check.
    ''' </summary>
    Public Property Trabajos As New List(Of TrabajoImpresionClienteDTO)
End Class

''' <summary>
''' DTO genérico para acciones simples sobre trabajos.
''' </summary>
Friend Class ResultadoSimpleRespuestaColaDTO
    Public Property Exito As Boolean
    Public Property Mensaje As String = ""
End Class

''' <summary>
''' DTO de impresora elegida e impresoras disponibles en el servidor.
''' </summary>
Friend Class ImpresoraServidorRespuestaDTO
    Public Property Elegida As String
    Public Property ElegidaHojas As String
    ''' <summary>
    ''' Not initialized here, unlike the queue's job list, so a new instance holds Nothing until it
    ''' is filled.
    ''' </summary>
    Public Property Disponibles As List(Of String)
    Public Property RutaConfiguracion As String
End Class

''' <summary>
''' DTO de respuesta al guardar una caja.
''' </summary>
Friend Class GuardarCajaResponseDTO
    Public Property Id As Integer
    ''' <summary>
    ''' Comes back together with the Id in the same save response.
    ''' </summary>
    Public Property Duplicado As Boolean
End Class

''' <summary>
''' DTO de request para definir cuenta contable de una familia.
''' </summary>
Friend Class CuentaFamiliaGastoRequestDTO
    ''' <summary>
    ''' Nullable, so the request can carry no account for the family.
    ''' </summary>
    Public Property CuentaContableId As Integer?
End Class

''' <summary>
''' DTO de request para guardar/actualizar un concepto de gasto.
''' </summary>
Friend Class GuardarConceptoGastoRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property CuentaContableId As Integer?
    Public Property Activo As Boolean
    Public Property RequiereAutorizacion As Boolean
    ''' <summary>
    ''' Nullable, so a concept can carry no limit at all, which is distinct from a limit of zero.
    ''' </summary>
    Public Property MontoMaximoSinAutorizacion As Decimal?
    Public Property NomConceptoId As Integer?
    Public Property NomModalidad As String
    Public Property FamiliaId As Integer?
    ''' <summary>
    ''' Long?, unlike the Integer ids used elsewhere in these requests.
    ''' </summary>
    Public Property CajaSesionId As Long?
End Class

''' <summary>
''' DTO de request para guardar/actualizar una familia de gastos.
''' </summary>
Friend Class GuardarFamiliaGastoRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property CuentaEnUtilidad As Boolean
    Public Property RequiereEmpleado As Boolean
    Public Property EmpleadoObligatorio As Boolean
    Public Property Activo As Boolean
End Class

''' <summary>
''' DTO de reglas de autorización de conceptos de gasto.
''' </summary>
Friend Class ReglasAutorizacionConceptoDTO
    Public Property RequiereSiempre As Boolean
    ''' <summary>
    ''' Nullable, so no amount is distinct from an amount of zero.
    ''' </summary>
    Public Property MontoMaximo As Decimal?
End Class

''' <summary>
''' DTO de request para guardar/actualizar una cuenta contable.
''' </summary>
Friend Class GuardarCuentaContableRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Naturaleza As String
    Public Property TipoCuenta As String
    Public Property AceptaMovimientos As Boolean
    Public Property CodigoAgrupadorSat As String
    Public Property ParentId As Integer?
    Public Property Activo As Boolean
End Class

''' <summary>
''' DTO de request para guardar/actualizar un repositorio.
''' </summary>
Friend Class GuardarRepositorioRequestDTO
    Public Property Id As Integer
    Public Property EmpresaId As Integer
    Public Property SucursalId As Integer?
    Public Property Tipo As String
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property CuentaContableId As Integer?
    Public Property MonedaId As Integer
    Public Property ResponsableUsuarioId As Integer?
    Public Property Activo As Boolean
    Public Property EntregaARepositorioId As Integer?
    Public Property EntregaAProveedorId As Integer?
    ''' <summary>
    ''' Nullable, so Nothing is a third state apart from False; the same holds for the same flag on
    ''' the access request.
    ''' </summary>
    Public Property SoloResponsableSaca As Boolean?
End Class

''' <summary>
''' DTO de request para guardar/actualizar accesos de usuarios al repositorio.
''' </summary>
Friend Class AccesoRepositorioRequestDTO
    Public Property ResponsableUsuarioId As Integer?
    Public Property SoloResponsableSaca As Boolean?
    ''' <summary>
    ''' Not initialized here, so a new instance holds Nothing rather than an empty list, for both
    ''' Autorizados and Lectores.
    ''' </summary>
    Public Property Autorizados As List(Of Integer)
    Public Property Lectores As List(Of Integer)
    Public Property UsuarioId As Integer
End Class

''' <summary>
''' DTO de request para entregar efectivo entre repositorios.
''' </summary>
Friend Class EntregarEfectivoRequestDTO
    Public Property RepositorioOrigenId As Integer
    ''' <summary>
    ''' Decimal keeps amounts such as 0.10 exact, where Double would round in binary.
    ''' </summary>
    Public Property Importe As Decimal
    Public Property UsuarioId As Integer
    Public Property Concepto As String
End Class

''' <summary>
''' DTO de request para eliminar una cuenta contable.
''' </summary>
Friend Class EliminarCuentaContableRequestDTO
    Public Property Id As Integer
End Class
