'Modelo del mapa/flujo de una operación de compra.
Public Class NodoCadenaCompraDTO
    ''' <summary>
    ''' Plain data holder with no derived values, so Saldo, EsPago and ImporteAplicado hold whatever
    ''' the loader sets.
    ''' </summary>
    Public Property DocumentoId As Long
    Public Property Nivel As Integer
    Public Property TipoCodigo As String
    Public Property TipoNombre As String
    Public Property FolioTexto As String
    Public Property Fecha As Date
    Public Property Total As Decimal
    Public Property Saldo As Decimal
    Public Property Estatus As String
    Public Property EsPago As Boolean
    Public Property ImporteAplicado As Decimal
End Class

'Renglón (artículo) de seguimiento de la orden de compra: ordenado vs recibido.
Public Class RenglonSeguimientoCompraDTO
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property UnidadCodigo As String
    ''' <summary>
    ''' Quantities are Decimal, so fractional units are kept.
    ''' </summary>
    Public Property Pedido As Decimal
    Public Property Surtido As Decimal
    Public Property Pendiente As Decimal
    Public Property PrecioUnitario As Decimal
    Public Property ImportePendiente As Decimal
End Class
