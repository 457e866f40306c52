''' <summary>
''' Pairs a promotion id with one reward entry to store.
''' </summary>
Friend Class GuardarPremioPromocionRequestDTO
    Public Property PromocionId As Integer
    Public Property Premio As PremioPromocionInfo
End Class
