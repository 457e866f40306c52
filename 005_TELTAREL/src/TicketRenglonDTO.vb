''' <summary>
''' Describes one ticket line: article id, optional unit, quantity, price, and an optional catalog
''' price. It also holds the article's code and description, which default to empty, and optional
''' kit article and kit group ids.
''' </summary>
Public Class TicketRenglonDTO
    Public Property ArticuloId As Integer
    Public Property UnidadId As Integer?
    Public Property Cantidad As Decimal
    Public Property Precio As Decimal
    Public Property PrecioCatalogo As Decimal?
    ' Datos del artículo.
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property KitArticuloId As Integer?
    Public Property KitGrupo As Integer?
End Class
