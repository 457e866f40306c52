Namespace TELTAREL
Public Class ExportarExcelRequestDTO
  Public Property Titulo As String
  Public Property Subtitulo As String
  ''' <summary>
  ''' The column count fixes the width of every exported row.
  ''' </summary>
  Public Property Columnas As List(Of String)
  ' "texto" o "numero" por cada columna (alineacion a la derecha)
  Public Property Tipos As List(Of String)
  ' Filas: cada valor llega como JSON (numero / bool / texto / null)
  Public Property Filas As List(Of List(Of System.Text.Json.JsonElement))
End Class
End Namespace
