''' <summary>
''' Holds an EmpleadoId, a TurnoId and a Desde date as a plain data carrier.
''' </summary>
Class AsignarTurnoRequestDTO
    Public Property EmpleadoId As Integer
    Public Property TurnoId As Integer
    Public Property Desde As Date

End Class
