''' <summary>
''' Pairs a kit article id with one component entry to store.
''' </summary>
Friend Class GuardarComponenteKitRequestDTO
    Public Property KitArticuloId As Integer
    Public Property Componente As ComponenteKitInfo
End Class
