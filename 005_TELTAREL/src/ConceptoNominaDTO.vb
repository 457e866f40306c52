''' <summary>
''' Holds one concept's settings as plain properties with no logic of its own. Unless they are set,
''' a new instance is an active, editable and removable fixed-amount bonus with no approval
''' required.
''' </summary>
Public Class ConceptoNominaDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Tipo As String = "BONO"
    Public Property TipoValor As String = "MONTO"
    Public Property TipoAplicacion As String = "CAPTURA_NOMINA"
    Public Property TipoCalculo As String = "MONTO_FIJO"
    Public Property Valor As Decimal
    Public Property Factor As Decimal
    Public Property ReglaCodigo As String = ""
    ''' <summary>
    ''' ReglaId and PeriodoId start as Nothing rather than zero, so an unset link can be told apart
    ''' from an Id of 0.
    ''' </summary>
    Public Property ReglaId As Integer?
    Public Property PeriodoId As Integer?
    Public Property Periodicidad As String = ""
    Public Property EditablePrenomina As Boolean = True
    Public Property Removible As Boolean = True
    Public Property RequiereAprobacion As Boolean
    Public Property Activo As Boolean = True
End Class
