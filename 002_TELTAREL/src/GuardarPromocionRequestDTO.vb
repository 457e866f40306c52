''' <summary>
''' Pairs a company id with the promotion data to save.
''' </summary>
Friend Class GuardarPromocionRequestDTO
    Public Property EmpresaId As Integer
    Public Property Promocion As PromocionInfo
End Class
