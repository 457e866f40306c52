' Holds the input for adding a quantity of an article to a cart; UnidadId is nullable, so the unit
' may be omitted.
Namespace TELTAREL
    Public Class DatosAltaCarritoRequestDTO
        Public Property ArticuloId As Integer
        Public Property AlmacenId As Integer
        Public Property CantidadCapturada As Decimal
        Public Property UnidadId As Integer?
        Public Property LineasYaEnCarrito As List(Of LineaCarritoExistenteDTO)
    End Class
End Namespace
