''' <summary>
''' Holds one calculated run for a period and branch, with its employee rows and totals. Estado
''' starts as "SIN GUARDAR", and the text fields start as empty strings rather than Nothing.
''' </summary>
Public Class PrenominaCalculoDTO
    Public Property PrenominaId As Integer
    Public Property Estado As String = "SIN GUARDAR"
    Public Property PeriodoId As Integer
    Public Property SucursalId As Integer
    Public Property FechaInicio As Date
    Public Property FechaFin As Date

    Public Property Bloqueo As String = ""
    Public Property Advertencia As String = ""

    ''' <summary>
    ''' The list is created empty with each instance, so rows can be added without creating it
    ''' first.
    ''' </summary>
    Public Property Empleados As New List(Of PrenominaEmpleadoDTO)

    ' Totales de la prenómina
    Public Property TotalSueldoBase As Decimal
    Public Property TotalBonos As Decimal
    Public Property TotalViajes As Decimal
    Public Property TotalDeducciones As Decimal
    Public Property TotalNeto As Decimal
    Public Property DondeSalioElDinero As String = ""


End Class
