''' <summary>
''' Renglón disponible para crear un documento nuevo (Recepción o Factura) a partir de una
''' Recepción de Compras o una Factura de Compra existente (crédito).
''' </summary>
Public Class LineaDocumentoDisponibleDTO
    ''' <summary>Id del detalle de la recepción/factura origen (clave del renglón disponible).</summary>
    Public Property DetalleReferenciaId As Long
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    ''' <summary>Cantidad en unidad alterna pendiente (o excedente a devolver).</summary>
    Public Property CantidadDisponible As Decimal
    ''' <summary>Costo (precio unitario) en unidad alterna.</summary>
    Public Property PrecioUnitario As Decimal
    ''' <summary>Costo en unidad base.</summary>
    Public Property PrecioUnitarioBase As Decimal
    ''' <summary>
    ''' Each unit is carried as both an Id and a Codigo, and nothing here checks that the two name
    ''' the same unit.
    ''' </summary>
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String
    Public Property UnidadAltId As Integer
    Public Property UnidadAltCodigo As String
    ''' <summary>
    ''' Left unset, the factor stays 0 and cannot convert between the alternate-unit and base-unit
    ''' prices above, so it must be filled together with those prices.
    ''' </summary>
    Public Property FactorConversion As Decimal
    Public Property UnidadCodigo As String
    ''' <summary>% de descuento de la primera lista de descuento del documento origen (con signo).</summary>
    Public Property DescuentoPct As Decimal
End Class

''' <summary>
''' Resultado de forzar el saldo de renglones de Pedidos Pendientes de Proveedor.
''' </summary>
Public Class SaldarPedidosResultadoDTO
    ''' <summary>Cantidad de renglones de pedido marcados como saldados.</summary>
    Public Property Saldados As Integer
    ''' <summary>Importe pendiente de entregar que queda cancelado (saldado).</summary>
    Public Property ImportePendienteCerrado As Decimal
    ''' <summary>
    ''' Starts as an empty list, so callers can add messages without a null check. Nothing here ties
    ''' it to Saldados or ImportePendienteCerrado, so errors and nonzero totals can be reported
    ''' together.
    ''' </summary>
    Public Property Errores As New List(Of String)
End Class

''' <summary>
''' Renglón sugerido para generar un Pedido Pendiente de Proveedor:
''' artículos que tuvieron venta (carta Cancún) y que requieren ser reabastecidos
''' porque la existencia alcanza menos de <c>DiasMinimo</c> días (sugerido <c>DiasMaximo</c>).
''' </summary>
Public Class LineaSugerenciaPedidoDTO
    ''' <summary>
    ''' LineaAnalisisPedidoDTO inherits every property of this class, so renaming, retyping or
    ''' removing one changes both row types.
    ''' </summary>
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    ''' <summary>Último costo (entrada) del artículo, en unidad alterna (pieza / presentación).</summary>
    Public Property Costo As Decimal
    ''' <summary>Costo convertido a unidad base.</summary>
    Public Property CostoBase As Decimal
    ''' <summary>Cantidad en unidad alterna a sugerir: faltante × (DiasMax/DiasMin).</summary>
    Public Property CantidadSugerida As Decimal
    ''' <summary>Proveedor sugerido (el proveedor de la columna de compra de Autogravity).</summary>
    Public Property ProveedorNombre As String
    Public Property EsDelProveedor As Boolean

    ' Unidades y factor de conversión del artículo (misma forma que FacturaCompraLineaEditModel)
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String
    Public Property UnidadAltId As Integer
    Public Property UnidadAltCodigo As String
    ''' <summary>
    ''' As on the available-line class, an unset factor is 0 and cannot convert Costo to CostoBase.
    ''' </summary>
    Public Property FactorConversion As Decimal

    ' ── Detalles del análisis (mostrados en el grid para que el usuario pueda
    '    ajustar la cantidad antes de generar el pedido). Informativos. ──
    ''' <summary>Existencia actual del artículo al momento de generar el pedido.</summary>
    Public Property Existencia As Decimal
    ''' <summary>Cantidad vendida en el periodo (días máximos) que disparó el análisis.</summary>
    Public Property VentaPeriodo As Decimal
    ''' <summary>Ventas promedio diario (venta del periodo / días max).</summary>
    Public Property VentaDiaria As Decimal
    ''' <summary>Días que alcanza la existencia actual, redondeados: Existencia / VentaDiaria. Null = sin ventas.</summary>
    Public Property DiasQueAlcanza As Decimal?
    ''' <summary>No hay existencia y tiene costo ≥ 1 (alimenta el KPI "Sin Existencia").</summary>
    Public Property SinExistencia As Boolean
    ''' <summary>Días con existencia en 0 según la carta Cancún (cuando <c>SinExistencia</c>).</summary>
    Public Property DiasSinExistencia As Integer?
    ''' <summary>Motivo de la sugerencia. Vacío si se sugirió por días-que-alcanza sin otro detalle.</summary>
    Public Property Observacion As String
