''' <summary>
''' A plain data holder in which CajaSesionId may stay Nothing and Lineas starts as Nothing.
''' </summary>
Class GuardarPreciosCajaRequestDTO
    Public Property ArticuloId As Integer
    Public Property SucursalId As Integer
    Public Property CajaSesionId As Long?
    Public Property Lineas As List(Of LineaPrecioCajaDTO)
End Class
