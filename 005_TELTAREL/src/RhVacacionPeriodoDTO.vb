''' <summary>
''' Holds one employee vacation period per service year: start, end and prescription dates, decimal
''' day counts for entitled, taken, paid and balance, and a closed flag.
''' </summary>
Public Class RhVacacionPeriodoDTO
    Public Property Id As Integer
    Public Property EmpleadoId As Integer
    Public Property AnioServicio As Integer
    Public Property FechaInicio As Date
    Public Property FechaFin As Date
    Public Property FechaPrescripcion As Date
    Public Property DiasDerecho As Decimal
    Public Property DiasGozados As Decimal
    Public Property DiasPagados As Decimal
    Public Property DiasSaldo As Decimal
    Public Property Cerrado As Boolean
End Class
