Namespace TELTAREL
''' <summary>
''' Request that sets a client's credit limit and payment term.
''' </summary>
Public Class CreditoClienteRequestDTO
    Public Property ClienteId As Integer
    ''' <summary>Monto tope de crédito.</summary>
    Public Property Limite As Decimal
    ''' <summary>Días de plazo para pagar la venta a crédito.</summary>
    Public Property PlazoDias As Integer
End Class
End Namespace
