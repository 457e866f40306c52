''' <summary>
''' Request body naming the purchase document, the acting user and the reason.
''' </summary>
Public Class CancelarCompraRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
