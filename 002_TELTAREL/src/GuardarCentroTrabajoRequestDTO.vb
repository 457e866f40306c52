''' <summary>
''' Mirrors one record with Id, Codigo, Nombre, Tipo, Descripcion, a Decimal CostoHora and an Activo
''' flag, with no validation.
''' </summary>
Class GuardarCentroTrabajoRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Tipo As String
    Public Property CostoHora As Decimal
    Public Property Descripcion As String
    Public Property Activo As Boolean
End Class
