''' <summary>
''' Groups a SucursalId with a Desde–Hasta date range; nothing enforces their order.
''' </summary>
Class CalcularJornadasRequestDTO
    Public Property SucursalId As Integer
    Public Property Desde As Date
    Public Property Hasta As Date
End Class
