''' <summary>
''' Returns the saved profile id and a flag marking it as a duplicate.
''' </summary>
Friend Class GuardarPerfilResponseDTO
    Public Property Id As Integer
    Public Property Duplicado As Boolean
End Class
