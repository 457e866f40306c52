' Groups a document type code, branch id, optional cash-session id and list of purchase lines into
' one request payload.
Namespace TELTAREL
Public Class EvaluarVariacionCostoRequestDTO
    Public Property TipoDocumentoCodigo As String
    Public Property SucursalId As Integer
    Public Property CajaSesionId As Long?
    Public Property Lineas As List(Of LineaCompraDTO)
End Class
End Namespace
