''' <summary>
''' A new mapping starts with Tratamiento NO_TIMBRAR and is active.
''' </summary>
Public Class MapeoConceptoFiscalDTO
    Public Property Id As Integer
    ''' <summary>
    ''' Nullable, so a mapping can exist without any ConceptoId.
    ''' </summary>
    Public Property ConceptoId As Integer?
    Public Property OrigenEspecial As String
    Public Property ConceptoEspecial As String
    Public Property NombreReferencia As String

    ''' <summary>Tratamiento fiscal: GRAVADO_NOMINA, EXCENTO_NOMINA, EGRESO_NO_DESCONTADO, NO_TIMBRAR</summary>
    Public Property Tratamiento As String = "NO_TIMBRAR"

    Public Property CatalogoSat As String

    ''' <summary>Clave del concepto en catálogo SAT (ej: 001, D03, P001)</summary>
    Public Property CodigoSat As String

    Public Property DescripcionSat As String

    ''' <summary>Se muestra en la forma general de nómina</summary>
    Public Property OtorgadoFormaGeneral As Boolean = True

    Public Property Activo As Boolean = True
End Class
