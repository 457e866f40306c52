''' <summary>
''' Valores maps string keys to string values, with each key unique as Dictionary requires.
''' </summary>
Class EjecutarReporteRequestDTO
    Public Property Valores As Dictionary(Of String, String)
End Class
