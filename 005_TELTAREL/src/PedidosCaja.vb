''' <summary>
''' Shapes for the POS list of pending work: a header for a customer document or an order, with its
''' lines. Each line carries the quantity still pending, the stock available and a shortage flag.
''' </summary>
Public Class RenglonPedidoCajaDTO
    Public Property DetalleReferenciaId As Long?
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Articulo As String = ""
    Public Property UnidadId As Integer?
    Public Property Unidad As String = ""
    Public Property Cantidad As Decimal
    Public Property PrecioUnitario As Decimal?
    Public Property DescuentoPct As Decimal
    ''' <summary>
    ''' Disponible is in the article's base unit (UnidadBase), while Cantidad stays in the line's
    ''' own unit.
    ''' </summary>
    Public Property Disponible As Decimal
    Public Property UnidadBase As String = ""
    Public Property Falta As Boolean
End Class

Public Class PedidoCajaDTO
    Public Property Tipo As String = ""
    Public Property Id As Long
    Public Property Folio As String = ""
    Public Property ClienteId As Integer?
    Public Property Cliente As String = ""
    Public Property ListaPrecioId As Integer?
    Public Property Fecha As Date
    Public Property Total As Decimal
    Public Property Renglones As New List(Of RenglonPedidoCajaDTO)
    ''' <summary>
    ''' Number of lines in Renglones whose Falta is True.
    ''' </summary>
    Public Property RenglonesConFaltante As Integer
End Class