End Class

''' <summary>
''' Renglón del grid "Sin Existencia" del reporte de comparativa para el pedido:
''' extiende la sugerencia con el análisis ejecutivo (maximos/mínimos, faltante,
''' mejor proveedor con costo, ahorro y faltante por proveedor).
''' </summary>
Public Class LineaAnalisisPedidoDTO
    Inherits LineaSugerenciaPedidoDTO

    ''' <summary>Clave del proveedor (de <c>ArticuloProveedor</c>): cuenta donde se lanzaría la compra.</summary>
    Public Property ClaveProveedor As String

    ''' <summary>Mínimo configurado en <c>MaximosMinimos</c>.</summary>
    Public Property Minimo As Decimal
    ''' <summary>Punto de reorden configurado en <c>MaximosMinimos</c>.</summary>
    Public Property PuntoReorden As Decimal
    ''' <summary>Máximo configurado en <c>MaximosMinimos</c>.</summary>
    Public Property Maximo As Decimal
    ''' <summary>Indica si hay config de mín/máx (filtro por proveedor del Pedido solo aplica a esos casos).</summary>
    Public Property SinLimitesCapturados As Boolean

    ''' <summary>Cantidad a pedir en unidad alterna para cubrir el reorden (compra hasta el máximo, al cruzar el punto de reorden).</summary>
    Public Property ReordenSugerido As Decimal
    ''' <summary>Existencia + ReordenSugerido, en unidad alterna.</summary>
    Public Property MaximoSugerido As Decimal
    ''' <summary>"Bajo el mínimo" o "Bajo el punto de reorden".</summary>
    Public Property Motivo As String
    ''' <summary>Lo faltante para estar bajo el mínimo configurado.</summary>
    Public Property Faltante As Decimal

    ' ── Costos y proveedores para el panel de decisión (todo el resumen del Autogravity) ──
    ''' <summary>Costo pactado del artículo con el proveedor del renglón (ArticuloProveedor), en unidad base.</summary>
    Public Property CostoPactadoBase As Decimal
    ''' <summary>"Pactado" si el artículo tiene costo pactado con el proveedor; "Última Entrada" si fue la última compra.</summary>
    Public Property CostoOrigen As String

    ''' <summary>Proveedor con el mejor costo pactado que tenga existencia en ese almacén (de cualquier proveedor).</summary>
    Public Property MejorProveedorId As Integer?
    Public Property MejorProveedorNombre As String
    ''' <summary>Mejor costo en unidad alterna (suma de ProveedorCobranza si aplica).</summary>
    Public Property MejorCosto As Decimal
    ''' <summary>
    ''' Stored apart from MejorCosto and not derived from it through FactorConversion, so whoever
    ''' fills the row must keep the alternate-unit and base-unit costs in step.
    ''' </summary>
    Public Property MejorCostoBase As Decimal
    Public Property MejorCostoOrigen As String

    ''' <summary>% de ahorro del mejor proveedor vs el proveedor de preferencia (CostoPactadoBase).</summary>
    Public Property AhorroPct As Decimal
End Class

''' <summary>
''' Holds one cost change for an article. VariacionPct is a stored value, not computed from
''' CostoAnterior and CostoNuevo, so changing either cost leaves it stale until whoever fills the
''' row sets it again.
''' </summary>
Public Class VariacionCostoDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' The text fields start as empty strings, so an unset code, description or list name reads as
    ''' "" rather than Nothing.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property CostoAnterior As Decimal
    Public Property CostoNuevo As Decimal
    Public Property VariacionPct As Decimal
    Public Property PrecioLista As Decimal
    Public Property Lista As String = ""
End Class
