''' <summary>Un pago de un documento: forma de pago, importe y, si aplica, lo recibido (para el
''' cambio), el banco o la terminal, el vale que se aplica y el cobro por terminal amarrado.</summary>
Public Class PagoDTO
    Public Property FormaPagoId As Integer
    Public Property Importe As Decimal
    Public Property Recibido As Decimal
    Public Property Referencia As String
    Public Property Banco As String
    Public Property BancoId As Integer?
    Public Property Terminal As String
    Public Property TerminalId As Integer?
    Public Property DocumentoValeId As Long?
    Public Property CobroTerminalId As Long?
End Class

''' <summary>Un renglon que se vende tal como lo captura la pantalla, antes de calcularlo.</summary>
Public Class LineaVentaDTO
    Public Property ArticuloId As Integer
    Public Property AlmacenId As Integer
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    Public Property PrecioUnitario As Decimal
    Public Property PrecioListaBase As Decimal?
    Public Property PrecioListaCotizado As Decimal?
    Public Property PrecioOrigen As String
    Public Property DescuentoPct As Decimal
    Public Property DescuentoImporteExplicito As Decimal?
    Public Property DetalleReferenciaId As Long?
    Public Property KitArticuloId As Integer?
    Public Property KitGrupo As Integer?
    Public Property PromocionId As Integer?
    Public Property PromocionTomado As Decimal
    Public Property Observaciones As String
    Public Property Desglose As List(Of DesgloseAuxiliarDTO)
End Class

''' <summary>El renglon ya calculado: importes, descuento, los cinco impuestos y el total.</summary>
Public Class DetalleVentaCalculado
    Public Property Linea As LineaVentaDTO
    Public Property CodigoArticulo As String
    Public Property DescripcionArticulo As String
    Public Property CostoUnitario As Decimal
    Public Property ImporteBruto As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property ImporteNeto As Decimal
    Public Property ImpuestoId As Integer?
    Public Property ImpuestoTasa As Decimal?
    Public Property ImpuestoImporte As Decimal
    Public Property Impuesto2Id As Integer?
    Public Property Impuesto2Tasa As Decimal?
    Public Property Impuesto2Importe As Decimal
    Public Property Impuesto3Id As Integer?
    Public Property Impuesto3Tasa As Decimal?
    Public Property Impuesto3Importe As Decimal
    Public Property Impuesto4Id As Integer?
    Public Property Impuesto4Tasa As Decimal?
    Public Property Impuesto4Importe As Decimal
    Public Property Impuesto5Id As Integer?
    Public Property Impuesto5Tasa As Decimal?
    Public Property Impuesto5Importe As Decimal
    Public Property Redondeo As Decimal
    Public Property TotalLinea As Decimal
End Class

''' <summary>Lo que la pantalla necesita para agregar un articulo al carrito (en unidad base).</summary>
Public Class DatosAltaCarritoDTO
    Public Property CantidadBaseAAgregar As Decimal
    Public Property CantidadBaseYaEnCarrito As Decimal
    Public Property Disponible As Decimal?
    Public Property CantidadSugerida As Decimal
    Public Property Impedimento As String = ""
End Class

''' <summary>Ticket de punto de venta pendiente de pago, para mostrarlo antes de liquidarlo.</summary>
Public Class TicketPendienteDTO
    Public Property SucursalId As Integer
    Public Property Total As Decimal
    Public Property Estatus As String
    Public Property Folio As Long
    Public Property Serie As String = ""
End Class
