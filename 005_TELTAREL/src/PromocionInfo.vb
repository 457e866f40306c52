''' <summary>
''' Property bags with no logic, describing a promotion, its condition rows and its prize rows.
''' Initializers set the defaults a new instance has before anything is assigned.
''' </summary>
Public Class PromocionInfo
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property BaseCondicion As String = "CANTIDAD"
    Public Property VigenteDesde As Date?
    Public Property VigenteHasta As Date?
    Public Property VigenciaIndefinida As Boolean
    ''' <summary>
    ''' Starts as seven '1' characters; nothing here checks the length or content of a value
    ''' assigned later.
    ''' </summary>
    Public Property DiasSemana As String = "1111111"
    Public Property HoraDesde As TimeSpan?
    Public Property HoraHasta As TimeSpan?
    Public Property SucursalId As Integer?
    Public Property ListaPrecioId As Integer?
    Public Property ClienteId As Integer?
    ''' <summary>
    ''' Initialized to 100, while integer properties with no initializer, such as
    ''' MaxAplicacionesTicket and TopeUsos, start at 0.
    ''' </summary>
    Public Property Prioridad As Integer = 100
    Public Property Acumulable As Boolean
    Public Property MaxAplicacionesTicket As Integer
    Public Property TopeUsos As Integer
    Public Property Activo As Boolean = True
End Class

Public Class CondicionPromocionInfo
    Public Property Id As Long
    Public Property Renglon As Integer
    Public Property Alcance As String = "ARTICULO"
    Public Property ArticuloId As Integer?
    Public Property LineaId As Integer?
    Public Property MarcaId As Integer?
    ''' <summary>
    ''' Starts at 1, while ImporteMinimo starts at 0.
    ''' </summary>
    Public Property CantidadMinima As Decimal = 1
    Public Property ImporteMinimo As Decimal
End Class

Public Class PremioPromocionInfo
    Public Property Id As Long
    Public Property Renglon As Integer
    ''' <summary>
    ''' Text codes such as this and Alcance are plain strings, so any value can be stored.
    ''' </summary>
    Public Property TipoPremio As String = "GRATIS"
    Public Property ArticuloId As Integer?
    Public Property Cantidad As Decimal = 1
    Public Property Valor As Decimal
    Public Property SaleDeLoLlevado As Boolean
End Class
