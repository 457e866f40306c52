''' <summary>
''' Holds one bank record: id, SAT key, name, legal name and active flag.
''' </summary>
Friend Class GuardarBancoRequestDTO
    Public Property Id As Integer
    Public Property ClaveSat As String
    Public Property Nombre As String
    Public Property RazonSocial As String
    Public Property Activo As Boolean
End Class
