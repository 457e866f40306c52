Public Class LineaDevolucionDTO
    Public Property DetalleId As Long
    Public Property Cantidad As Decimal
End Class

Public Class FormasDevolucionDTO
    Public Property Debe As Decimal        ' lo que falta por cubrir (a partir de ultimo)
    Public Property MedioNombre As String  ' puede ser propuesta
    Public Property MedioMaximo As Decimal ' maximo dado por la marcha negativa del medio
    ''' <summary>
    ''' Check for -1 before comparing: taking the smaller of this and another limit would otherwise
    ''' give -1 and block any cash refund.
    ''' </summary>
    Public Property EfectivoMaximo As Decimal = -1D ' maximo dado por la marcha negativa del efectivo (si currentposon) en -1 se entiende infinito
End Class

Public Class ResultadoDevolucionDTO
    Public Property DocumentoDevolucionId As Long
    Public Property FolioTexto As String
    Public Property TotalDevuelto As Decimal
    Public Property MontoEfectivoDevuelto As Decimal
    Public Property MontoNotaCredito As Decimal
    Public Property MontoSinResolver As Decimal
    Public Property MontoVale As Decimal
    Public Property MontoMismoMedio As Decimal
    Public Property Forma As String ' Efectivo, Vale, Mix, NotaCredito  ( referencia al caso, no las classes NC,.)
    Public Property RequiereNotaCredito As Boolean
    ''' <summary>
    ''' Starts empty rather than Nothing, so readers need no null check.
    ''' </summary>
    Public Property DondeSalioElDinero As String = ""
End Class
