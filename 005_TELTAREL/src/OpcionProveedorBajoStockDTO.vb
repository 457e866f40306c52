''' <summary>
''' Plain data holder for one supplier option, with two cost values and a flag; its string
''' properties start as empty text rather than Nothing.
''' </summary>
Public Class OpcionProveedorBajoStockDTO
    Public Property ProveedorId As Integer
    Public Property Nombre As String = ""
    Public Property CostoBase As Decimal
    Public Property Costo As Decimal
    Public Property Origen As String = ""
    Public Property EsMasBarato As Boolean
End Class
