''' <summary>
''' Summarizes one prenomina: period label, dates, employee count, and neto, paid and pending
''' amounts.
''' </summary>
Public Class NominaPorPagarDTO
    Public Property PrenominaId As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing on new instances.
    ''' </summary>
    Public Property Periodo As String = ""

    Public Property FechaInicio As Date
    Public Property FechaFin As Date

    Public Property Empleados As Integer

    Public Property Neto As Decimal
    Public Property Pagado As Decimal
    Public Property PorPagar As Decimal
End Class
