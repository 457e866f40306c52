''' <summary>
''' Plain data carriers for transfer lines: a devolución type and a regreso type with identical
''' fields, plus counts of transfers pending to send and receive.
''' </summary>
Public Class LineaDevolucionTraspasoDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    ''' <summary>
    ''' Nothing means no unit was set.
    ''' </summary>
    Public Property UnidadId As Integer?
    Public Property DetalleReferenciaId As Long ' Renglón de la salida de traspaso que se regresa
End Class

Public Class LineaRegresoTraspasoDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    Public Property DetalleReferenciaId As Long
End Class

Public Class PendientesTraspasoCajaDTO
    Public Property PorEnviar As Integer
    Public Property PorRecibir As Integer
End Class
