''' <summary>
''' Pairs an integer Orden with a Leyenda text; no logic.
''' </summary>
Public Class CopiaTicketDTO
    Public Property Orden As Integer
    Public Property Leyenda As String
End Class
