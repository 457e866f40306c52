''' <summary>
''' Sale and purchase return requests, each naming the original document by id along with its lines;
''' only the sale request has a nullable CajaSesionId and a Forma.
''' </summary>
Public Class RegistrarDevolucionRequestDTO
    Public Property DocumentoOriginalId As Long
    Public Property Lineas As List(Of LineaDevolucionDTO)
    Public Property UsuarioId As Integer
    Public Property CajaSesionId As Long?
    Public Property Motivo As String
    Public Property Forma As String
End Class

Public Class RegistrarDevolucionCompraRequestDTO
    Public Property DocumentoOriginalId As Long
    Public Property Lineas As List(Of LineaDevolucionCompraDTO)
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class
