''' <summary>
''' Pairs a token's Id with its Token string; both default to empty rather than Nothing.
''' </summary>
Public Class ApiTokenGeneradoDTO
    Public Property Id As String = ""
    Public Property Token As String = ""
End Class
