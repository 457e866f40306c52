''' <summary>
''' Captures one employee and concept entry over a date range, with an optional value and factor.
''' </summary>
Public Class PrenominaCapturaDTO

    Public Property EmpleadoId As Integer
    Public Property ConceptoId As Integer

    Public Property FechaInicio As Date
    Public Property FechaFin As Date

    ' Identifican el VALOR del concepto
    Public Property Valor As Decimal?
    ''' <summary>
    ''' Nullable, so an unset factor stays Nothing rather than zero.
    ''' </summary>
    Public Property Factor As Decimal?

End Class
