''' <summary>
''' Pairs a MaquiladorId with the PrecioMaquilaDTO rows held in Renglones.
''' </summary>
Class GuardarPreciosMaquilaRequestDTO
    Public Property MaquiladorId As Integer
    Public Property Renglones As List(Of PrecioMaquilaDTO)
End Class
