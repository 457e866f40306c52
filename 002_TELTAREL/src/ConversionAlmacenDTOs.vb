''' <summary>
''' A Friend request and a Public info class, both plain properties with no logic linking them.
''' </summary>
Friend Class ConvertirPresentacionRequestDTO
    Public Property FuenteArticuloId As Integer
    Public Property AlmacenId As Integer
    Public Property CantidadBultos As Decimal
    Public Property UsuarioId As Integer
    Public Property Concepto As String
End Class

Public Class FuenteConversionInfo
    Public Property FuenteArticuloId As Integer
    Public Property FuenteCodigo As String
    Public Property FuenteDescripcion As String
    Public Property OrdenSurtido As Integer
    Public Property FactorExacto As Boolean
    ''' <summary>
    ''' Decimal rather than Double keeps factor values exact in base ten; for example, 0.1 stays
    ''' 0.1.
    ''' </summary>
    Public Property FactorAplicable As Decimal
    Public Property FactorNominal As Decimal
    Public Property ExistenciaBultos As Decimal
End Class
