''' <summary>
''' Plain data holder for an employee record linked to a time clock, with Activo defaulting to true.
''' </summary>
Public Class EmpleadoRelojDTO
    Public Property Id As Integer
    Public Property NumeroChecada As Integer
    Public Property Nombre As String
    Public Property SucursalId As Integer?
    Public Property RelojOrigenId As Integer?
    Public Property EmpleadoId As Integer?
    Public Property Activo As Boolean = True
End Class
