''' <summary>Una partida con la cantidad que la sucursal origen decide mandar (surtido).</summary>
Public Class LineaSurtidoTraspasoDTO
    ''' <summary>
    ''' Same fields as a request line, plus a link to the requested line.
    ''' </summary>
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    ''' <summary>Id de la partida pedida que se está surtiendo.</summary>
    Public Property DetalleReferenciaId As Long
End Class
