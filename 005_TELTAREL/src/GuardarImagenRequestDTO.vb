''' <summary>
''' Request to store the bytes in Contenido for row Id of table Tabla.
''' </summary>
Public Class GuardarImagenRequestDTO
    Public Property Tabla As String
    Public Property Id As Integer
    Public Property Contenido As Byte()
End Class
