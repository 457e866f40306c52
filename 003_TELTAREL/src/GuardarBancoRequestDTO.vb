' Holds the fields sent in to save one bank catalog entry, including SAT key and active flag.
Namespace TELTAREL
Public Class GuardarBancoRequestDTO
    Public Property Id As Integer
    Public Property ClaveSat As String
    Public Property Nombre As String
    Public Property RazonSocial As String
    Public Property Activo As Boolean
End Class
End Namespace
