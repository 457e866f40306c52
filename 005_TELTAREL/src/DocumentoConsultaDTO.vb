''' <summary>
''' Holds one document's header data, counterpart, amounts, CFDI fields and three child collections
''' of payments, lines and included tickets. It has no logic of its own, so each value is whatever
''' the code that fills it assigns. String properties start as Nothing, except the counterpart label
''' and the two CFDI payment fields, which have explicit defaults. The child lists start empty.
''' </summary>
Public Class DocumentoConsultaDTO
    Public Property TipoNombre As String
    Public Property FolioTexto As String
    Public Property Fecha As Date
    Public Property SucursalNombre As String
    Public Property ClienteNombre As String
    Public Property ClienteRfc As String
    ''' <summary>Texto a mostrar como "Cliente" o "Proveedor" en la UI, según ClienteId/ProveedorId del documento.</summary>
    Public Property EtiquetaContraparte As String = "Cliente"
    Public Property FleteImporte As Decimal
    Public Property IndirectosImporte As Decimal
    Public Property ManiobrasImporte As Decimal
    Public Property Saldo As Decimal
    Public Property AlmacenNombre As String
    Public Property MonedaCodigo As String
    Public Property FormaPagoNombre As String
    Public Property Observaciones As String
    Public Property Subtotal As Decimal
    Public Property DescuentoTotal As Decimal
    Public Property ImpuestoTotal As Decimal
    Public Property Total As Decimal
    Public Property Estatus As String
    Public Property CfdiUuid As String
    Public Property Id As Long
    Public Property TipoCodigo As String
    Public Property SucursalId As Integer
    ''' <summary>
    ''' Nullable, unlike SucursalId and MonedaId, so a document can carry no warehouse at all.
    ''' </summary>
    Public Property AlmacenId As Integer?
    Public Property MonedaId As Integer
    ''' <summary>
    ''' ClienteId and ProveedorId are both nullable, and nothing here requires exactly one of them
    ''' to be set.
    ''' </summary>
    Public Property ClienteId As Integer?
    Public Property ProveedorId As Integer?
    Public Property Modificable As Boolean
    Public Property FechaVencimiento As Date?
    Public Property UsoCfdi As String
    Public Property EnviaDomicilio As Boolean
    Public Property DireccionEntrega As String
    Public Property FechaEnvio As Date?
    Public Property PesoTotal As Decimal
    Public Property CfdiEstatus As String
    Public Property Facturable As Boolean
    Public Property DocumentoReferenciaTexto As String
    Public Property UsuarioNombre As String
    Public Property CajaTexto As String
    ''' <summary>Nombre del "quién surtió" — texto libre, independiente de <see cref="UsuarioNombre"/>. Vacío en histórico.</summary>
    Public Property SurtidorNombre As String
    ''' <summary>
    ''' Nullable, so Nothing means no referenced document. DocumentoReferenciaTexto is a separate
    ''' string that is not derived from this id.
    ''' </summary>
    Public Property DocumentoReferenciaId As Long?
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing, so it reads as "" until something assigns
    ''' it.
    ''' </summary>
    Public Property CfdiMetodoPago As String = ""
    Public Property CfdiFormaPago As String = ""
    ''' <summary>
    ''' Each instance creates its own empty list, so callers can Add without a null check.
    ''' </summary>
    Public Property Pagos As New List(Of PagoConsultaDTO)
    Public Property Renglones As New List(Of RenglonConsultaDTO)
    Public Property TicketsIncluidos As New List(Of TicketIncluidoConsultaDTO)
End Class
