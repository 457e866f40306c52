' Auto-close run result with a count, session ids and error texts; both lists start empty, not
' Nothing.
Namespace TELTAREL
Public Class AutoCierreResultadoDTO
    Public Property Cerradas As Integer
    Public Property Sesiones As New List(Of Long)
    Public Property Errores As New List(Of String)
End Class
End Namespace
