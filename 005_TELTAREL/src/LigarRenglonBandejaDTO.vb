''' <summary>
''' Pairs an Indice with an ArticuloId as two settable integers, both defaulting to zero.
''' </summary>
Public Class LigarRenglonBandejaDTO
    Public Property Indice As Integer
    Public Property ArticuloId As Integer
End Class
