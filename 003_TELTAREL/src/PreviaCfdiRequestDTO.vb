' Holds a Sustituir flag plus the same per-line observation and correction types that
' CancelarCfdiRequestDTO uses.
Namespace TELTAREL
    Public Class PreviaCfdiRequestDTO
        Public Property Sustituir As Boolean
        Public Property ObservacionesPartidas As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO)
        Public Property Correccion As FacturacionElectronicaPos.CorreccionCfdiDTO
    End Class
End Namespace
