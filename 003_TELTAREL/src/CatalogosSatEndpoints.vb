' Refreshes the product/service key catalog from the official tax portal through an authorized
' POST endpoint that runs discovery, download, parsing and a database rebuild in order.
' ActualizarProdServDesdeSat takes a caller-supplied file URL or finds it by scraping the Anexo 20
' page, downloads the workbook to a temp file, and reads the c_ClaveProdServ sheet into
' seven-value rows. ReconstruirTabla then replaces the whole cat_sat_clave_prod_serv table in one
' transaction. Errors at any stage become exceptions, and the endpoint reports them as an
' unsuccessful response.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL

    ''' <summary>
    ''' Actualización automática del catálogo SAT de productos y servicios
    ''' (c_ClaveProdServ) directamente desde el portal del SAT, sin intervención manual.
    ''' Descarga el archivo oficial (catCFDI_V_4 xls) de Anexo 20, lo parsea con
    ''' ExcelDataReader y reconstruye la tabla cat_sat_clave_prod_serv en BD.
    ''' </summary>
    Public Class ActualizarCatalogoSatRequestDTO
        Public Property UrlDirecta As String
    End Class

    Public Class ActualizarCatalogoSatResponseDTO
        Public Property Exitoso As Boolean
        Public Property Mensaje As String
        Public Property ClavesCargadas As Integer
        Public Property ArchivoUrl As String
    End Class

    Public Module CatalogosSatEndpoints

        ' La página de Anexo 20 publica el archivo con una versión cambiante en el nombre
        ' (catCFDI_V_4_ddmmyyyy.xls), por lo que lo buscamos dinámicamente.
        Private ReadOnly PaginaAnexo20 As String = If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "http://omawww.sat.gob.mx") & "/tramitesyservicios/Paginas/anexo_20.htm"
        Private ReadOnly BaseDocumentos As String = If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "http://omawww.sat.gob.mx") & "/tramitesyservicios/Paginas/documentos/"

        Public Sub Mapear(app As Microsoft.AspNetCore.Builder.WebApplication)
            ' En el servidor vive el catálogo SAT único: la actualización directa
            ' desde el SAT vive aquí (no hay fallback local en clientes).
            app.MapPost("/api/catalogos-sat/actualizar-prod-serv", Function(req As ActualizarCatalogoSatRequestDTO)
                                                                       ' The permission check runs before any network or
                                                                       ' database work, so a denied caller gets the denial
                                                                       ' result and nothing is downloaded.
                                                                       Dim denegado = PermisosApi.Denegado("sisCatalogoSat")
                                                                       If denegado IsNot Nothing Then Return denegado
                                                                       Try
                                                                           ' A missing body gives a null urlDirecta through the
                                                                           ' null-conditional, which makes the orchestrator
                                                                           ' fall back to page discovery.
                                                                           Return Results.Ok(ActualizarProdServDesdeSat(req?.UrlDirecta))
                                                                       Catch ex As Exception
                                                                           ' Any exception from download, parsing or the
                                                                           ' database is returned as HTTP 200 with Exitoso
                                                                           ' False and the exception message, so callers must
                                                                           ' check Exitoso rather than the status code.
                                                                           Return Results.Ok(New ActualizarCatalogoSatResponseDTO With {.Exitoso = False, .Mensaje = ex.Message})
                                                                       End Try
                                                                   End Function)
        End Sub

        ' ── Orquestador: descubre/usa la URL, descarga, parsea y reconstruye ──
        Public Function ActualizarProdServDesdeSat(Optional urlDirecta As String = Nothing) As ActualizarCatalogoSatResponseDTO

            ' A non-blank caller URL is trimmed and used as given, skipping discovery. Only a
            ' blank or missing one triggers scraping of the Anexo 20 page.
            Dim urlFinal As String = If(Not String.IsNullOrWhiteSpace(urlDirecta), urlDirecta.Trim(), DescubrirUrlCatalogo())

            If String.IsNullOrWhiteSpace(urlFinal) Then
                Return New ActualizarCatalogoSatResponseDTO With {.Exitoso = False, .Mensaje = "No se pudo ubicar el archivo catCFDI en el portal del SAT. Descargalo manualmente de Anexo 20 y pega la URL directa."}
            End If

            ' The GUID in "N" format is 32 hex digits without hyphens, so concurrent refreshes
            ' never write to the same temp file.
            Dim rutaTemp As String = IO.Path.Combine(IO.Path.GetTempPath(), "catCFDI_sat_" & Guid.NewGuid().ToString("N") & ".xls")

            Try
                DescargarArchivo(urlFinal, rutaTemp)

                ' An empty list means either no sheet name matched or no data rows followed a
                ' recognized header row.
                Dim filas As List(Of Object()) = LeerHojaClaveProdServ(rutaTemp)

                If filas.Count = 0 Then
                    Return New ActualizarCatalogoSatResponseDTO With {.Exitoso = False, .Mensaje = "Se descargo el archivo pero no se encontro la hoja c_ClaveProdServ o venia vacia.", .ArchivoUrl = urlFinal}
                End If

                ' This is the deduplicated row count, not the number of database rows affected.
                Dim cargadas As Integer = ReconstruirTabla(filas)

                ' The message uses only the last segment of the URL path, which is the downloaded
                ' file's name.
                Return New ActualizarCatalogoSatResponseDTO With {.Exitoso = True, .ClavesCargadas = cargadas, .ArchivoUrl = urlFinal, .Mensaje = cargadas & " claves cargadas directo del SAT (" & IO.Path.GetFileName(New Uri(urlFinal).AbsolutePath) & ")."}

            Finally
                ' The Finally runs on the early return at 63, on success and on exceptions. A
                ' failed delete is swallowed so it cannot replace the real result or error.
                Try
                    If IO.File.Exists(rutaTemp) Then IO.File.Delete(rutaTemp)
                Catch
                    ' Borrar el temporal no es critico
                End Try
            End Try
        End Function

        ' ── Busca la URL vigente de catCFDI_V_4 en la pagina de Anexo 20 ──────
        Private Function DescubrirUrlCatalogo() As String
            Using cliente As New Net.Http.HttpClient()
                cliente.Timeout = TimeSpan.FromSeconds(60)
                ' The blocking wait keeps the method synchronous. A non-success status or the
                ' 60-second timeout throws, and the exception reaches the endpoint's catch.
                Dim html As String = cliente.GetStringAsync(PaginaAnexo20).GetAwaiter().GetResult()
                ' Only the first match counts. It starts at "catCFDI_V_4", cannot cross quotes,
                ' '>' or whitespace, and must end in ".xls", ignoring case.
                Dim match = Text.RegularExpressions.Regex.Match(html, "catCFDI_V_4[^""'>\s]*\.xls", Text.RegularExpressions.RegexOptions.IgnoreCase)
                If Not match.Success Then Return Nothing
                Dim nombre As String = match.Value
                ' For a match such as "catCFDI_V_4_X.xls" there is no slash, so LastIndexOf gives
                ' -1 and Substring(0) keeps the whole name. Any slashes inside the match are cut
                ' off before the name is joined to BaseDocumentos.
                nombre = nombre.Substring(nombre.LastIndexOf("/"c) + 1)
                Return BaseDocumentos & nombre
            End Using
        End Function

        ' ── Descarga un archivo por HTTP a disco ───────────────────────────────
        Private Sub DescargarArchivo(url As String, rutaDestino As String)
            Using cliente As New Net.Http.HttpClient()
                ' The download gets five minutes against 60 seconds for the page fetch, and
                ' EnsureSuccessStatusCode turns a non-2xx reply into an exception before the file
                ' is created.
                cliente.Timeout = TimeSpan.FromMinutes(5)
                Using resp As Net.Http.HttpResponseMessage = cliente.GetAsync(url).GetAwaiter().GetResult()
                    resp.EnsureSuccessStatusCode()
                    ' FileMode.Create truncates an existing file at the path, though the GUID name
                    ' makes that unlikely.
                    Using fs As New IO.FileStream(rutaDestino, IO.FileMode.Create, IO.FileAccess.Write)
                        resp.Content.CopyToAsync(fs).GetAwaiter().GetResult()
                    End Using
                End Using
            End Using
        End Sub

        ' ── Lee la hoja c_ClaveProdServ detectando encabezados por nombre ──────
        Private Function LeerHojaClaveProdServ(ruta As String) As List(Of Object())
            Dim filas As New List(Of Object())

            Using fs As New IO.FileStream(ruta, IO.FileMode.Open, IO.FileAccess.Read)
                Using reader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                    Do
                        If NombreEsClaveProdServ(reader.Name) Then
                            ' Detectar índices de columna por nombre de encabezado
                            Dim idxClave As Integer = -1
                            Dim idxDesc As Integer = -1
                            Dim idxIva As Integer = -1
                            Dim idxIeps As Integer = -1
                            Dim idxPalabras As Integer = -1
                            Dim idxInicio As Integer = -1
                            Dim idxFin As Integer = -1
                            Dim encabezadosListos As Boolean = False

                            While reader.Read()
                                ' Every row before a recognized header row, and the header row
                                ' itself, is skipped by Continue While. So title rows above the
                                ' column names never become data.
                                If Not encabezadosListos Then
                                    Dim colClave As Integer = -1, colDesc As Integer = -1, colIva As Integer = -1
                                    Dim colIeps As Integer = -1, colPalabras As Integer = -1, colInicio As Integer = -1, colFin As Integer = -1
                                    For i As Integer = 0 To reader.FieldCount - 1
                                        Dim enc As String = NormalizarEncabezado(Convert.ToString(reader.GetValue(i)))
                                        If enc = "" Then Continue For
                                        ' The colX < 0 guards keep the first column whose
                                        ' normalized text contains each keyword. Matching is by
                                        ' substring, so a header like "Descripción" normalizes to
                                        ' "DESCRIPCION" and matches.
                                        If colClave < 0 AndAlso enc.Contains("CLAVEPRODSERV") Then colClave = i
                                        If colDesc < 0 AndAlso enc.Contains("DESCRIPCION") Then colDesc = i
                                        If colIva < 0 AndAlso enc.Contains("IVA") Then colIva = i
                                        If colIeps < 0 AndAlso enc.Contains("IEPS") Then colIeps = i
                                        If colPalabras < 0 AndAlso enc.Contains("PALABRAS") Then colPalabras = i
                                        If colInicio < 0 AndAlso enc.Contains("INICIO") Then colInicio = i
                                        If colFin < 0 AndAlso enc.Contains("FIN") Then colFin = i
                                    Next

                                    ' La hoja tiene varios renglones de encabezado antes de las columnas de datos
                                    If colClave >= 0 AndAlso colDesc >= 0 Then
                                        idxClave = colClave : idxDesc = colDesc : idxIva = colIva : idxIeps = colIeps
                                        idxPalabras = colPalabras : idxInicio = colInicio : idxFin = colFin
                                        encabezadosListos = True
                                    End If
                                    Continue While
                                End If

                                Dim clave As String = TextoCelda(reader, idxClave)
                                ' Rows with a blank key, such as trailing empty rows, are dropped.
                                If String.IsNullOrWhiteSpace(clave) Then Continue While

                                ' The order is key, description, VAT, IEPS, similar words, start
                                ' date, end date. ReconstruirTabla reads these positions 0 to 6
                                ' and binds them to the INSERT columns in the same order.
                                filas.Add(New Object() {
                                    Recortar(clave, 10),
                                    Recortar(TextoCelda(reader, idxDesc), 255),
                                    Recortar(TextoCelda(reader, idxIva), 20),
                                    Recortar(TextoCelda(reader, idxIeps), 20),
                                    Recortar(TextoCelda(reader, idxPalabras), 500),
                                    FechaCelda(reader, idxInicio),
                                    FechaCelda(reader, idxFin)
                                })
                            End While

                            Return filas
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using

            ' Reached only when no sheet name matched, returning the empty list the caller treats
            ' as failure.
            Return filas
        End Function

        Private Function NombreEsClaveProdServ(nombreHoja As String) As Boolean
            If String.IsNullOrEmpty(nombreHoja) Then Return False
            ' Underscores and spaces are removed after uppercasing, so "c_ClaveProdServ" becomes
            ' "CCLAVEPRODSERV" and "Clave Prod Serv" becomes "CLAVEPRODSERV". Both contain the
            ' keyword.
            Return nombreHoja.ToUpperInvariant().Replace("_", "").Replace(" ", "").Contains("CLAVEPRODSERV")
        End Function

        ''' <summary>
        ''' Returns uppercase letters and digits only, with acute accents removed. For example,
        ''' "Fecha inicio de vigencia" becomes "FECHAINICIODEVIGENCIA".
        ''' </summary>
        Private Function NormalizarEncabezado(s As String) As String
            If s Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder()
            For Each ch As Char In s.ToUpperInvariant()
                If Char.IsLetterOrDigit(ch) Then sb.Append(RemoverAcento(ch))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Only uppercase accented vowels are mapped because NormalizarEncabezado uppercases first.
        ''' Characters such as Ñ pass through unchanged.
        ''' </summary>
        Private Function RemoverAcento(ch As Char) As Char
            Select Case ch
                Case "Á"c : Return "A"c
                Case "É"c : Return "E"c
                Case "Í"c : Return "I"c
                Case "Ó"c : Return "O"c
                Case "Ú"c : Return "U"c
                Case Else : Return ch
            End Select
        End Function

        Private Function TextoCelda(reader As IDataReader, indice As Integer) As String
            ' An index of -1 (column not found) or past the row's field count yields Nothing,
            ' which Recortar stores as NULL.
            If indice < 0 OrElse indice >= reader.FieldCount Then Return Nothing
            Dim valor = reader.GetValue(indice)
            If valor Is Nothing Then Return Nothing
            Return Convert.ToString(valor).Trim()
        End Function

        ''' <summary>
        ''' Returns an Object so callers can pass either a Date or DBNull.Value straight into a
        ''' query parameter.
        ''' </summary>
        Private Function FechaCelda(reader As IDataReader, indice As Integer) As Object
            If indice < 0 OrElse indice >= reader.FieldCount Then Return DBNull.Value
            Dim valor = reader.GetValue(indice)
            If valor Is Nothing Then Return DBNull.Value
            Dim texto As String = Convert.ToString(valor).Trim()
            If texto = "" Then Return DBNull.Value
            ' Cells the reader already typed as dates are used as is. Other text is parsed with
            ' the current culture's date rules, and unparseable text becomes NULL.
            If TypeOf valor Is Date Then Return CType(valor, Date)
            Dim fecha As Date
            If Date.TryParse(Convert.ToString(valor), fecha) Then Return fecha
            Return DBNull.Value
        End Function

        ''' <summary>
        ''' An empty or null string becomes DBNull.Value, and longer text is cut to max characters.
        ''' For example, a 300-character description is stored as its first 255.
        ''' </summary>
        Private Function Recortar(s As String, max As Integer) As Object
            If String.IsNullOrEmpty(s) Then Return DBNull.Value
            If s.Length > max Then Return s.Substring(0, max)
            Return s
        End Function

        ' ── Reconstruye la tabla dentro de una transacción ────────────────────
        Private Function ReconstruirTabla(filas As List(Of Object())) As Integer
            ' Prevalece la ultima ocurrencia de cada clave.
            Dim dedup As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
            For Each fila As Object() In filas
                Dim claveVal As String = Convert.ToString(fila(0))
                If String.IsNullOrWhiteSpace(claveVal) Then Continue For
                dedup(claveVal) = fila
            Next
            filas = dedup.Values.ToList()

            Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                conn.Open()
                ' The DELETE and every INSERT batch share this transaction, so a failure in any
                ' batch leaves the previous catalog intact after rollback.
                Using tx As NpgsqlTransaction = conn.BeginTransaction()
                    Try
                        Using cmd As New NpgsqlCommand("DELETE FROM cat_sat_clave_prod_serv", conn)
                            cmd.Transaction = tx
                            cmd.ExecuteNonQuery()
                        End Using

                        Dim fechaActualizacion As Date = Date.Now
                        Dim totalInsertadas As Integer = 0
                        ' For 1,234 rows the loop makes three commands of 500, 500 and 234 rows. A
                        ' full batch binds 7 × 500 + 1 = 3,501 parameters.
                        Const tamanoLote As Integer = 500

                        For indice As Integer = 0 To filas.Count - 1 Step tamanoLote
                            Dim lote As List(Of Object()) = filas.Skip(indice).Take(tamanoLote).ToList()

                            Dim sql As New Text.StringBuilder("INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, palabras_similares, vigencia_inicio, vigencia_fin, actualizado_desde_sat, activo) VALUES ")

                            ' A new command per batch lets the parameter names @c0, @d0 and so on
                            ' restart at zero in each batch.
                            Using cmd As New NpgsqlCommand()
                                cmd.Connection = conn
                                cmd.Transaction = tx

                                For i As Integer = 0 To lote.Count - 1
                                    If i > 0 Then sql.Append(",")
                                    ' Every tuple shares the single @upd timestamp, so all rows
                                    ' from one refresh carry the same update time, and each row is
                                    ' marked active.
                                    sql.Append($"(@c{i},@d{i},@iva{i},@ieps{i},@p{i},@vi{i},@vf{i},@upd,true)")
                                    cmd.Parameters.AddWithValue($"@c{i}", lote(i)(0))
                                    cmd.Parameters.AddWithValue($"@d{i}", lote(i)(1))
                                    cmd.Parameters.AddWithValue($"@iva{i}", lote(i)(2))
                                    cmd.Parameters.AddWithValue($"@ieps{i}", lote(i)(3))
                                    cmd.Parameters.AddWithValue($"@p{i}", lote(i)(4))
                                    cmd.Parameters.AddWithValue($"@vi{i}", lote(i)(5))
                                    cmd.Parameters.AddWithValue($"@vf{i}", lote(i)(6))
                                Next

                                cmd.Parameters.AddWithValue("@upd", fechaActualizacion)

                                ' clave puede repetirse esporádicamente en el archivo SAT; el último gana.
                                sql.Append(" ON CONFLICT (clave) DO UPDATE SET descripcion=EXCLUDED.descripcion, incluye_iva=EXCLUDED.incluye_iva, incluye_ieps=EXCLUDED.incluye_ieps, palabras_similares=EXCLUDED.palabras_similares, vigencia_inicio=EXCLUDED.vigencia_inicio, vigencia_fin=EXCLUDED.vigencia_fin, actualizado_desde_sat=EXCLUDED.actualizado_desde_sat, activo=true")
                                cmd.CommandText = sql.ToString()
                                totalInsertadas += cmd.ExecuteNonQuery()
                            End Using
                        Next

                        tx.Commit()
                        ' The count returned is the number of distinct keys sent to the database.
                        Return filas.Count
                    Catch
                        ' The exception is rethrown after rollback, so the endpoint still reports
                        ' the failure message.
                        tx.Rollback()
                        Throw
                    End Try
                End Using
            End Using
        End Function

    End Module

End Namespace
