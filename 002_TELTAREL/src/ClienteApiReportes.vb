''' <summary>
''' Report import request and export response, each carrying its content as a string.
''' </summary>
Friend Class ImportarReporteRequestDTO
    Public Property Contenido As String
    Public Property EmpresaId As Integer?
End Class

Friend Class ExportarReporteResponseDTO
    Public Property Contenido As String
End Class
