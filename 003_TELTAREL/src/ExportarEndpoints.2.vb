' Two POST endpoints turn a table sent by the client into a downloadable file: an .xlsx built by
' ExportarExcel, or a PDF built by ExportarPdf. Both validate the request the same way, and both
' fit each row to the column count before handing it to the generator. The Excel path converts
' each cell with Valor into Decimal, Boolean, Date or string, so the sheet gets typed values. The
' PDF path needs only strings, and uses the column types just to right-align "numero" columns. Any
' exception while building either file becomes a 400 carrying the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Imports System.Globalization

Namespace TELTAREL
Public Module ExportarEndpoints

  ''' Genera el .xlsx a partir de la tabla enviada por el cliente y lo
  ''' devuelve como archivo binario.
  Public Sub Mapear(app As WebApplication)
    app.MapPost("/api/exportar/excel", Function(req As ExportarExcelRequestDTO) As IResult
                                         ' A zero current user ID is rejected with 400 before any
                                         ' request data is examined.
                                         If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
                                         ' These checks run outside the Try, so an empty column
                                         ' list gets this fixed message rather than one from the
                                         ' generator.
                                         If req Is Nothing OrElse req.Columnas Is Nothing OrElse req.Columnas.Count = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay columnas para exportar."})
                                         Try
                                           Dim hoja As New ExportarExcel.HojaExcel With {.Titulo = If(req.Titulo, ""), .Subtitulo = If(req.Subtitulo, "")}
                                           hoja.Columnas.AddRange(req.Columnas)
                                           ' A null Filas is treated as no rows, so the file still
                                           ' gets its title and header.
                                           For Each fila In If(req.Filas, New List(Of List(Of System.Text.Json.JsonElement)))
                                             ' The cell array is sized to the column count, so a
                                             ' short row leaves its trailing cells as Nothing.
                                             Dim celdas(req.Columnas.Count - 1) As Object
                                             ' Math.Min drops extra values: with 3 columns, a
                                             ' 5-value row keeps only the first 3, and a 2-value
                                             ' row leaves the third cell empty.
                                             For c As Integer = 0 To Math.Min(fila.Count, req.Columnas.Count) - 1
                                               ' A missing type defaults to "texto", which makes
                                               ' Valor keep strings as they arrived.
                                               Dim tipo As String = If(req.Tipos IsNot Nothing AndAlso c < req.Tipos.Count, req.Tipos(c), "texto")
                                               celdas(c) = Valor(fila(c), tipo)
                                             Next
                                             hoja.Filas.Add(celdas)
                                           Next
                                           Dim bytes = ExportarExcel.Generar(hoja)
                                           Return Results.File(bytes, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", ExportarExcel.NombreArchivo(req.Titulo))
                                         Catch ex As Exception
                                           ' This also catches a JSON number too large for
                                           ' Decimal, since GetDecimal throws for it in Valor.
                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                         End Try
                                       End Function)

    ' Exportacion a PDF con el mismo patron: el cliente manda titulo,
    ' columnas, tipos (para alinear numericas a la derecha) y filas; el
    ' servidor genera el PDF con la empresa activa en el encabezado y lo
    ' devuelve como descarga.
    app.MapPost("/api/exportar/pdf", Function(req As ExportarExcelRequestDTO) As IResult
                                       If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
                                       If req Is Nothing OrElse req.Columnas Is Nothing OrElse req.Columnas.Count = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay columnas para exportar."})
                                       Try
                                         Dim t As New ExportarPdf.TablaPdf With {.Titulo = If(req.Titulo, ""), .Subtitulo = If(req.Subtitulo, "")}
                                         t.Columnas.AddRange(req.Columnas)
                                         For c As Integer = 0 To req.Columnas.Count - 1
                                           ' Only "numero" matters for the PDF; the stored column
                                           ' indexes mark which cells align right.
                                           If req.Tipos IsNot Nothing AndAlso c < req.Tipos.Count AndAlso req.Tipos(c) = "numero" Then t.AlineaDerecha.Add(c)
                                         Next
                                         For Each fila In If(req.Filas, New List(Of List(Of System.Text.Json.JsonElement)))
                                           Dim celdas(req.Columnas.Count - 1) As String
                                           For c As Integer = 0 To Math.Min(fila.Count, req.Columnas.Count) - 1
                                             Dim e = fila(c)
                                             ' PDF cells are all text: null becomes empty, strings
                                             ' are unquoted via GetString, and numbers keep their
                                             ' raw JSON text.
                                             celdas(c) = If(e.ValueKind = System.Text.Json.JsonValueKind.Null OrElse e.ValueKind = System.Text.Json.JsonValueKind.Undefined, "",
                                                    If(e.ValueKind = System.Text.Json.JsonValueKind.String, e.GetString(), e.ToString()))
                                           Next
                                           t.Filas.Add(celdas)
                                         Next
                                         Dim bytes = ExportarPdf.GenerarConEmpresaActiva(t)
                                         Return Results.File(bytes, "application/pdf", ExportarPdf.NombreArchivo(req.Titulo))
                                       Catch ex As Exception
                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                       End Try
                                     End Function)
  End Sub

  ' Convierte el valor JSON a objeto CLR respetando el tipo de columna, para
  ' que Excel reciba numeros/fechas como tales y pueda sumar/ordenar.
  Private Function Valor(e As System.Text.Json.JsonElement, tipo As String) As Object
    ' The JSON kind is checked first, and tipo is consulted only for strings, so a JSON number in
    ' a "texto" column still becomes a Decimal.
    Select Case e.ValueKind
      Case System.Text.Json.JsonValueKind.Undefined, System.Text.Json.JsonValueKind.Null
        Return Nothing
      Case System.Text.Json.JsonValueKind.Number
        Return e.GetDecimal()
      Case System.Text.Json.JsonValueKind.True
        Return True
      Case System.Text.Json.JsonValueKind.False
        Return False
      Case System.Text.Json.JsonValueKind.String
        Dim s As String = e.GetString()
        If tipo = "numero" Then
          Dim d As Decimal
          ' Commas and "$" are stripped before an invariant-culture parse, so "$1,234.50" becomes
          ' 1234.50; text that fails to parse falls through and is returned unchanged.
          If Decimal.TryParse(s.Replace(",", "").Replace("$", "").Trim(), System.Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d
        ElseIf tipo = "fecha" Then
          Dim f As Date
          ' FormatoPos.LeerFecha is tried before the fixed ISO formats below.
          If FormatoPos.LeerFecha(s, f) Then Return f
          ' The FFFFFFF pattern takes up to seven optional fractional-second digits.
          If Date.TryParseExact(s, {"yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then Return f
        End If
        ' Strings that fail conversion, or belong to other column types, go to the sheet as text.
        Return s
      Case Else
        ' Arrays and objects are written as their JSON text.
        Return e.ToString()
    End Select
  End Function
End Module
End Namespace
