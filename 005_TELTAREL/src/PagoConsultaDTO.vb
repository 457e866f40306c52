''' <summary>
''' One payment of a document: its payment form, amount and reference.
''' </summary>
Public Class PagoConsultaDTO
    Public Property FormaPago As String
    Public Property Importe As Decimal
    Public Property Referencia As String
End Class
