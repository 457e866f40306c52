''' <summary>
''' Holds one vacancy record as plain properties with no behaviour. Plazas starts at 1 and Activo at
''' True, while SucursalId and FechaCierre may stay Nothing.
''' </summary>
Public Class RhVacanteDTO
    Public Property Id As Integer
    Public Property PuestoId As Integer
    Public Property PuestoNombre As String = ""
    Public Property SucursalId As Integer?
    Public Property SucursalNombre As String = ""
    Public Property Plazas As Integer = 1
    Public Property FechaApertura As Date
    Public Property FechaCierre As Date?
    Public Property Motivo As String = ""
    Public Property Solicita As String = ""
    Public Property Estado As String = ""
    Public Property Observaciones As String = ""
    Public Property Activo As Boolean = True
    ''' <summary>
    ''' An Integer that defaults to 0, holding a count rather than the interview records themselves.
    ''' </summary>
    Public Property Entrevistas As Integer
End Class
