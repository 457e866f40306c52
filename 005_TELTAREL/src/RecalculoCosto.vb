''' <summary>
''' Resultado del recalculo de costo de un articulo.
''' </summary>
Public Class RecalculoArticuloDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' String properties here start as an empty string, so a new instance reads "" rather than
    ''' Nothing until a value is set.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property Movimientos As Integer
    Public Property MovimientosCambiados As Integer
    Public Property RenglonesVentaCambiados As Integer
    Public Property RenglonesUnidadCorregida As Integer
    Public Property CostoAntes As Decimal
    Public Property CostoDespues As Decimal
    Public Property CambioUtilidad As Decimal
    Public Property ExistenciaAntes As Decimal
    Public Property ExistenciaDespues As Decimal
    Public Property ValorAntes As Decimal
    Public Property ValorDespues As Decimal
    Public Property Excluido As Boolean
    Public Property Motivo As String = ""
    ''' <summary>
    ''' Each instance gets its own new list, so warnings can be added at once; Kardex, by contrast,
    ''' stays Nothing until a list is assigned.
    ''' </summary>
    Public Property Avisos As New List(Of String)()
    ''' <summary>Kardex del articulo.</summary>
    Public Property Kardex As List(Of MovimientoRecalculadoDTO)
End Class

''' <summary>Linea del kardex: un movimiento con el estado antes/despues del recalculo.</summary>
Public Class MovimientoRecalculadoDTO
    Public Property Id As Long
    Public Property Fecha As Date
    Public Property Tipo As String = ""
    Public Property Naturaleza As String = ""
    Public Property AlmacenId As Integer
    Public Property CantidadAntes As Decimal
    Public Property CantidadDespues As Decimal
    Public Property CostoAntes As Decimal
    Public Property CostoDespues As Decimal
    Public Property PromedioAntes As Decimal
    Public Property PromedioDespues As Decimal
    Public Property ExistenciaAntes As Decimal
    Public Property ExistenciaDespues As Decimal
End Class

''' <summary>
''' Holds the outcome of one recalculation run: the per-article results in Articulos next to
''' run-wide totals. The totals are separate stored properties, and nothing in this class computes
''' them from the list or keeps the two in sync.
''' </summary>
Public Class RecalculoCostoResultadoDTO
    Public Property Aplicado As Boolean
    Public Property RecalculoId As Long
    Public Property Desde As Date
    Public Property LlaveFicha As String = ""
    ''' <summary>
    ''' Starts as an empty list for each new result, so it is never Nothing unless replaced.
    ''' </summary>
    Public Property Articulos As New List(Of RecalculoArticuloDTO)()
    Public Property ArticulosRecalculados As Integer
    Public Property ArticulosExcluidos As Integer
    Public Property MovimientosCambiados As Integer
    Public Property RenglonesVentaCambiados As Integer
    Public Property RenglonesUnidadCorregida As Integer
    Public Property CambioUtilidad As Decimal
    Public Property ValorAntes As Decimal
    Public Property ValorDespues As Decimal
    Public Property DocumentosSoloEtiqueta As Integer
End Class

''' <summary>
''' Nuevo estado de un movimiento ajustado en el recalculo.
''' </summary>
Public Class AjusteMovimientoRecalculo
    Public Property CantidadNueva As Decimal
    ''' <summary>
    ''' Nullable, so Nothing means no new cost was given, which differs from a cost of zero;
    ''' CantidadNueva has no such state and defaults to 0.
    ''' </summary>
    Public Property CostoNuevo As Decimal?
End Class
