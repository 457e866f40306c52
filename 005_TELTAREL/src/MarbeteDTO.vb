''' <summary>
''' Plain data holder with no logic, where the nullable ArticuloId and CantidadContada let an
''' article link or counted quantity stay unset.
''' </summary>
Public Class MarbeteDTO
    Public Property Id As Long
    Public Property NumeroMarbete As Integer
    Public Property ArticuloId As Integer?
    Public Property CodigoArticulo As String
    Public Property DescripcionArticulo As String
    Public Property ExistenciaTeorica As Decimal
    Public Property CantidadContada As Decimal?
    Public Property Estatus As String
End Class
