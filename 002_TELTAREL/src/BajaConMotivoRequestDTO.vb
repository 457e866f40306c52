' Carries a single free-text Motivo string, with no validation or defaults.
Imports System

Class BajaConMotivoRequestDTO
    Public Property Motivo As String
End Class
