''' <summary>
''' Describes a ticket line with current pricing detail. It holds more than TicketRenglonDTO: unit
''' code, an alternate-unit flag, and a Factor that defaults to 1 rather than 0. It has current,
''' list-base, saved and catalog prices, a manual-price flag, average cost, discount percent and
''' amount, kit code, and an Aviso text. Unlike in TicketRenglonDTO, PrecioCatalogo is not nullable,
''' so an unset catalog price reads as 0.
''' </summary>
Public Class TicketRenglonVigenteDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property UnidadId As Integer?
    Public Property UnidadCodigo As String = ""
    Public Property EsAlterna As Boolean
    Public Property Factor As Decimal = 1D
    Public Property Cantidad As Decimal
    Public Property Precio As Decimal
    Public Property PrecioListaBase As Decimal
    Public Property PrecioGuardado As Decimal
    Public Property PrecioManual As Boolean
    Public Property PrecioCatalogo As Decimal
    Public Property CostoPromedio As Decimal
    Public Property DescuentoPct As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property KitArticuloId As Integer?
    Public Property KitGrupo As Integer?
    Public Property KitCodigo As String = ""
    Public Property Aviso As String = ""
End Class
