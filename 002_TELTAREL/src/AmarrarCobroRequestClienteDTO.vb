''' <summary>
''' Pairs a charge id with a document id as one request payload.
''' </summary>
Friend Class AmarrarCobroRequestClienteDTO
    Public Property CobroId As Long
    Public Property DocumentoId As Long
End Class
