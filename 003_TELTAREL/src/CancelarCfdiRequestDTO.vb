' Bundles a Long document identifier, a reason, the user, and UuidSustitucion and Ficha strings,
' plus per-line observations and a correction object from FacturacionElectronicaPos.
Namespace TELTAREL
    Public Class CancelarCfdiRequestDTO
        Public Property DocumentoId As Long
        Public Property Motivo As String
        Public Property UsuarioId As Integer
        Public Property UuidSustitucion As String
        Public Property Ficha As String
        Public Property ObservacionesPartidas As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO)
        Public Property Correccion As FacturacionElectronicaPos.CorreccionCfdiDTO
    End Class
End Namespace
