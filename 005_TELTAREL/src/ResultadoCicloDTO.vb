''' <summary>
''' Holds a success flag, two integer counts, Subidos and Bajados, and a message.
''' </summary>
Public Class ResultadoCicloDTO
    Public Property Ok As Boolean
    Public Property Subidos As Integer
    Public Property Bajados As Integer
    Public Property Mensaje As String = ""
End Class
