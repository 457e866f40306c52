''' <summary>
''' Describes one item on an employee row: what it is, how it is calculated from a base factor and
''' captured values, and the resulting amount.
''' </summary>
Public Class PrenominaConceptoDTO
    Public Property ConceptoId As Integer
    Public Property Concepto As String     ' NOMBRE / descripcion
    Public Property Tipo As String
    Public Property Origen As String
    Public Property Regla As String
    Public Property TipoCalculo As String
    Public Property FactorBase As Decimal
    Public Property CapturaValor As Decimal
    Public Property CapturaFactor As Decimal
    ''' <summary>
    ''' These flags are strings that default to "No", not Booleans, so checks must compare the text.
    ''' </summary>
    Public Property Aprobado As String = "No"
    Public Property EditablePrenomina As String = "No"
    Public Property Removible As String = "No"
    Public Property Importe As Decimal
    Public Property Observacion As String = ""

    ' Nuevos campos para conceptos de tiempo extra
    Public Property HorasExtra As Decimal?
    Public Property DiasHorasExtra As Integer?
    Public Property TipoHorasSat As String ' "Dentro","Fuera","Festivo"
End Class
