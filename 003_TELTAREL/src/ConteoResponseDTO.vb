' Response that wraps a single integer count in Total.
Namespace TELTAREL
Public Class ConteoResponseDTO
    Public Property Total As Integer
End Class
End Namespace
