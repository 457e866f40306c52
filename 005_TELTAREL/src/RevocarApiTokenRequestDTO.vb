''' <summary>
''' Holds a single Id string that defaults to empty.
''' </summary>
Public Class RevocarApiTokenRequestDTO
    Public Property Id As String = ""
End Class
