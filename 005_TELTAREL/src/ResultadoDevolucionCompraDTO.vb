''' <summary>
''' Holds a Long document id, folio text and three Decimal amounts, computing none of them.
''' </summary>
Public Class ResultadoDevolucionCompraDTO
    Public Property DocumentoDevolucionId As Long
    Public Property FolioTexto As String
    Public Property TotalDevuelto As Decimal
    Public Property MontoAplicadoASaldo As Decimal
    Public Property MontoSinResolver As Decimal
End Class
