''' <summary>
''' Wraps the payment sources, starting as an empty list rather than Nothing.
''' </summary>
Public Class PagarNominaRequestDTO

    Public Property Fuentes As New List(Of FuentePagoNominaDTO)

End Class
