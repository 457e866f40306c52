''' <summary>
''' Reply after registering a sale, carrying the new document's id.
''' </summary>
Public Class RegistrarVentaResponseDTO
    Public Property DocumentoId As Long
End Class
