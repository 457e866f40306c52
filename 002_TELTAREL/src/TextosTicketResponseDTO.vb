''' <summary>
''' Holds a list of strings, which stays Nothing until assigned, plus EnlaceAutofactura, which
''' starts empty.
''' </summary>
Public Class TextosTicketResponseDTO
    Public Property Textos As List(Of String)
    Public Property EnlaceAutofactura As String = ""
End Class
