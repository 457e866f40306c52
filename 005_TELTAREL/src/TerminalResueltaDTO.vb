' Configuracion que debe aplicar una venta para cobrar con tarjeta:
' la terminal resuelta, su repositorio y sus comisiones.
Public Class TerminalResueltaDTO

    ''' <summary>
    ''' Nullable, unlike RepositorioId, so a resolved configuration can carry a repository and
    ''' commissions with no terminal set.
    ''' </summary>
    Public Property TerminalId As Integer?
    Public Property RepositorioId As Integer
    Public Property RepositorioNombre As String
    Public Property BancoNombre As String
    Public Property Afiliacion As String
    Public Property ComisionPorcentaje As Decimal
    Public Property ComisionFija As Decimal
    Public Property ComisionIvaTasa As Decimal
    Public Property CausaComision As Boolean
    Public Property Origen As String
    Public Property OrigenComision As String

End Class
