' Holds a list of module strings returned as a response body.
Namespace TELTAREL
Public Class ModulosResponseDTO
    Public Property Modulos As List(Of String)
End Class
End Namespace
