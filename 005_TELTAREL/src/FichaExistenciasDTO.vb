''' <summary>
''' Ficha de precios y costos de un articulo: precios por caja y los costos de
''' compra. VerCostos indica si se muestran los costos.
''' </summary>
Public Class FichaExistenciasDTO
    ''' <summary>
    ''' UltimaCompraFecha is nullable, so Nothing means no date is set. The other purchase fields
    ''' default to zero or an empty string.
    ''' </summary>
    Public Property ArticuloId As Integer
    Public Property Precios As New List(Of LineaPrecioCajaDTO)
    Public Property VerCostos As Boolean
    Public Property CostoPromedio As Decimal
    Public Property CostoUltimo As Decimal
    Public Property UltimaCompraFecha As DateTime?
    Public Property UltimaCompraProveedor As String = ""
    Public Property UltimaCompraCantidad As Decimal
End Class
