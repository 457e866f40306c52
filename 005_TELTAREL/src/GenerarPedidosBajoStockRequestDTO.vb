''' <summary>
''' Holds a branch id, a warehouse id, a user id and a list of low-stock selections.
''' </summary>
Public Class GenerarPedidosBajoStockRequestDTO
    Public Property SucursalId As Integer
    Public Property AlmacenId As Integer
    Public Property UsuarioId As Integer
    Public Property Seleccion As New List(Of SeleccionBajoStockDTO)
End Class
