''' <summary>
''' Uses Long for MovimientoId and CajaSesionId, Integer for UsuarioId; no logic.
''' </summary>
Friend Class CancelarMovimientoCajaRequestDTO
    Public Property MovimientoId As Long
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    Public Property Ficha As String
End Class
