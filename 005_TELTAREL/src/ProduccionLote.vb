''' <summary>
''' Plain data carriers for recipe lines, work-center times, shortages, consumptions and production
''' results; they only hold values and have no behavior of their own.
''' </summary>
Public Class LineaRecetaDTO
    Public Property InsumoArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer
    Public Property Notas As String
End Class

Public Class CentroTrabajoRecetaDTO
    Public Property CentroTrabajoId As Integer
    Public Property TiempoHoras As Decimal
    Public Property Notas As String
End Class

Public Class FaltanteDTO
    Public Property InsumoArticuloId As Integer
    Public Property CodigoInsumo As String
    Public Property DescripcionInsumo As String
    Public Property UnidadId As Integer
    ''' <summary>
    ''' Defaults to an empty string, so a shortage built without a unit name never holds Nothing.
    ''' </summary>
    Public Property Unidad As String = ""
    Public Property CantidadRequerida As Decimal
    Public Property CantidadDisponible As Decimal
    Public Property CantidadFaltante As Decimal
    ''' <summary>
    ''' Nullable, so a missing kilograms-per-unit value stays distinct from zero.
    ''' </summary>
    Public Property KgPorUnidad As Decimal?
End Class

Public Class ConsumoProduccionDTO
    Public Property InsumoArticuloId As Integer
    Public Property Cantidad As Decimal
End Class

Public Class ProducirResultadoDTO
    Public Property OrdenId As Integer
    Public Property DocumentoSalidaId As Long
    Public Property DocumentoEntradaId As Long
End Class
