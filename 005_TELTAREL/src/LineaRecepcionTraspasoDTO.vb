''' <summary>Una partida capturada al recibir un traspaso.</summary>
Public Class LineaRecepcionTraspasoDTO
    ''' <summary>
    ''' Same fields as a surtido line; DetalleReferenciaId links the shipped line.
    ''' </summary>
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    ''' <summary>Id de la partida surtida que se está recibiendo.</summary>
    Public Property DetalleReferenciaId As Long
End Class
