''' <summary>
''' Wraps one Boolean result, Valor, in an object-shaped response.
''' </summary>
Class BooleanResponseDTO
    Property Valor As Boolean
End Class
