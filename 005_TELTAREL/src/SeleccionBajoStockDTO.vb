''' <summary>
''' Un renglon elegido en la pantalla de pedidos con bajo stock: el articulo, el proveedor al que se
''' pide, la cantidad y el costo (0 = el de la opcion de ese proveedor).
''' </summary>
Public Class SeleccionBajoStockDTO
    Public Property ArticuloId As Integer
    Public Property ProveedorId As Integer
    Public Property Cantidad As Decimal
    Public Property CostoUnitario As Decimal
End Class
