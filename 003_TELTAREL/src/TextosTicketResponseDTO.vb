' Holds several ticket text lines plus an EnlaceAutofactura value, which defaults to empty.
Namespace TELTAREL
Public Class TextosTicketResponseDTO
    Public Property Textos As List(Of String)
    Public Property EnlaceAutofactura As String = ""
End Class
End Namespace
