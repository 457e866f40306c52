''' <summary>
''' Holds a single integer Dias value and has no behaviour.
''' </summary>
Public Class PlazoCreditoProveedorDTO
    Public Property Dias As Integer
End Class
