''' <summary>
''' Verification outcome: a success flag plus text that defaults to empty rather than null.
''' </summary>
Public Class ResultadoVerificacionDTO
    Public Property Ok As Boolean
    Public Property Texto As String = ""
End Class
