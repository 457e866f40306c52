' Holds a single ticket text string returned as a response body.
Namespace TELTAREL
Public Class TextoTicketResponseDTO
    Public Property Texto As String
End Class
End Namespace
