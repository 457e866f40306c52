''' <summary>
''' Nullable properties can stay Nothing, which
''' is a different value from 0 or False. Non-nullable ones such as SucursalId always carry a value,
''' 0 if never set.
''' </summary>
Public Class RegistrarVentaRequestDTO
    Public Property SurtidorId As Integer?
    Public Property FichaBajoCosto As String
    Public Property Apartar As Boolean?
    Public Property OrdenHermanaId As Long?
    Public Property FichaCambioPrecio As String
    Public Property GenPrecios As Long?
    Public Property TipoDocumentoCodigo As String
    Public Property SucursalId As Integer
    Public Property AlmacenId As Integer
    Public Property ClienteId As Integer?
    Public Property UsuarioId As Integer
    Public Property CajaSesionId As Long?
    Public Property MonedaId As Integer
    ''' <summary>
    ''' Lineas and Pagos start as Nothing rather than as empty lists, so code that loops over them
    ''' must first check for Nothing or assign a list.
    ''' </summary>
    Public Property Lineas As List(Of LineaVentaDTO)
    Public Property Pagos As List(Of PagoDTO)
    ''' <summary>
    ''' Observaciones and the other String properties also stay Nothing until they are assigned.
    ''' </summary>
    Public Property Observaciones As String
    Public Property DocumentoReferenciaId As Long?
    ''' <summary>
    ''' FechaVencimiento and FechaEnvio are Date?, so an unset date stays Nothing rather than
    ''' reading as Date.MinValue.
    ''' </summary>
    Public Property FechaVencimiento As Date?
    Public Property EnviaDomicilio As Boolean
    Public Property DireccionEntrega As String
    Public Property FechaEnvio As Date?
    Public Property PesoTotal As Decimal
    Public Property DejarPendientePago As Boolean
    Public Property IntentoId As String
    Public Property CobrarDeContado As Boolean?
    Public Property TicketAbiertoId As Long?
    Public Property UsoCfdi As String
    Public Property NotaTicket As String
    Public Property FichaCredito As String
    Public Property CreditoAutorizoId As Integer?
    ''' <summary>
    ''' Contingencia holds a reference to a nested object and is Nothing unless a caller assigns
    ''' one, so its members cannot be read without a check.
    ''' </summary>
    Public Property Contingencia As ContingenciaVentaDTO
    Public Property SinAfectarRepositorios As Boolean
    Public Property ModificarDocumentoId As Long?
    Public Property CorrigeDocumentoId As Long?
End Class
