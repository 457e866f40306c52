''' <summary>
''' Carries a single Dias value, held as an Integer and so always whole.
''' </summary>
Class DiasTablaRequestDTO
    Public Property Dias As Integer
End Class
