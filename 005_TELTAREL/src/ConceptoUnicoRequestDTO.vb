''' <summary>
''' Carries employee, concept and period ids with a date range, an amount and a reason.
''' </summary>
Public Class ConceptoUnicoRequestDTO

    Public Property EmpleadoId As Integer
    Public Property ConceptoId As Integer
    Public Property PeriodoId As Integer

    Public Property FechaInicio As Date
    Public Property FechaFin As Date

    Public Property Importe As Decimal
    Public Property Motivo As String

End Class
