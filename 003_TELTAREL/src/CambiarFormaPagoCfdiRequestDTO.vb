' Holds payment form and payment method strings, plus a user identifier.
Namespace TELTAREL
    Public Class CambiarFormaPagoCfdiRequestDTO
        Public Property FormaPago As String
        Public Property MetodoPago As String
        Public Property UsuarioId As Integer
    End Class
End Namespace
