''' <summary>Linea de detalle capturada en la compra, tal como la manda el cliente.</summary>
Public Class LineaCompraDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property CostoUnitario As Decimal
    Public Property DescuentoPct As Decimal
    Public Property UnidadId As Integer?
    Public Property PesoRealEquivalente As Decimal?
    Public Property PesoRealAutorizado As Boolean
    ''' <summary>
    ''' This has no initializer, so it is Nothing unless the client sends it.
    ''' </summary>
    Public Property Desglose As List(Of DesgloseAuxiliarDTO)

    ''' <summary>
    ''' Renglon de referencia del que parte esta linea. Cuando es Nothing la
    ''' captura no parte de un renglon.
    ''' </summary>
    Public Property DetalleReferenciaId As Long?

    ''' <summary>
    ''' True cuando Cantidad y CostoUnitario de esta linea se capturan sin el impuesto.
    ''' </summary>
    Public Property CapturaSinImpuestos As Boolean
End Class

''' <summary>
''' Resultado calculado de una linea de compra: importes, impuestos y total.
''' </summary>
Public Class DetalleCompraCalculado
    ''' <summary>
    ''' The input line this result was computed from.
    ''' </summary>
    Public Property Linea As LineaCompraDTO
    Public Property CodigoArticulo As String
    Public Property DescripcionArticulo As String
    Public Property UnidadId As Integer?
    ''' <summary>
    ''' There are five tax slots. Each has a nullable id and rate but a non-nullable amount, so an
    ''' unused slot reads as a zero amount with no id.
    ''' </summary>
    Public Property ImpuestoId As Integer?
    Public Property Impuesto2Id As Integer?
    Public Property Impuesto3Id As Integer?
    Public Property Impuesto4Id As Integer?
    Public Property Impuesto5Id As Integer?
    Public Property ImporteBruto As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property ImporteNeto As Decimal
    Public Property ImpuestoImporte As Decimal
    Public Property Impuesto2Importe As Decimal
    Public Property Impuesto3Importe As Decimal
    Public Property Impuesto4Importe As Decimal
    Public Property Impuesto5Importe As Decimal
    Public Property ImpuestoTasa As Decimal?
    Public Property Impuesto2Tasa As Decimal?
    Public Property Impuesto3Tasa As Decimal?
    Public Property Impuesto4Tasa As Decimal?
    Public Property Impuesto5Tasa As Decimal?
    Public Property TotalLinea As Decimal
End Class
