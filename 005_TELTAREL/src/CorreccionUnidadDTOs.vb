''' <summary>
''' String properties start as empty strings rather than Nothing, so consumers can compare or
''' concatenate them without null checks.
''' </summary>
Public Class RenglonUnidadSospechosaDTO
Public Property DetalleId As Long
Public Property DocumentoId As Long
Public Property Folio As String = ""
Public Property Fecha As Date
Public Property Proveedor As String = ""
Public Property Estatus As String = ""
Public Property ArticuloId As Integer
Public Property Codigo As String = ""
Public Property Descripcion As String = ""
Public Property Cantidad As Decimal
Public Property Unidad As String = ""
Public Property Costo As Decimal
Public Property PrecioVenta As Decimal
Public Property Veces As Decimal
Public Property UnidadSugerida As String = ""
Public Property Factor As Decimal
Public Property CantidadCorregida As Decimal
Public Property Bloqueo As String = ""
Public Property SoloEtiqueta As Boolean
Public Property SoloCosto As Boolean
End Class

Public Class CorregirUnidadCompraRequestDTO
''' <summary>
''' Each request builds its own empty list, so callers can Add ids straight away, and an empty list
''' is the starting value, not Nothing.
''' </summary>
Public Property DetalleIds As New List(Of Long)
Public Property Aplicar As Boolean
Public Property Motivo As String = ""
Public Property UsuarioId As Integer
''' <summary>
''' Unlike Motivo, Ficha has no initializer and stays Nothing until assigned.
''' </summary>
Public Property Ficha As String
Public Property ConKardex As Boolean
Public Property RespetarCostosManuales As Boolean = False
End Class

Public Class CorreccionUnidadResultadoDTO
Public Property Aplicado As Boolean
Public Property RecalculoId As Long
Public Property LlaveFicha As String = ""
Public Property Renglones As Integer
Public Property Compras As Integer
Public Property SoloEtiqueta As Integer
Public Property SoloCosto As Integer
''' <summary>
''' Each result creates its own RecalculoCostoResultadoDTO, so Recalculo is not Nothing even if
''' never assigned.
''' </summary>
Public Property Recalculo As New RecalculoCostoResultadoDTO
End Class
