''' <summary>
''' Holds one record's values as settable properties with no logic; Tipo, Concepto and Beneficiario
''' start as empty strings, while Ficha, FichaProyecto and the nullable ids start as Nothing.
''' </summary>
Public Class MovimientoRepositorioPropioDTO
    Public Property Tipo As String = ""
    Public Property Importe As Decimal
    Public Property Concepto As String = ""
    Public Property ConceptoGastoId As Integer?
    Public Property Beneficiario As String = ""
    Public Property UsuarioId As Integer
    Public Property DestinoId As Integer?
    Public Property Ficha As String
    Public Property ProyectoId As Integer?
    Public Property FichaProyecto As String
    Public Property Ampliacion As Boolean
End Class
