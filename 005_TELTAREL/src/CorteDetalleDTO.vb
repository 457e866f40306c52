''' <summary>
''' Bundles six DataTableJsonDTO sections in one object; each property starts with its own new
''' instance, so none begins as Nothing.
''' </summary>
Public Class CorteDetalleDTO

    Public Property Cabecera As New DataTableJsonDTO
    Public Property Ventas As New DataTableJsonDTO
    Public Property Movimientos As New DataTableJsonDTO
    Public Property Cuentas As New DataTableJsonDTO
    Public Property Autorizaciones As New DataTableJsonDTO
    Public Property Mermas As New DataTableJsonDTO

End Class
