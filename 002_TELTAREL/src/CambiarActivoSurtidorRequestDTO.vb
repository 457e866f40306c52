''' <summary>
''' Pairs an integer Id with a Boolean Activo flag, nothing more.
''' </summary>
Friend Class CambiarActivoSurtidorRequestDTO
    Public Property Id As Integer
    Public Property Activo As Boolean
End Class
