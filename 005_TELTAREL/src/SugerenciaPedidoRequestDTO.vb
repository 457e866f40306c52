''' <summary>
''' Request filters for a supplier and warehouse; SoloDelProveedor defaults to True.
''' </summary>
Public Class SugerenciaPedidoRequestDTO
    Public Property ProveedorId As Integer
    Public Property AlmacenId As Integer
    Public Property ArticulosExcluidos As List(Of Integer)
    Public Property SoloDelProveedor As Boolean = True
End Class
