''' <summary>
''' Holds a customer's data for a document: tax ID, contact and delivery details, credit limit, term
''' and balance, and sale-blocking, group, cost-sale and credit-only flags.
''' </summary>
Public Class ClienteInfoDocumentoDTO
    Public Property Rfc As String
    Public Property LimiteCredito As Decimal
    Public Property PlazoCreditoDias As Integer
    Public Property Telefono As String
    Public Property Email As String
    Public Property Direccion As String
    Public Property LugarEntrega As String
    Public Property BloqueaVenta As Boolean
    Public Property Saldo As Decimal
    ''' <summary>Lista de precios del cliente; 1 por defecto.</summary>
    Public Property ListaPrecioId As Integer = 1
    Public Property EsEmpresaDelGrupo As Boolean
    Public Property VendeAlCosto As Boolean
    Public Property SoloCredito As Boolean
    ''' <summary>
    ''' Starts as an empty string, not Nothing, so reading it needs no null check.
    ''' </summary>
    Public Property MorosoMotivo As String = ""
End Class
