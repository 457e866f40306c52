' Turns a table sent by the client (title, subtitle, column names, type hints for each column and
' rows of raw JSON values) into a downloadable Excel or PDF file. Both routes first check for a
' session user and at least one column. They then copy the rows into the generator's own model,
' ExportarExcel.HojaExcel or ExportarPdf.TablaPdf, and return the generated bytes with the
' matching content type and file name. The Excel path converts each cell to a typed value through
' Valor, while the PDF path flattens cells to text and uses the type hints only for right
' alignment. Any exception while building or generating becomes a 400 with its message.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Builder

Namespace TELTAREL
''' <summary>
''' Exportacion generica a Excel y PDF. Recibe titulo, subtitulo y tabla
''' (columnas, tipos y filas) y devuelve el archivo para descargar.
''' </summary>
Public Module ExportarEndpoints

    Public Sub Mapear(app As WebApplication)

        app.MapPost("/api/exportar/excel",
            Function(req As ExportarExcelRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
                End If
                ' Rows are not required: a request with columns but no Filas still produces a file
                ' holding only the header.
                If req Is Nothing OrElse req.Columnas Is Nothing OrElse req.Columnas.Count = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay columnas para exportar."})
                End If
                Try
                    Dim hoja As New ExportarExcel.HojaExcel With {.Titulo = If(req.Titulo, ""), .Subtitulo = If(req.Subtitulo, "")}
                    hoja.Columnas.AddRange(req.Columnas)
                    For Each fila In If(req.Filas, New List(Of List(Of System.Text.Json.JsonElement)))
                        ' Each row array is sized to the column count, so with 3 columns a 2-cell
                        ' row leaves the last slot Nothing and a 5-cell row keeps only its first 3
                        ' cells.
                        Dim vals(req.Columnas.Count - 1) As Object
                        For i = 0 To Math.Min(fila.Count, req.Columnas.Count) - 1
                            ' A missing or short Tipos list makes the remaining columns "texto",
                            ' which Valor leaves as plain strings.
                            Dim tipo As String = If(req.Tipos IsNot Nothing AndAlso i < req.Tipos.Count, req.Tipos(i), "texto")
                            vals(i) = Valor(fila(i), tipo)
                        Next
                        hoja.Filas.Add(vals)
                    Next
                    Return Results.File(ExportarExcel.Generar(hoja),
                        "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                        ExportarExcel.NombreArchivo(req.Titulo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/exportar/pdf",
            Function(req As ExportarExcelRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
                End If
                If req Is Nothing OrElse req.Columnas Is Nothing OrElse req.Columnas.Count = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay columnas para exportar."})
                End If
                Try
                    Dim tabla As New ExportarPdf.TablaPdf With {.Titulo = If(req.Titulo, ""), .Subtitulo = If(req.Subtitulo, "")}
                    tabla.Columnas.AddRange(req.Columnas)
                    For i = 0 To req.Columnas.Count - 1
                        ' Only columns typed exactly "numero" are right-aligned, by adding their
                        ' zero-based index to AlineaDerecha; "fecha" has no effect in the PDF.
                        If req.Tipos IsNot Nothing AndAlso i < req.Tipos.Count AndAlso req.Tipos(i) = "numero" Then
                            tabla.AlineaDerecha.Add(i)
                        End If
                    Next
                    For Each fila In If(req.Filas, New List(Of List(Of System.Text.Json.JsonElement)))
                        Dim textos(req.Columnas.Count - 1) As String
                        For i = 0 To Math.Min(fila.Count, req.Columnas.Count) - 1
                            Dim v = fila(i)
                            ' Null or undefined JSON becomes an empty string, strings are taken
                            ' unquoted through GetString, and any other kind uses the element's
                            ' ToString text.
                            textos(i) = If(v.ValueKind = System.Text.Json.JsonValueKind.Null OrElse v.ValueKind = System.Text.Json.JsonValueKind.Undefined, "",
                                If(v.ValueKind = System.Text.Json.JsonValueKind.String, v.GetString(), v.ToString()))
                        Next
                        tabla.Filas.Add(textos)
                    Next
                    Return Results.File(ExportarPdf.GenerarConEmpresaActiva(tabla),
                        "application/pdf",
                        ExportarPdf.NombreArchivo(req.Titulo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

    ''' <summary>
    ''' Convierte un valor JSON a un objeto tipado segun el tipo de la columna.
    ''' </summary>
    Private Function Valor(e As System.Text.Json.JsonElement, tipo As String) As Object
        Select Case e.ValueKind
            Case System.Text.Json.JsonValueKind.Null, System.Text.Json.JsonValueKind.Undefined
                Return Nothing
            Case System.Text.Json.JsonValueKind.Number
                ' Numbers become Decimal whatever the column type; a number outside Decimal's
                ' range makes GetDecimal throw, and the endpoint's Catch reports that as a 400.
                Return e.GetDecimal()
            Case System.Text.Json.JsonValueKind.True
                Return True
            Case System.Text.Json.JsonValueKind.False
                Return False
            Case System.Text.Json.JsonValueKind.String
                Dim s = e.GetString()
                If tipo = "numero" Then
                    Dim d As Decimal
                    ' Commas and dollar signs are stripped before an invariant-culture parse, so
                    ' "$1,234.50" becomes 1234.50; a string that still fails falls through and
                    ' stays text.
                    If Decimal.TryParse(s.Replace(",", "").Replace("$", "").Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then
                        Return d
                    End If
                ElseIf tipo = "fecha" Then
                    Dim f As Date
                    ' FormatoPos.LeerFecha is tried first, and the fixed ISO-style patterns below
                    ' are used only when it fails.
                    If FormatoPos.LeerFecha(s, f) Then
                        Return f
                    End If
                    If Date.TryParseExact(s, {"yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss"},
                        Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, f) Then
                        Return f
                    End If
                End If
                ' Strings in "texto" columns, and "numero" or "fecha" strings that did not parse,
                ' are returned unchanged.
                Return s
            Case Else
                ' Objects and arrays are written as their JSON text.
                Return e.ToString()
        End Select
    End Function

End Module
End Namespace
