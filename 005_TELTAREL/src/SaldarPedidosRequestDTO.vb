''' <summary>
''' Public request carrier; DocumentoIds holds Long values, which allows values beyond Integer's
''' range.
''' </summary>
Public Class SaldarPedidosRequestDTO
    Public Property DocumentoIds As List(Of Long)
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
