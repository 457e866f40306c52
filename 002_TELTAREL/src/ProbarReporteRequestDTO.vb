''' <summary>
''' Carries a Sql text and an Integer Tope, with Valores keyed by name and a list of
''' ReportesPos.ReporteParametroDTO.
''' </summary>
Class ProbarReporteRequestDTO
    Public Property Sql As String
    Public Property Tope As Integer
    Public Property Valores As Dictionary(Of String, String)
    Public Property Parametros As List(Of ReportesPos.ReporteParametroDTO)
End Class
