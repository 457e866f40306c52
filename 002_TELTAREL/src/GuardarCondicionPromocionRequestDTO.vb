''' <summary>
''' Pairs a promotion id with one condition entry to store.
''' </summary>
Friend Class GuardarCondicionPromocionRequestDTO
    Public Property PromocionId As Integer
    Public Property Condicion As CondicionPromocionInfo
End Class
