''' <summary>Una partida capturada para la solicitud de traspaso (otra sucursal → esta).</summary>
Public Class LineaSolicitudTraspasoDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    ''' <summary>
    ''' UnidadId is nullable, so a line can be captured without a unit.
    ''' </summary>
    Public Property UnidadId As Integer?
End Class
