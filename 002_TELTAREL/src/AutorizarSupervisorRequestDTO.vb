''' <summary>
''' Five String properties, no logic; EntidadId is a String, not numeric.
''' </summary>
Friend Class AutorizarSupervisorRequestDTO
    Public Property Usuario As String
    Public Property Password As String
    Public Property Operacion As String
    Public Property Entidad As String
    Public Property EntidadId As String
End Class
