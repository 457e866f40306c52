''' <summary>
''' Bundles a Cabecera table and ten more DataTableJsonDTO sections, four of them Ventas breakdowns,
''' in one object. Each property starts with its own new instance, so none begins as Nothing and
''' each section can be filled separately.
''' </summary>
Public Class CorteHojaDTO

    Public Property Cabecera As New DataTableJsonDTO
    Public Property VentasPorForma As New DataTableJsonDTO
    Public Property VentasTarjeta As New DataTableJsonDTO
    Public Property VentasCredito As New DataTableJsonDTO
    Public Property VentasOtras As New DataTableJsonDTO
    Public Property Cobros As New DataTableJsonDTO
    Public Property Ingresos As New DataTableJsonDTO
    Public Property PagosProveedor As New DataTableJsonDTO
    Public Property Gastos As New DataTableJsonDTO
    Public Property Pagos As New DataTableJsonDTO
    Public Property Efectivo As New DataTableJsonDTO

End Class
