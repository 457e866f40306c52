' Response pairing the generation number read for a query with the changed article ids.
Namespace TELTAREL
Public Class PreciosCambiosResponseDTO
    Public Property Gen As Long
    Public Property Articulos As List(Of Integer)
End Class
End Namespace
