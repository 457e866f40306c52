''' <summary>
''' Pairs a SucursalId with a single Corte date and carries no logic.
''' </summary>
Class GenerarPeriodosRequestDTO
    Public Property SucursalId As Integer
    Public Property Corte As Date
End Class
