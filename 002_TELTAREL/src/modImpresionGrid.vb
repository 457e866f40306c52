Imports System.Drawing.Printing
Imports System.Text.Json

''' <summary>
''' Impresion y exportacion de cualquier rejilla de consulta o reporte: lo que se ve (columnas
''' visibles en su orden en pantalla, filas visibles con su formato), con titulo, subtitulo (los
''' filtros), renglones de total y lineas de firma. Excel y PDF los arma el servidor
''' (POST /api/exportar/excel y /pdf); la hoja impresa se dibuja aqui.
''' </summary>
Public Module modImpresionGrid

    ''' <summary>
    ''' Recorridos de QA: con una carpeta aqui, ImprimirGrid no abre la vista previa sino que deja
    ''' cada hoja como papel-N.png en esa carpeta. Vacio (lo normal) imprime de verdad.
    ''' </summary>
    Public Property QaPapelCarpeta As String = ""

    ''' <summary>Lo que se imprime o exporta de una rejilla, ya como texto y valores.</summary>
    Private Class Tabla
        Public Titulo As String = ""
        Public Subtitulo As String = ""
        Public Encabezados As New List(Of String)
        Public Numericas As New List(Of Boolean)
        Public Anchos As New List(Of Integer)
        ' Texto como se ve (FormattedValue) y valor crudo, por celda.
        Public Textos As New List(Of String())
        Public Valores As New List(Of Object())
        ' Cuantas de las ultimas filas son renglones de total (van en negritas).
        Public FilasTotal As Integer
        Public Firmas As New List(Of String)
        ' Las firmas no cupieron en la hoja donde acabaron las filas: van en una hoja aparte.
        Public FirmasPendientes As Boolean
    End Class

    Private Function EsNumerica(c As DataGridViewColumn) As Boolean
        Dim t = c.ValueType
        If t Is Nothing Then
            Dim formato = If(c.DefaultCellStyle?.Format, "")
            Return formato.StartsWith("N") OrElse formato.StartsWith("C") OrElse formato.StartsWith("P")
        End If
        t = If(Nullable.GetUnderlyingType(t), t)
        Return t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) OrElse
               t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short)
    End Function

    ''' <summary>Columnas que se llevan al papel: visibles, sin botones ni imagenes, en orden de pantalla.</summary>
    Private Function ColumnasImprimibles(grid As DataGridView) As List(Of DataGridViewColumn)
        Return grid.Columns.Cast(Of DataGridViewColumn)().
            Where(Function(c) c.Visible AndAlso Not TypeOf c Is DataGridViewButtonColumn AndAlso Not TypeOf c Is DataGridViewImageColumn).
            OrderBy(Function(c) c.DisplayIndex).ToList()
    End Function

    Private Function TextoCelda(celda As DataGridViewCell) As String
        Dim v = celda.FormattedValue
        If TypeOf v Is Boolean Then Return If(CBool(v), "Si", "")
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        Return v.ToString()
    End Function

    Private Function Armar(grid As DataGridView, titulo As String, subtitulo As String,
                           firmas As IEnumerable(Of String), totales As List(Of Dictionary(Of String, Object))) As Tabla
        Dim t As New Tabla With {.Titulo = If(titulo, ""), .Subtitulo = If(subtitulo, "")}
        Dim cols = ColumnasImprimibles(grid)
        For Each c In cols
            t.Encabezados.Add(If(String.IsNullOrEmpty(c.HeaderText), c.Name, c.HeaderText))
            t.Numericas.Add(EsNumerica(c))
            t.Anchos.Add(Math.Max(c.Width, 30))
        Next
        For Each fila As DataGridViewRow In grid.Rows
            If fila.IsNewRow OrElse Not fila.Visible Then Continue For
            Dim textos(cols.Count - 1) As String
            Dim valores(cols.Count - 1) As Object
            For i = 0 To cols.Count - 1
                Dim celda = fila.Cells(cols(i).Index)
                textos(i) = TextoCelda(celda)
                valores(i) = If(TypeOf celda.Value Is DBNull, Nothing, celda.Value)
            Next
            t.Textos.Add(textos) : t.Valores.Add(valores)
        Next
        ' Renglones de total: cada uno trae valores por nombre de columna (o de su dato) y
        ' una "etiqueta" que va en la primera columna.
        If totales IsNot Nothing Then
            For Each tot In totales
                If tot Is Nothing Then Continue For
                Dim llaves As New Dictionary(Of String, Object)(tot, StringComparer.OrdinalIgnoreCase)
                Dim textos(cols.Count - 1) As String
                Dim valores(cols.Count - 1) As Object
                For i = 0 To cols.Count - 1
                    Dim v As Object = Nothing
                    If Not llaves.TryGetValue(cols(i).Name, v) AndAlso Not String.IsNullOrEmpty(cols(i).DataPropertyName) Then
                        llaves.TryGetValue(cols(i).DataPropertyName, v)
                    End If
                    valores(i) = v
                    textos(i) = If(v Is Nothing, "", FormatearComoColumna(v, cols(i)))
                Next
                Dim etiqueta As Object = Nothing
                If cols.Count > 0 AndAlso llaves.TryGetValue("etiqueta", etiqueta) AndAlso String.IsNullOrEmpty(textos(0)) Then
                    textos(0) = Convert.ToString(etiqueta) : valores(0) = textos(0)
                End If
                t.Textos.Add(textos) : t.Valores.Add(valores) : t.FilasTotal += 1
            Next
        End If
        If firmas IsNot Nothing Then t.Firmas.AddRange(firmas.Where(Function(f) f IsNot Nothing))
        Return t
    End Function

    Private Function FormatearComoColumna(v As Object, c As DataGridViewColumn) As String
        Dim formato = If(c.DefaultCellStyle?.Format, "")
        If formato <> "" AndAlso TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(formato, Globalization.CultureInfo.CurrentCulture)
        Return Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
    End Function

    ' ---------------------------------------------------------------- impresion

    ''' <summary>
    ''' Imprime la rejilla con vista previa: encabezado en cada hoja, horizontal si no cabe
    ''' vertical, columnas ajustadas al ancho, totales en negritas y firmas al final.
    ''' </summary>
    Public Sub ImprimirGrid(grid As DataGridView, titulo As String, subtitulo As String,
                            firmas As IEnumerable(Of String), totales As List(Of Dictionary(Of String, Object)))
        If grid Is Nothing Then Return
        Dim t = Armar(grid, titulo, subtitulo, firmas, totales)
        ' Horizontal cuando las columnas pasan del ancho de una carta vertical (7.5 pulgadas).
        Dim horizontal = t.Anchos.Sum() > 750
        If Not String.IsNullOrWhiteSpace(QaPapelCarpeta) Then
            ' Las hojas como imagenes no necesitan impresora instalada.
            GuardarHojas(horizontal, t)
            Return
        End If
        Using doc As New PrintDocument()
            doc.DocumentName = If(String.IsNullOrWhiteSpace(t.Titulo), "TELTAREL", t.Titulo)
            Try
                doc.DefaultPageSettings.Landscape = horizontal
                doc.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
            Catch ex As InvalidPrinterException
                MessageBox.Show("No hay impresora instalada en este equipo.", doc.DocumentName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            Dim siguiente = 0
            Dim pagina = 0
            ' La vista previa dibuja todo y, al mandar a la impresora, vuelve a empezar.
            AddHandler doc.BeginPrint, Sub()
                                           siguiente = 0
                                           pagina = 0
                                       End Sub
            AddHandler doc.PrintPage, Sub(s, e)
                                          pagina += 1
                                          siguiente = DibujarHoja(e.Graphics, e.MarginBounds, t, siguiente, pagina)
                                          e.HasMorePages = HaySiguiente(t, siguiente)
                                      End Sub
            Try
                Using vista As New PrintPreviewDialog() With {.Document = doc, .Width = 1000, .Height = 750, .Text = doc.DocumentName}
                    vista.ShowDialog(Form.ActiveForm)
                End Using
            Catch ex As InvalidPrinterException
                MessageBox.Show("No hay impresora instalada en este equipo.", doc.DocumentName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' Tras dibujar una hoja: queda otra si faltan filas o si las firmas no cupieron (entonces la
    ' siguiente hoja, inicio -1, lleva solo las firmas).
    Private Function HaySiguiente(t As Tabla, ByRef siguiente As Integer) As Boolean
        If siguiente >= 0 AndAlso siguiente < t.Textos.Count Then Return True
        If t.FirmasPendientes Then siguiente = -1 : Return True
        Return False
    End Function

    ''' <summary>QA: cada hoja como imagen papel-N.png en QaPapelCarpeta (100 puntos por pulgada).</summary>
    Private Sub GuardarHojas(horizontal As Boolean, t As Tabla)
        Directory.CreateDirectory(QaPapelCarpeta)
        Dim ancho = If(horizontal, 1100, 850)
        Dim alto = If(horizontal, 850, 1100)
        Dim area As New Rectangle(40, 40, ancho - 80, alto - 80)
        Dim siguiente = 0
        Dim pagina = 0
        Dim previas = Directory.GetFiles(QaPapelCarpeta, "papel-*.png").Length
        Do
            pagina += 1
            Using bmp As New Bitmap(ancho, alto)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.PageUnit = GraphicsUnit.Display
                    siguiente = DibujarHoja(g, area, t, siguiente, pagina)
                End Using
                bmp.Save(Path.Combine(QaPapelCarpeta, $"papel-{previas + pagina}.png"), Imaging.ImageFormat.Png)
            End Using
        Loop While HaySiguiente(t, siguiente) AndAlso pagina < 500
    End Sub

    ''' <summary>
    ''' Dibuja una hoja desde la fila inicio (-1: solo las firmas que no cupieron) y devuelve la
    ''' siguiente fila por dibujar (t.Textos.Count cuando ya no quedan).
    ''' </summary>
    Private Function DibujarHoja(g As Graphics, area As Rectangle, t As Tabla, inicio As Integer, pagina As Integer) As Integer
        Using fTitulo As New Font("Arial", 13, FontStyle.Bold),
              fSub As New Font("Arial", 8),
              fEnc As New Font("Arial", 8, FontStyle.Bold),
              fCelda As New Font("Arial", 8),
              fTotal As New Font("Arial", 8, FontStyle.Bold)
            Dim y As Single = area.Top
            Dim alineaDer As New StringFormat With {.Alignment = StringAlignment.Far, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
            Dim alineaIzq As New StringFormat With {.Alignment = StringAlignment.Near, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
            ' Encabezado de la hoja: titulo, subtitulo, fecha de impresion y numero de hoja.
            g.DrawString(t.Titulo, fTitulo, Brushes.Black, area.Left, y)
            g.DrawString("Hoja " & pagina, fSub, Brushes.Black, New RectangleF(area.Left, y, area.Width, 14), alineaDer)
            y += fTitulo.GetHeight(g) + 2
            If t.Subtitulo <> "" Then
                Dim alto = g.MeasureString(t.Subtitulo, fSub, area.Width).Height
                g.DrawString(t.Subtitulo, fSub, Brushes.Black, New RectangleF(area.Left, y, area.Width, alto))
                y += alto
            End If
            g.DrawString("Impreso " & Date.Now.ToString(FormatoPos.FormatoFechaHora), fSub, Brushes.Gray, area.Left, y)
            y += fSub.GetHeight(g) + 6

            Dim altoFila = fCelda.GetHeight(g) + 4
            If inicio >= 0 AndAlso t.Encabezados.Count > 0 Then
                ' Anchos proporcionales a los de la pantalla, ajustados al ancho de la hoja.
                Dim escala = CSng(area.Width) / Math.Max(1, t.Anchos.Sum())
                If escala > 1.5F Then escala = 1.5F
                Dim xs As New List(Of Single)
                Dim x As Single = area.Left
                For Each a In t.Anchos
                    xs.Add(x) : x += a * escala
                Next
                Dim anchoTabla = x - area.Left
                g.FillRectangle(Brushes.Gainsboro, area.Left, y, anchoTabla, altoFila)
                For i = 0 To t.Encabezados.Count - 1
                    g.DrawString(t.Encabezados(i), fEnc, Brushes.Black,
                                 New RectangleF(xs(i) + 2, y + 2, t.Anchos(i) * escala - 4, altoFila), If(t.Numericas(i), alineaDer, alineaIzq))
                Next
                y += altoFila
                Dim primeraTotal = t.Textos.Count - t.FilasTotal
                Dim fila = inicio
                While fila < t.Textos.Count AndAlso y + altoFila <= area.Bottom
                    Dim esTotal = fila >= primeraTotal
                    If esTotal AndAlso fila = primeraTotal Then g.DrawLine(Pens.Black, area.Left, y, area.Left + anchoTabla, y)
                    For i = 0 To t.Encabezados.Count - 1
                        g.DrawString(t.Textos(fila)(i), If(esTotal, fTotal, fCelda), Brushes.Black,
                                     New RectangleF(xs(i) + 2, y + 2, t.Anchos(i) * escala - 4, altoFila), If(t.Numericas(i), alineaDer, alineaIzq))
                    Next
                    y += altoFila
                    If Not esTotal Then g.DrawLine(Pens.LightGray, area.Left, y, area.Left + anchoTabla, y)
                    fila += 1
                End While
                If fila < t.Textos.Count Then Return fila
                If t.FilasTotal = 0 Then g.DrawString(t.Textos.Count - t.FilasTotal & " renglones", fSub, Brushes.Gray, area.Left, y + 2)
                y += altoFila * 2
            End If
            ' Firmas: una linea por firma, repartidas en el ancho, al pie de lo impreso.
            t.FirmasPendientes = False
            If t.Firmas.Count > 0 Then
                Dim altoFirmas = 60
                If inicio >= 0 AndAlso y + altoFirmas > area.Bottom Then
                    t.FirmasPendientes = True
                    Return t.Textos.Count
                End If
                Dim ancho = CSng(area.Width) / t.Firmas.Count
                Dim centrado As New StringFormat With {.Alignment = StringAlignment.Center}
                For i = 0 To t.Firmas.Count - 1
                    Dim x0 = area.Left + i * ancho
                    g.DrawLine(Pens.Black, x0 + 15, y + 40, x0 + ancho - 15, y + 40)
                    g.DrawString(t.Firmas(i), fSub, Brushes.Black, New RectangleF(x0, y + 44, ancho, 16), centrado)
                Next
            End If
            Return t.Textos.Count
        End Using
    End Function

    ' ---------------------------------------------------------------- exportacion (la arma el servidor)

    Private Function Cuerpo(t As Tabla, paraPdf As Boolean) As ExportarExcelRequestDTO
        Dim req As New ExportarExcelRequestDTO With {
            .Titulo = t.Titulo, .Subtitulo = t.Subtitulo,
            .Columnas = New List(Of String)(t.Encabezados),
            .Tipos = t.Numericas.Select(Function(n) If(n, "numero", "texto")).ToList(),
            .Filas = New List(Of List(Of JsonElement))}
        For f = 0 To t.Textos.Count - 1
            Dim fila As New List(Of JsonElement)
            For i = 0 To t.Encabezados.Count - 1
                ' Excel recibe el numero (para que sume); el PDF el texto como se ve en pantalla.
                Dim v As Object = t.Textos(f)(i)
                If Not paraPdf AndAlso t.Numericas(i) Then
                    Dim crudo = t.Valores(f)(i)
                    Dim d As Decimal
                    If crudo IsNot Nothing AndAlso Decimal.TryParse(Convert.ToString(crudo, Globalization.CultureInfo.CurrentCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, d) Then
                        v = d
                    ElseIf crudo Is Nothing OrElse t.Textos(f)(i) = "" Then
                        v = Nothing
                    End If
                End If
                fila.Add(Elemento(v))
            Next
            req.Filas.Add(fila)
        Next
        Return req
    End Function

    Private Function Elemento(v As Object) As JsonElement
        Using doc = JsonDocument.Parse(JsonSerializer.Serialize(v))
            Return doc.RootElement.Clone()
        End Using
    End Function

    Private Sub Exportar(grid As DataGridView, titulo As String, subtitulo As String,
                         totales As List(Of Dictionary(Of String, Object)), paraPdf As Boolean)
        If grid Is Nothing Then Return
        Dim t = Armar(grid, titulo, subtitulo, Nothing, totales)
        Dim extension = If(paraPdf, "pdf", "xlsx")
        Dim dueño = Form.ActiveForm
        Using dlg As New SaveFileDialog With {
                .Filter = If(paraPdf, "PDF (*.pdf)|*.pdf", "Libro de Excel (*.xlsx)|*.xlsx"),
                .DefaultExt = extension,
                .FileName = NombreArchivo(t.Titulo) & "." & extension}
            If dlg.ShowDialog(dueño) <> DialogResult.OK Then Return
            Dim anterior = If(dueño IsNot Nothing, dueño.Cursor, Cursors.Default)
            If dueño IsNot Nothing Then dueño.Cursor = Cursors.WaitCursor
            Try
                Dim bytes = ClienteApi.PostearArchivo("/api/exportar/" & If(paraPdf, "pdf", "excel"), Cuerpo(t, paraPdf),
                                                      "No se pudo exportar a " & If(paraPdf, "PDF", "Excel") & ".")
                File.WriteAllBytes(dlg.FileName, bytes)
            Catch ex As SesionExpiradaException
                Throw
            Catch ex As Exception
                MessageBox.Show(ex.Message, If(paraPdf, "Exportar a PDF", "Exportar a Excel"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            Finally
                If dueño IsNot Nothing Then dueño.Cursor = anterior
            End Try
            If MessageBox.Show("Guardado en " & dlg.FileName & vbCrLf & "¿Abrirlo ahora?", titulo,
                               MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                Try
                    Process.Start(New ProcessStartInfo(dlg.FileName) With {.UseShellExecute = True})
                Catch ex As Exception
                    MessageBox.Show("No se pudo abrir: " & ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        End Using
    End Sub

    Private Function NombreArchivo(titulo As String) As String
        Dim nombre = If(String.IsNullOrWhiteSpace(titulo), "reporte", titulo.Trim())
        For Each c In Path.GetInvalidFileNameChars()
            nombre = nombre.Replace(c, "_"c)
        Next
        Return nombre & "_" & Date.Now.ToString("yyyyMMdd_HHmm")
    End Function

    ''' <summary>Exporta la rejilla (lo que se ve, con totales) a Excel; el archivo lo arma el servidor.</summary>
    Public Sub ExportarGridExcel(grid As DataGridView, titulo As String, subtitulo As String,
                                 totales As List(Of Dictionary(Of String, Object)))
        Exportar(grid, titulo, subtitulo, totales, False)
    End Sub

    ''' <summary>Exporta la rejilla (lo que se ve, con totales) a PDF; el archivo lo arma el servidor.</summary>
    Public Sub ExportarGridPdf(grid As DataGridView, titulo As String, subtitulo As String,
                               totales As List(Of Dictionary(Of String, Object)))
        Exportar(grid, titulo, subtitulo, totales, True)
    End Sub

End Module
