''' <summary>
''' Un renglón de la Compra con su precio actual y los importes calculados. Es lo que se
''' muestra en la grilla de la vista de Corrección de Costos.
''' </summary>
Public Class RenglonCostoCompraDTO
    ''' <summary>Llave del detalle a corregir (compra.documento_detalle.detalle_id).</summary>
    Public Property DetalleId As Long
    Public Property Renglon As Integer
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' Text properties start as empty strings rather than Nothing. They can be shown or
    ''' compared without a null check unless Nothing is assigned later.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property Cantidad As Decimal
    Public Property Unidad As String = ""
    ''' <summary>
    ''' This starts at 1 rather than 0, so a line built without setting it does not carry a zero
    ''' factor.
    ''' </summary>
    Public Property Factor As Decimal = 1
    Public Property CantidadBase As Decimal
    Public Property UnidadBase As String = ""
    ''' <summary>El precio unitario tal como quedó capturado en la Compra.</summary>
    Public Property PrecioCapturado As Decimal
    ''' <summary>Porcentaje de descuento del renglón (de comercial_compra_renglon).</summary>
    Public Property DescuentoPct As Decimal
    ''' <summary>True si el renglón se capturó antes del impuesto (sin impuestos); False si se capturó contra el precio ya con impuesto.</summary>
    Public Property CapturaSinImpuestos As Boolean
    ''' <summary>Cantidad × precio, menos el descuento del renglón, sin impuesto.</summary>
    Public Property ImporteNeto As Decimal
    ''' <summary>
    ''' This is added to ImporteNeto to give TotalLinea. For example, 10 units at 12.00 with a
    ''' 5% discount is 114.00 net, and with 18.24 of tax the line totals 132.24.
    ''' </summary>
    Public Property Impuestos As Decimal
    ''' <summary>Lo que realmente pagó la empresa por el renglón (neto + impuestos). Ya respeta la captura de impuestos del renglón: si capturó sin impuestos, no se cobra doble.</summary>
    Public Property TotalLinea As Decimal
    Public Property CostoUnitario As Decimal
    Public Property OtrosCostos As Decimal
    ''' <summary>Por qué este renglón no se puede corregir por el kardex (p.ej. "importado, llegó en dólares"). Vacío si se puede.</summary>
    Public Property Bloqueo As String = ""
End Class

''' <summary>
''' La vista completa de una Compra para Corrección de Costos: cabecera, cargos de Impacto,
''' renglones, condiciones de bloqueo y estado de la cuenta por pagar.
''' </summary>
Public Class CorreccionCostosVistaDTO
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    Public Property Fecha As Date
    Public Property Tipo As String = ""
    Public Property ProveedorId As Integer
    Public Property Proveedor As String = ""
    Public Property Estatus As String = ""
    Public Property Subtotal As Decimal
    Public Property Impuestos As Decimal
    ''' <summary>
    ''' Flete, Indirectos and Maniobras are the Impacto charges the request can replace. A
    ''' FleteNuevo of Nothing leaves the freight as it is.
    ''' </summary>
    Public Property Flete As Decimal
    Public Property Indirectos As Decimal
    Public Property Maniobras As Decimal
    Public Property OtrosEnCosto As Boolean
    Public Property Total As Decimal
    ''' <summary>Saldo vigente de la cuenta por pagar.</summary>
    Public Property Saldo As Decimal
    ''' <summary>Suma de los pagos aplicados a la cuenta por pagar.</summary>
    Public Property PagosAplicados As Decimal
    Public Property AfectaCxP As Boolean
    Public Property AfectaInventario As Boolean
    ''' <summary>True si es una compra "hermana" (espejo), que hoy no se corrige.</summary>
    Public Property EsHermana As Boolean
    ''' <summary>Por qué esta compra no se puede corregir. Vacío si se puede.</summary>
    Public Property Bloqueo As String = ""
    ''' <summary>
    ''' The list is created with the object, so callers can add lines or loop over it without a
    ''' Nothing check. An empty list means a purchase with no lines.
    ''' </summary>
    Public Property Renglones As New List(Of RenglonCostoCompraDTO)
End Class

''' <summary>
''' Un renglón a corregir: el detalle y el precio unitario nuevo (sobre la unidad del renglón).
''' </summary>
Public Class CorregirCostosCompraRenglonDTO
    ''' <summary>
    ''' This identifies the purchase line by the same key as DetalleId in RenglonCostoCompraDTO.
    ''' Lines not listed in the request keep their price.
    ''' </summary>
    Public Property DetalleId As Long
    ''' <summary>El precio unitario nuevo, sobre la unidad del renglón.</summary>
    Public Property PrecioNuevo As Decimal
