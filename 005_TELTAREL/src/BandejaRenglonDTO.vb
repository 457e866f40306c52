''' <summary>
''' Holds one line: quantity, unit cost, discount percentage and amount, plus the source code,
''' description, unit code and factor it arrived with. SinLigar is recomputed on every read and is
''' True only when ArticuloId is zero or negative and CodigoOrigen is non-empty. For example,
''' ArticuloId 0 with CodigoOrigen "X1" gives True, while ArticuloId 15 or an empty CodigoOrigen
''' gives False. Recibida stays Nothing until a received quantity is set.
''' </summary>
Public Class BandejaRenglonDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Articulo As String = ""
    Public Property Unidad As String = ""
    Public Property Cantidad As Decimal
    Public Property CostoUnitario As Decimal
    Public Property DescuentoPct As Decimal
    Public Property UnidadId As Nullable(Of Integer)
    Public Property DetalleId As Nullable(Of Int64)
    Public Property Surtida As Decimal
    Public Property DocumentoId As Nullable(Of Int64)
    Public Property Importe As Decimal
    Public Property CodigoOrigen As String = ""
    Public Property DescripcionOrigen As String = ""
    Public Property UnidadCodigoOrigen As String = ""
    Public Property FactorOrigen As Decimal
    Public ReadOnly Property SinLigar As Boolean
        Get
            Return ArticuloId <= 0 AndAlso Not String.IsNullOrEmpty(CodigoOrigen)
        End Get
    End Property
    ' Cantidad realmente recibida de este renglón.
    Public Property Recibida As Nullable(Of Decimal)
    ' Explicación libre de la diferencia cuando Recibida < Cantidad original.
    Public Property MotivoDiferencia As String = ""
End Class
