' Period and branch ids, a date range, a close flag and payment sources.
Namespace TELTAREL
Public Class PrenominaRequestDTO
    Public Property PeriodoId As Integer
    Public Property SucursalId As Integer
    Public Property FechaInicio As Date
    Public Property FechaFin As Date
    Public Property Cerrar As Boolean
    ''' <summary>
    ''' Stays Nothing until assigned, since no list is created here.
    ''' </summary>
    Public Property Fuentes As List(Of FuentePagoNominaDTO)
End Class
End Namespace
