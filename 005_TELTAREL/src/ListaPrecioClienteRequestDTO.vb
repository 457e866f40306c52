''' <summary>
''' Request carrying only a price list id, which is 0 when left unset.
''' </summary>
Public Class ListaPrecioClienteRequestDTO
    Public Property ListaPrecioId As Integer
End Class
