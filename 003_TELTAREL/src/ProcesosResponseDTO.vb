' Holds a list of process strings returned as a response body.
Namespace TELTAREL
Public Class ProcesosResponseDTO
    Public Property Procesos As List(Of String)
End Class
End Namespace
