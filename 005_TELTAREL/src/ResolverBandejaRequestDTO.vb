''' <summary>
''' Carries a request's UsuarioId and Motivo together with optional ids and an optional amount.
''' Renglones has no initializer, so it stays Nothing unless it is assigned.
''' </summary>
Public Class ResolverBandejaRequestDTO
    Public Property UsuarioId As Integer
    Public Property Motivo As String = ""
    Public Property AlmacenId As Nullable(Of Integer)
    Public Property RepositorioFinancieroId As Nullable(Of Integer)
    Public Property FormaPagoId As Nullable(Of Integer)
    Public Property Renglones As List(Of RenglonRecibidoDTO)
    Public Property MontoRecibido As Nullable(Of Decimal)
End Class
