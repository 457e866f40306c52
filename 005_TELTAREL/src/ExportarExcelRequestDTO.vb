''' <summary>
''' Cuerpo del POST para exportar a Excel o PDF: titulo, subtitulo y tabla.
''' Tipos mapea, por columna, cada valor a numero, fecha o texto.
''' </summary>
Public Class ExportarExcelRequestDTO
    Public Property Titulo As String
    Public Property Subtitulo As String
    Public Property Columnas As List(Of String)
    Public Property Tipos As List(Of String)
    ''' <summary>
    ''' Raw JSON cells per row; cells past Columnas are dropped, missing ones stay empty.
    ''' </summary>
    Public Property Filas As List(Of List(Of System.Text.Json.JsonElement))
End Class
