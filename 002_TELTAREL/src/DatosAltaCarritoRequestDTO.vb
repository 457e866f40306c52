''' <summary>
''' Friend request carrier; UnidadId is nullable, so omitting it yields Nothing rather than 0.
''' </summary>
Friend Class DatosAltaCarritoRequestDTO
    Public Property ArticuloId As Integer
    Public Property AlmacenId As Integer
    Public Property CantidadCapturada As Decimal
    Public Property UnidadId As Integer?
    Public Property LineasYaEnCarrito As List(Of LineaCarritoExistenteDTO)
End Class
