''' <summary>Cuerpo de error del servidor: el texto para el usuario y, a veces, un codigo.</summary>
Public Class ErrorResponseDTO
    Public Property Mensaje As String
    Public Property Codigo As String
End Class
