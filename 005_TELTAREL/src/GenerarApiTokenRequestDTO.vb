''' <summary>
''' Holds a single Etiqueta label that defaults to empty.
''' </summary>
Public Class GenerarApiTokenRequestDTO
    Public Property Etiqueta As String = ""
End Class
