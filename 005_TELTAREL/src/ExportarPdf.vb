Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.IO

Public Module ExportarPdf

    ' ─── Modelo independiente del formulario: se arma en un solo
    '     lugar por formulario con configuración mínima. ───
    Public Class TablaPdf
        Public Property Titulo As String = ""
        Public Property Subtitulo As String = ""
        Public Property Columnas As New List(Of String)
        ' Ancho opcional por columna; solo influye en la orientación de la hoja.
        Public Property Anchos As New List(Of Integer)
        ' Columnas alineadas a la derecha; al medir se tratan como numéricas.
        Public Property AlineaDerecha As New HashSet(Of Integer)
        Public Property Filas As New List(Of String())
        Public Property FilasTotal As New List(Of String())
        ' Vacíos => GenerarConEmpresaActiva los completa desde la BD.
        Public Property Empresa As String = ""
        Public Property Rfc As String = ""
        Public Property Logo As Byte()
        Public Property Fuente As String = "Arial"
        Public Property Tamano As Double = 8 ' pt
    End Class

    ' ─── Crea la fuente; un nombre inválido cae a Arial. ───
    Private Function Fuente(nombre As String, tam As Double, estilo As XFontStyleEx) As XFont
        Try
            Return New XFont(nombre, tam, estilo)
        Catch
            Return New XFont("Arial", tam, estilo)
        End Try
    End Function

    ' ─── Reparto de columnas: si el ancho natural cabe, se reparte de forma
    '     proporcional hasta llenar el ancho útil. Si no cabe, las columnas
    '     cortas conservan su ancho natural y las largas ceden espacio
    '     proporcionalmente para que la tabla quepa en la hoja. ───
    Public Function AnchosPorContenido(naturales As IList(Of Double), util As Double) As Double()
        Dim n = naturales.Count
        Dim resultado(n - 1) As Double
        If n = 0 Then Return resultado

        ' Each column gets at least 12 pt, so an empty column stays visible and the sum is never
        ' zero.
        Dim sanos = naturales.Select(Function(v) Math.Max(v, 12)).ToArray()
        Dim sum = sanos.Sum()

        ' Cabe completo: proporcional para que llene el ancho útil.
        If sum <= util Then
            For i = 0 To n - 1
                ' For example, naturals 100 and 200 with util 540 become 180 and 360.
                resultado(i) = sanos(i) * util / sum ' factor >= 1 (no se estrecha)
            Next
            Return resultado
        End If

        ' A column counts as short when it is at most 25% above an even share. For example, util
        ' 720 over 8 columns gives 112.5.
        Dim umbral = util / n * 1.25
        Dim cortas = Enumerable.Range(0, n).Where(Function(i) sanos(i) <= umbral).ToList()
        ' Si las columnas cortas ocupan la mayor parte del ancho útil, no se
        ' reservan: todas las columnas se reparten proporcionalmente.
        If cortas.Sum(Function(i) sanos(i)) > util * 0.7 Then cortas.Clear()
        Dim largas = Enumerable.Range(0, n).Where(Function(i) Not cortas.Contains(i)).ToList()

        ' Las cortas conservan su ancho natural y las demás reparten lo que sobra.
        Dim restante = util
        For Each i In cortas
            resultado(i) = sanos(i)
            restante -= sanos(i)
        Next

        Dim sumaLargas = largas.Sum(Function(i) sanos(i))
        For Each i In largas
            ' Long columns split what is left in proportion. For example, 400 pt left over widths
            ' 300 and 500 gives 150 and 250.
            resultado(i) = restante * sanos(i) / sumaLargas
        Next
        Return resultado
    End Function

    ' Análisis de contenido: ancho natural de una columna = el mayor entre el
    ' encabezado y el percentil 90 del contenido (ignora valores aislados). Las
    ' numéricas usan el máximo. Con contenido vacío queda el ancho del encabezado.
    Public Function MedidaDeColumna(encabezado As Double, celdas As IEnumerable(Of Double), Optional esNumero As Boolean = False) As Double
        ' Sorting ascending is required for the percentile index below.
        Dim v = celdas.OrderBy(Function(x) x).ToList()
        If v.Count = 0 Then Return encabezado
        If esNumero Then Return Math.Max(encabezado, v(v.Count - 1))
        ' The index is Floor(n * 0.9). Up to 10 values it picks the largest, while with 20 values
        ' it picks the 19th, so the top outlier is skipped.
        Return Math.Max(encabezado, v(Math.Min(v.Count - 1, CInt(Math.Floor(v.Count * 0.9)))))
    End Function

    ' ─── Motor ───

    Public Function Generar(t As TablaPdf) As Byte()
        ' Returns Nothing when there are no columns, so callers must handle a missing result.
        If t Is Nothing OrElse t.Columnas.Count = 0 Then Return Nothing
        FuentesPdf.Asegurar()

        ' Orientación: horizontal si la tabla es ancha o tiene más de 7 columnas.
        Dim anchosTabla = If(t.Anchos Is Nothing OrElse t.Anchos.Count <> t.Columnas.Count,
                             t.Columnas.Select(Function(c) 100.0).ToList(),
                             t.Anchos.Select(Function(a) CDbl(Math.Max(a, 30))).ToList())
        ' The 760 threshold and the 30 pt floor apply only to Anchos; the drawn widths come from
        ' measured content.
        Dim porPdf As Boolean = anchosTabla.Sum() > 760 OrElse t.Columnas.Count > 7
        ' Page width and height, in points. 792 x 612 is US Letter turned
        ' sideways.
        Dim anchoPagina As Double = If(porPdf, 792, 612)
        Dim altoPagina As Double = If(porPdf, 612, 792)
        Dim margen As Double = 36
        ' This gives 720 pt in landscape and 540 pt in portrait.
        Dim util As Double = anchoPagina - margen * 2
        ' Sizes outside 6–12 pt fall back to 8.
        Dim tamano As Double = If(t.Tamano < 6 OrElse t.Tamano > 12, 8, t.Tamano)
        Dim fb As XFont = Fuente(t.Fuente, tamano, XFontStyleEx.Regular)
        Dim fn As XFont = Fuente(t.Fuente, tamano, XFontStyleEx.Bold)

        ' ─── Ancho natural por columna, medido con la fuente real: encabezado
        ' y contenido (hasta 500 filas de datos y todas las de total), con el
        ' percentil 90 en texto y el máximo en las numéricas (MedidaDeColumna). ───
        Dim naturales As New List(Of Double)
        Dim anchosCol As Double() = Nothing
        Using xGm = XGraphics.CreateMeasureContext(New XSize(anchoPagina, altoPagina), XGraphicsUnit.Point, XPageDirection.Downwards)
            For i = 0 To t.Columnas.Count - 1
                Dim j = i
                Dim muestras As New List(Of Double)
                ' Only the first 500 rows are sampled. Longer text in later rows is cut with an
                ' ellipsis when drawn.
                For Each f In t.Filas.Take(500)
                    ' Missing or empty cells count as width 0 and pull the percentile down.
                    muestras.Add(If(j < f.Length AndAlso Not String.IsNullOrEmpty(f(j)), CDbl(xGm.MeasureString(f(j), fb).Width), 0.0))
                Next
                Dim wEnc = xGm.MeasureString(If(t.Columnas(i), ""), fn).Width
                ' El mayor entre encabezado y contenido: la columna siempre es lo
                ' bastante amplia para su título.
                Dim mD = MedidaDeColumna(wEnc, muestras, t.AlineaDerecha.Contains(i))
                For Each f In t.FilasTotal
                    If j < f.Length AndAlso Not String.IsNullOrEmpty(f(j)) Then
                        ' Total rows are drawn in bold and always fit in full, because they are
                        ' not part of the percentile.
                        mD = Math.Max(mD, xGm.MeasureString(f(j), fn).Width)
                    End If
                Next
                ' The extra 9 pt covers the 4 pt inner margin on each side in banda, plus 1.
                naturales.Add(mD + 9)
            Next
            ' Mismas anchuras para encabezados, filas de total y datos.
            anchosCol = AnchosPorContenido(naturales, util)
        End Using

        ' This smaller font is also used for the RFC line and the footer.
        Dim fTitulo = Fuente(t.Fuente, Math.Max(6.0, tamano - 1.5), XFontStyleEx.Regular)
        Dim fTit = Fuente(t.Fuente, tamano + 5, XFontStyleEx.Bold)
        ' Altura de fila en puntos.
        Dim altoFila As Double = tamano * 1.7

        Dim logo As XImage = Nothing
        Dim msLogo As MemoryStream = Nothing
        If t.Logo IsNot Nothing AndAlso t.Logo.Length > 0 Then
            Try
                msLogo = New MemoryStream(t.Logo, 0, t.Logo.Length, False, True)
                logo = XImage.FromStream(msLogo)
            Catch
                logo = Nothing
            End Try
        End If

        Using doc As New PdfDocument()
            doc.Info.Title = t.Titulo

            Dim paginas As New List(Of PdfPage)()
            Dim g As XGraphics = Nothing
            Dim y As Double = 0

            Dim bordeFuerte = New XPen(XColor.FromArgb(160, 160, 160), 0.4)
            Dim fondoEncabezado = New XSolidBrush(XColor.FromArgb(226, 232, 240))
            ' banda draws one row at the current y and moves y down. It uses whatever g and y p
            ' left, so it always draws on the latest page.
            Dim banda = New Action(Of String(), XFont, Boolean)(Sub(valores, f, encabezado)
                                                                    Dim x As Double = margen
                                                                    For c = 0 To anchosCol.Length - 1
                                                                        Dim rc As New XRect(x, y, anchosCol(c), altoFila)
                                                                        If encabezado Then g.DrawRectangle(fondoEncabezado, rc)
                                                                        g.DrawLine(bordeFuerte, x, y + altoFila, x + anchosCol(c), y + altoFila)
                                                                        Dim valor = If(c < valores.Length, valores(c), "")
                                                                        ' Texto a la izquierda; las columnas marcadas
                                                                        ' van a la derecha salvo en el encabezado.
                                                                        Dim alinDer = Not encabezado AndAlso t.AlineaDerecha.Contains(c)
                                                                        ' Margen interno de 4 pt a cada lado; lo que no
                                                                        ' cabe se recorta con puntos suspensivos.
                                                                        g.DrawString(Recortar(g, valor, f, anchosCol(c) - 8), f, XBrushes.Black, New XRect(x + 4, y + 2, anchosCol(c) - 8, altoFila), If(alinDer, XStringFormats.TopRight, XStringFormats.TopLeft))
                                                                        x += anchosCol(c)
                                                                    Next
                                                                    y += altoFila
                                                                End Sub)

            ' p opens a new page and closes the previous page's graphics first. Every page repeats
            ' the company block, title, subtitle and column headers.
            Dim p = New Action(Sub()
                                   If g IsNot Nothing Then g.Dispose()
                                   Dim pg As PdfPage = doc.AddPage()
                                   pg.Width = XUnit.FromPoint(anchoPagina)
                                   pg.Height = XUnit.FromPoint(altoPagina)
                                   paginas.Add(pg)
                                   g = XGraphics.FromPdfPage(pg)
                                   y = margen

                                   Dim xTxt = margen
                                   If logo IsNot Nothing Then
                                       ' The logo is scaled to fit 90 x 40 pt while keeping its
                                       ' aspect ratio. For example, 180 x 60 gives e = 0.5, which
                                       ' draws 90 x 30. Math.Max(1.0, …) prevents division by
                                       ' zero.
                                       Dim e As Double = Math.Min(90 / Math.Max(1.0, logo.PointWidth), 40 / Math.Max(1.0, logo.PointHeight))
                                       g.DrawImage(logo, margen, y, logo.PointWidth * e, logo.PointHeight * e)
                                       ' The company text starts 100 pt in: 90 pt of logo plus a
                                       ' 10 pt gap.
                                       xTxt = margen + 100
                                   End If
                                   g.DrawString(If(t.Empresa, ""), fn, XBrushes.Black, New XRect(xTxt, y, util / 2, 14), XStringFormats.TopLeft)
                                   If Not String.IsNullOrWhiteSpace(t.Rfc) Then
                                       g.DrawString("RFC: " & t.Rfc, fTitulo, XBrushes.Black, New XRect(xTxt, y + 14, util / 2, 12), XStringFormats.TopLeft)
                                   End If
                                   g.DrawString(If(t.Titulo, ""), fTit, XBrushes.Black, New XRect(margen, y, util, 18), XStringFormats.TopRight)
                                   ' The header block takes 46 pt whether or not a logo or RFC is
                                   ' present.
                                   y += 46

                                   If Not String.IsNullOrWhiteSpace(t.Subtitulo) Then
                                       For Each ln In PartirEnLineas(g, t.Subtitulo, fb, util)
                                           g.DrawString(ln, fb, XBrushes.Black, New XRect(margen, y, util, altoFila), XStringFormats.TopLeft)
                                           y += altoFila
                                       Next
                                       y += 4
                                   End If

                                   banda.Invoke(t.Columnas.ToArray(), fn, True)
                               End Sub)

            p.Invoke()
            ' With no rows, the page still shows the column headers above this notice.
            If t.Filas.Count = 0 Then
                g.DrawString("Sin registros", fb, XBrushes.Gray, New XRect(margen, y + 4, util, altoFila), XStringFormats.TopLeft)
                y += altoFila + 4
            End If
            For Each f In t.Filas
                ' 16 pt above the bottom margin stays free for the footer. In portrait, a row must
                ' end by 740 pt.
                If y + altoFila > altoPagina - margen - 16 Then p.Invoke()
                banda.Invoke(f, fb, False)
            Next
            ' Total rows may spill onto a new page of their own, with headers repeated.
            For Each f In t.FilasTotal
                If y + altoFila > altoPagina - margen - 16 Then p.Invoke()
                banda.Invoke(f, fn, False)
            Next
            ' The last page's graphics must be closed before the footer pass reopens the pages.
            g.Dispose()

            ' Footers are drawn in a second pass because the page count is known only after every
            ' row is laid out. Append keeps the existing content.
            For i = 0 To paginas.Count - 1
                Using gp = XGraphics.FromPdfPage(paginas(i), XGraphicsPdfPageOptions.Append)
                    gp.DrawString($"Hoja {i + 1} de {paginas.Count}", fTitulo, XBrushes.Gray, New XRect(margen, altoPagina - margen, util, 12), XStringFormats.TopLeft)
                    gp.DrawString($"Impreso {FormatoPos.FechaHora(Date.Now)}", fTitulo, XBrushes.Gray, New XRect(margen, altoPagina - margen, util, 12), XStringFormats.TopRight)
                End Using
            Next

            If msLogo IsNot Nothing Then msLogo.Dispose()
            Using ms As New MemoryStream()
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ' Completa empresa, RFC y logo desde la BD cuando el formulario no trajo
    ' los suyos y genera el PDF. Un error de conexión no impide generarlo.
    Public Function GenerarConEmpresaActiva(t As TablaPdf) As Byte()
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim empr As String = "", rfc As String = ""
                Dim logo As Byte() = Nothing
                FormatoVacacionesPos.LeerEmpresa(cn, empr, rfc, logo)
                ' Only blank fields are filled, so values from the form win. An empty but
                ' non-Nothing logo is kept as is.
                If String.IsNullOrWhiteSpace(t.Empresa) Then t.Empresa = empr
                If String.IsNullOrWhiteSpace(t.Rfc) Then t.Rfc = rfc
                If t.Logo Is Nothing Then t.Logo = logo
            End Using
        Catch
        End Try
        ' Runs even when the database read fails, using whatever company data the table already
        ' has.
        Return Generar(t)
    End Function

    ' Nombre predeterminado de archivo: el título (sin caracteres inválidos)
    ' + fecha y hora.
    Public Function NombreArchivo(titulo As String) As String
        ' A Nothing title becomes "Listado".
        Dim t As String = If(titulo, "Listado")
        ' Anything other than letters, digits, spaces and hyphens becomes "_". For example,
        ' "Ventas/Marzo" becomes "Ventas_Marzo".
        Dim limpio = New String(t.Select(Function(ch) If(Char.IsLetterOrDigit(ch) OrElse ch = " "c OrElse ch = "-"c, ch, "_"c)).ToArray()).Trim()
        If limpio = "" Then limpio = "Listado"
        Return limpio & " " & DateTime.Now.ToString("yyyy-MM-dd HHmm") & ".pdf"
    End Function

    ' Reparto de líneas a la anchura pasada.
    Private Function PartirEnLineas(g As XGraphics, texto As String, f As XFont, ancho As Double) As List(Of String)
        Dim lista As New List(Of String)
        ' Removing CR lets CRLF and LF both split paragraphs. Each line break starts a new line,
        ' and empty paragraphs give empty lines.
        For Each parrafo In texto.Replace(vbCr, "").Split({vbLf}, StringSplitOptions.None)
            Dim acum As String = ""
            For Each palabra In parrafo.Split(" "c)
                Dim nuevo = If(acum = "", palabra, acum & " " & palabra)
                ' A single word wider than ancho is never split; it stays alone on an overflowing
                ' line.
                If g.MeasureString(nuevo, f).Width > ancho AndAlso acum <> "" Then
                    lista.Add(acum)
                    acum = palabra
                Else
                    acum = nuevo
                End If
            Next
            lista.Add(acum)
        Next
        Return lista
    End Function

    ' Recorta el texto a la anchura pasada, con puntos suspensivos finales.
    Private Function Recortar(g As XGraphics, texto As String, f As XFont, ancho As Double) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        If g.MeasureString(texto, f).Width <= ancho Then Return texto
        Dim r = texto
        ' Characters are removed one at a time. At least one character plus the ellipsis is always
        ' returned, even if that is still too wide.
        Do While r.Length > 1 AndAlso g.MeasureString(r & "…", f).Width > ancho
            r = r.Substring(0, r.Length - 1)
        Loop
        Return r & "…"
    End Function

End Module
