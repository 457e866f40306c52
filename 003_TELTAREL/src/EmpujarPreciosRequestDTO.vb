' Request body holding a single site code, empty by default rather than null.
Namespace TELTAREL
Public Class EmpujarPreciosRequestDTO
    Public Property SitioCodigo As String = ""
End Class
End Namespace
