''' <summary>
''' DTO para representar piezas instaladas con vida útil restante
''' </summary>
Public Class VidaUtilRestanteDTO
    Public Property ArticuloId As Integer
    Public Property CodigoArticulo As String
    Public Property DescripcionArticulo As String
    Public Property PosicionVehiculo As String
    Public Property VidaUtilUnidad As String
    Public Property VidaUtilValor As Decimal
    Public Property FechaInstalacion As Date
    Public Property KilometrajeInstalacion As Decimal?  ' Puede ser NULL
    ''' <summary>
    ''' Both values are stored as given, so nothing here keeps Consumido plus Restante equal to
    ''' VidaUtilValor.
    ''' </summary>
    Public Property Consumido As Decimal
    Public Property Restante As Decimal
End Class
