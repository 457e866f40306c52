''' <summary>
''' One ticket included in a document, with its folio text, date and total.
''' </summary>
Public Class TicketIncluidoConsultaDTO
    Public Property FolioTexto As String
    Public Property Fecha As Date
    Public Property Total As Decimal
End Class
