''' <summary>
''' Holds four settable strings; nothing here decodes the content or checks the status code.
''' </summary>
Public Class PaqueteDescargaSatResponseDTO
    Public Property IdPaquete As String
    Public Property CodEstatus As String
    Public Property Mensaje As String
    Public Property ContenidoBase64 As String
End Class
