''' <summary>
''' Wraps a single integer ClienteId; no other fields or logic.
''' </summary>
Friend Class ValidarSatClienteRequestDTO
    Public Property ClienteId As Integer
End Class
