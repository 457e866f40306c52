''' <summary>
''' Holds a company, promotion data and one article with decimal Lleva and Paga quantities.
''' </summary>
Friend Class CrearNxMRequestDTO
    Public Property EmpresaId As Integer
    Public Property Promocion As PromocionInfo
    Public Property ArticuloId As Integer
    Public Property Lleva As Decimal
    Public Property Paga As Decimal
End Class
