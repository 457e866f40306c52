' Price lines for one article and branch; the session id is optional and Lineas may be null.
Namespace TELTAREL
Public Class GuardarPreciosCajaRequestDTO
    Public Property ArticuloId As Integer
    Public Property SucursalId As Integer
    Public Property CajaSesionId As Long?
    Public Property Lineas As List(Of LineaPrecioCajaDTO)
End Class
End Namespace
