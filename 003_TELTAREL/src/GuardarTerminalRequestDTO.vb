' Plain request holder with only auto-properties, where the payment method and the commission
' fields are nullable.
Namespace TELTAREL
Public Class GuardarTerminalRequestDTO
    Public Property Id As Integer
    Public Property CajaId As Integer
    Public Property EsDefault As Boolean
    Public Property FormaPagoId As Integer?
    Public Property RepositorioId As Integer
    Public Property Afiliacion As String
    ''' <summary>
    ''' An omitted commission value stays Nothing instead of defaulting to zero.
    ''' </summary>
    Public Property ComisionPorcentaje As Decimal?
    Public Property ComisionFija As Decimal?
    Public Property ComisionIvaTasa As Decimal?
    Public Property Activo As Boolean
    Public Property UsuarioId As Integer
End Class
End Namespace
