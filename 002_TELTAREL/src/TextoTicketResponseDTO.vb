''' <summary>Respuesta cuando el endpoint devuelve solo un string (ticket, folio, etc.).</summary>
Friend Class TextoTicketResponseDTO
    ''' <summary>
    ''' Nothing when the field is absent, as with any String property here.
    ''' </summary>
    Public Property Texto As String
End Class