End Class

''' <summary>
''' La petición de Corrección de Costos: lo que cambia en una Compra ya capturada.
''' </summary>
Public Class CorregirCostosCompraRequestDTO
    Public Property DocumentoId As Long
    ''' <summary>Renglones cuyo precio se corrige (puede ser una selección, no todos).</summary>
    Public Property Renglones As New List(Of CorregirCostosCompraRenglonDTO)
    ''' <summary>Flete nuevo, si corrige Impacto. Nothing = no corrige el flete.</summary>
    Public Property FleteNuevo As Decimal?
    ''' <summary>Gastos indirectos nuevos, si corrige Impacto.</summary>
    Public Property IndirectosNuevo As Decimal?
    ''' <summary>Maniobras nuevas, si corrige Impacto.</summary>
    Public Property ManiobrasNuevo As Decimal?
    ''' <summary>True = aplicar de verdad; False = solo simular.</summary>
    Public Property Aplicar As Boolean
    ''' <summary>True = recalcular también el costo del kardex (lo saca de "Otros"). False = solo cambia el costo de la compra.</summary>
    Public Property ConKardex As Boolean
    ''' <summary>
    ''' This starts empty, and nothing in this class requires a reason to be given.
    ''' </summary>
    Public Property Motivo As String = ""
    ''' <summary>Usa cuando se aplica (y la contraseña) para firmar el movimiento y validar.</summary>
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Unlike the other text properties, this one has no initializer, so it stays Nothing until
    ''' it is set.
    ''' </summary>
    Public Property Ficha As String
End Class

''' <summary>
''' Un renglón corregido: costo anterior contra costo nuevo y el efecto en el kardex.
''' </summary>
Public Class CambioCostoCompraDTO
    Public Property DetalleId As Long
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    ''' <summary>Cantidad del renglón (sobre la unidad de la compra).</summary>
    Public Property Cantidad As Decimal
    Public Property Unidad As String = ""
    ''' <summary>Precio anterior y nuevo (sobre la unidad del renglón).</summary>
    Public Property PrecioAntes As Decimal
    Public Property PrecioDespues As Decimal
    ''' <summary>Total de la línea con su precio anterior y con el nuevo.</summary>
    Public Property TotalLineaAntes As Decimal
    ''' <summary>
    ''' Compare this with TotalLineaAntes. For 10 units, a drop from a PrecioAntes of 12.00 to a
    ''' PrecioDespues of 11.00 lowers the amount before discount and tax by 10.00.
    ''' </summary>
    Public Property TotalLineaDespues As Decimal
    ''' <summary>Costo que usó el kardex anterior, y el nuevo (lo que estaba en "Otros").</summary>
    Public Property CostoKardexAntes As Decimal
    Public Property CostoKardexDespues As Decimal
End Class

''' <summary>
''' El resultado de aplicar (o simular) una Corrección de Costos.
''' </summary>
Public Class CorreccionCostosResultadoDTO
    ''' <summary>True si se grabó. False si fue solo simulación.</summary>
    Public Property Aplicado As Boolean
    ''' <summary>Id de ajuste.corrida_recalculo. 0 si solo se simuló.</summary>
    Public Property RecalculoId As Long
    Public Property LlaveFicha As String = ""
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    ''' <summary>
    ''' TotalDespues minus TotalAntes gives the change to the purchase total. For example,
    ''' 1,160.00 before and 1,044.00 after is a drop of 116.00.
    ''' </summary>
    Public Property TotalAntes As Decimal
    Public Property TotalDespues As Decimal
    Public Property SaldoAntes As Decimal
    Public Property SaldoDespues As Decimal
    Public Property PagosAplicados As Decimal
    ''' <summary>Los renglones corregidos: precio y costo anterior contra el nuevo.</summary>
    Public Property Renglones As New List(Of CambioCostoCompraDTO)
    ''' <summary>True si la Compra tiene una hermana espejo: el espejo NO se tocó (mandará a Retornos).</summary>
    Public Property AvisaHermana As Boolean
    ''' <summary>Avisos ligados a la edición (la hermana, etc.).</summary>
    Public Property Avisos As New List(Of String)
    ''' <summary>El recálculo completo del costo (flete, impacto, kardex, saldo, etc.).</summary>
    Public Property Recalculo As New RecalculoCostoResultadoDTO
    ''' <summary>Si el costo bajó y queda dinero a favor: cuánto queda a favor. 0 si no aplica o ya se aplicó en dinero.</summary>
    Public Property AFavor As Decimal
    ''' <summary>En qué queda a favor (p. ej. el saldo que se le bajó, y el saldo final).</summary>
    Public Property AFavorEn As New List(Of String)
End Class
