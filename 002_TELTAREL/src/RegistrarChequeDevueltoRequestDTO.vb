''' <summary>
''' Nullable CajaSesionId and RepositorioComisionId may be omitted; Comision is a Decimal, and
''' DocumentoDineroId a Long.
''' </summary>
Friend Class RegistrarChequeDevueltoRequestDTO
    Public Property Familia As String

    Public Property DocumentoDineroId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    Public Property Comision As Decimal
    Public Property CajaSesionId As Long?
    Public Property RepositorioComisionId As Integer?
End Class
