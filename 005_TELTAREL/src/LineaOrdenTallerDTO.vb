''' <summary>
''' Plain data holder for one order line: article id, quantity, unit cost, vehicle position.
''' </summary>
Public Class LineaOrdenTallerDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property CostoUnitario As Decimal
    Public Property PosicionVehiculo As String
End Class
