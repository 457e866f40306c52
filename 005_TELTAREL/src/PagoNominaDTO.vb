''' <summary>
''' Reports a prenomina's payment state, totals and abonos, the list starting empty.
''' </summary>
Public Class PagoNominaDTO
    Public Property PrenominaId As Integer
    Public Property Estado As String = ""

    Public Property Neto As Decimal
    Public Property Pagado As Decimal
    Public Property PorPagar As Decimal

    Public Property Abonos As New List(Of AbonoNominaDTO)
End Class
