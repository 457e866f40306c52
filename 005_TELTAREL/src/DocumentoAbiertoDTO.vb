''' <summary>
''' Holds one document's values as plain properties with no logic; Tipo, Concepto and Cancelacion
''' start empty, while Folio starts as Nothing and Vence may stay unset.
''' </summary>
Public Class DocumentoAbiertoDTO
    Public Property DocumentoId As Long
    Public Property Folio As String
    Public Property Fecha As DateTime
    Public Property Total As Decimal
    Public Property Saldo As Decimal
    Public Property Vence As DateTime?
    Public Property Tipo As String = ""
    Public Property Concepto As String = ""
    Public Property FolioNumero As Long
    Public Property Cancelacion As String = ""
End Class
