''' <summary>Un articulo bajo su punto de reorden, con sus proveedores para decidir a quien pedirle.</summary>
Public Class LineaBajoStockDTO
    Inherits LineaAnalisisPedidoDTO
    Public Property ProveedorId As Integer
    Public Property EsCritico As Boolean
    Public Property Opciones As New List(Of OpcionProveedorBajoStockDTO)
End Class

Public Class PedidosBajoStockDTO
    Public Property CalculadoEn As DateTime?
    Public Property DiasCritico As Integer
    Public Property SinProveedor As Integer
    Public Property Lineas As New List(Of LineaBajoStockDTO)
End Class

Public Class ArticuloSinProveedorDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
End Class

Public Class OrdenBajoStockDTO
    Public Property DocumentoId As Long
    Public Property ProveedorId As Integer
    Public Property Proveedor As String = ""
    Public Property Folio As String = ""
    Public Property Renglones As Integer
    Public Property Total As Decimal
End Class

''' <summary>Lo que resulto de generar los pedidos: una orden por proveedor, los articulos sin proveedor y los errores.</summary>
Public Class ResumenPedidosBajoStockDTO
    Public Property Ordenes As New List(Of OrdenBajoStockDTO)
    Public Property SinProveedor As New List(Of ArticuloSinProveedorDTO)
    Public Property Errores As New List(Of String)
End Class
