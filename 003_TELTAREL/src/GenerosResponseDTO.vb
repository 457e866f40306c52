' Holds a list of genre strings returned as a response body.
Namespace TELTAREL
Public Class GenerosResponseDTO
    Public Property Generos As List(Of String)
End Class
End Namespace
