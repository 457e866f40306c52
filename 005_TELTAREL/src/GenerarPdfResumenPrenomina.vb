' Builds a landscape letter-size PDF that summarizes a payroll pre-calculation and returns it as
' bytes: a header with company data, the period and the totals, then one table row per employee,
' then a totals line. Generar sets the fonts and column widths and defines two closures that share
' the current page graphics `g` and the vertical cursor `yy`. `nuevaPagina` starts a page and
' draws the header and column titles, and `pintarFila` draws one row and moves the cursor down. A
' second pass then reopens every page in append mode to stamp the print time. Recortar shortens
' cell text with an ellipsis so it fits its column.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public Module GenerarPdfResumenPrenomina
    ''' <summary>
    ''' Page size in points, so 792 x 612 is 11 x 8.5 inches at 72 pt per inch.
    ''' </summary>
    Private Const AnchoHoja As Double = 792 ' carta apaisada
    Private Const AltoHoja As Double = 612
    ''' <summary>
    ''' If the requested font can't be created for any reason, Arial is used at the same size and
    ''' style.
    ''' </summary>
    Private Function Fuente(nombre As String, tam As Double, estilo As XFontStyleEx) As XFont
        Try
            Return New XFont(nombre, tam, estilo)
        Catch
            Return New XFont("Arial", tam, estilo)
        End Try
    End Function
    Public Function Generar(calculo As PrenominaCalculoDTO, nombreEmpresa As String,
                             rfcEmpresa As String, logo As Byte(),
                             fuenteNombre As String, tamano As Double,
                             sucursalTexto As String,
                             Optional margenHoja As Double = 36) As Byte()
        ' With no employees the result is Nothing rather than an empty PDF, so callers must check
        ' for it.
        If calculo Is Nothing OrElse calculo.Empleados.Count = 0 Then Return Nothing
        Dim margen = margenHoja
        FuentesPdf.Asegurar()
        If String.IsNullOrWhiteSpace(fuenteNombre) Then fuenteNombre = "Arial"
        ' Sizes outside 6..14 fall back to 8.5. With 8.5, body fonts are 8 pt, the small font is
        ' 6.5, the title is 12.5 and rows are 8 * 1.6 = 12.8 pt high.
        If tamano < 6 OrElse tamano > 14 Then tamano = 8.5
        Dim fReg As XFont = Fuente(fuenteNombre, tamano - 0.5, XFontStyleEx.Regular)
        Dim fB As XFont = Fuente(fuenteNombre, tamano - 0.5, XFontStyleEx.Bold)
        Dim fPeq As XFont = Fuente(fuenteNombre, Math.Max(6, tamano - 2), XFontStyleEx.Regular)
        Dim fTit As XFont = Fuente(fuenteNombre, tamano + 4, XFontStyleEx.Bold)
        Dim altoFila As Double = (tamano - 0.5) * 1.6
        Dim imgLogo As XImage = Nothing
        Dim stLogo As MemoryStream = Nothing
        If logo IsNot Nothing AndAlso logo.Length > 0 Then
            Try
                ' The stream wraps the logo bytes read-only and stays open until after all
                ' drawing, because the image is read from it.
                stLogo = New MemoryStream(logo, 0, logo.Length, False, True)
                imgLogo = XImage.FromStream(stLogo)
            Catch
                imgLogo = Nothing
            End Try
        End If
        Dim anchoUtil As Double = AnchoHoja - margen * 2
        Dim totalPerc = calculo.Empleados.Sum(Function(e) e.SueldoBase + e.Bonos + e.Viajes)
        ' This header figure includes Prestamos, but the per-row and total Deduc. columns leave
        ' loans out because they have their own Prest. column.
        Dim totalDedPrest = calculo.Empleados.Sum(Function(e) e.DescuentoFaltas + e.Deducciones + e.Prestamos + e.Adelantos)
        ' Columnas — No, Empleado, Suc, Tipo, Dias, Falt, Just, Ret, Sueldo, Bonos,
        ' Percepciones, Deducciones, Préstamos, Saldo pend., Neto
        Dim encabezados = {"Numero", "Empleado", "Sucursal", "Tipo", "Dias", "Falt", "Just", "Ret",
                           "Sueldo", "Bonos", "Percep.", "Deduc.", "Prest.", "Saldo", "Neto"}
        ' Relative widths are scaled to the usable width. The base sum is 902, so with a 36 pt
        ' margin the factor is 720 / 902 ≈ 0.798 and Empleado is about 135.7 pt wide.
        Dim base = {50.0, 170, 58, 34, 34, 34, 34, 34, 66, 62, 68, 62, 62, 66, 68}
        Dim factor As Double = anchoUtil / base.Sum()
        Dim anchos As Double() = base.Select(Function(b) b * factor).ToArray()
        Using doc As New PdfDocument()
            doc.Info.Title = "Resumen de prenomina"
            Dim paginas As New List(Of PdfPage)
            Dim g As XGraphics = Nothing
            Dim yy As Double = 0
            Dim borde As New XPen(XColors.Black, 0.6)
            Dim relleno As New XSolidBrush(XColor.FromArgb(226, 238, 247))
            ' Each cell gets an optional fill, then a border, then text inset 3 pt horizontally
            ' and 2 pt down. Columns from index 8 (Sueldo onward) are right-aligned. The closure
            ' needs `nuevaPagina` to have run first so `g` is set.
            Dim pintarFila As Action(Of String(), XFont, Boolean) =
                Sub(valores, f, fondo)
                    Dim x As Double = margen
                    For i = 0 To valores.Length - 1
                        Dim rc As New XRect(x, yy, anchos(i), altoFila)
                        If fondo Then g.DrawRectangle(relleno, rc)
                        g.DrawRectangle(borde, rc)
                        Dim fmt As XStringFormat = If(i >= 8, XStringFormats.TopRight, XStringFormats.TopLeft)
                        g.DrawString(Recortar(g, valores(i), f, anchos(i) - 6), f, XBrushes.Black,
                                     New XRect(x + 3, yy + 2, anchos(i) - 6, altoFila), fmt)
                        x += anchos(i)
                    Next
                    yy += altoFila
                End Sub
            ' The previous page's graphics are released before a new page is added. Each page is
            ' kept in `paginas` for the footer pass.
            Dim nuevaPagina As Action =
                Sub()
                    g?.Dispose()
                    Dim pag = doc.AddPage()
                    pag.Width = XUnit.FromPoint(AnchoHoja)
                    pag.Height = XUnit.FromPoint(AltoHoja)
                    paginas.Add(pag)
                    g = XGraphics.FromPdfPage(pag)
                    yy = margen
                    ' Cabecera
                    Dim xi As Double = margen
                    If imgLogo IsNot Nothing Then
                        ' Scales the logo to fit within 90 x 40 pt while keeping its aspect ratio,
                        ' and Math.Max(1, …) avoids dividing by zero. For example, a 300 x 100
                        ' image gives min(0.3, 0.4) = 0.3, so it is drawn at 90 x 30.
                        Dim esc = Math.Min(90 / Math.Max(1, imgLogo.PointWidth), 40 / Math.Max(1, imgLogo.PointHeight))
                        g.DrawImage(imgLogo, margen, yy, imgLogo.PointWidth * esc, imgLogo.PointHeight * esc)
                        xi = margen + 100
                    End If
                    g.DrawString(nombreEmpresa, fB, XBrushes.Black, New XRect(xi, yy, 360, 14), XStringFormats.TopLeft)
                    If rfcEmpresa <> "" Then g.DrawString("RFC: " & rfcEmpresa, fPeq, XBrushes.Black,
                                               New XRect(xi, yy + 14, 360, 12), XStringFormats.TopLeft)
                    ' The rectangle ends at the right margin, so the right-aligned title ends
                    ' there too.
                    g.DrawString("RESUMEN DE PRENOMINA", fTit, XBrushes.Black,
                                 New XRect(0, yy, AnchoHoja - margen, 18), XStringFormats.TopRight)
                    yy += 46
                    g.DrawString($"Sucursal: {sucursalTexto}    Periodo: {Fecha(calculo.FechaInicio)} al {Fecha(calculo.FechaFin)}",
                                 fB, XBrushes.Black, New XRect(margen, yy, anchoUtil, 14), XStringFormats.TopLeft)
                    yy += 15
                    g.DrawString($"Empleados: {calculo.Empleados.Count}    Percepciones: {Moneda(totalPerc)}    " &
                                 $"Deducciones: {Moneda(totalDedPrest)}    Neto: {Moneda(calculo.TotalNeto)}",
                                 fReg, XBrushes.Black, New XRect(margen, yy, anchoUtil, 14), XStringFormats.TopLeft)
                    yy += 20
                    pintarFila(encabezados, fB, True)
                End Sub
            nuevaPagina()
            For Each e In calculo.Empleados
                ' A new page starts when two more rows would not fit above the bottom margin minus
                ' 14 pt kept for the footer. With margin 36 and rows of 12.8, that happens once yy
                ' passes 536.4.
                If yy + altoFila * 2 > AltoHoja - margen - 14 Then nuevaPagina()
                pintarFila({e.Numero, e.Empleado, e.Sucursal,
                            If(e.TipoPago.Length > 3, e.TipoPago.Substring(0, 3), e.TipoPago),
                            CStr(e.DiasTrabajados), CStr(e.Faltas), CStr(e.Justificadas), CStr(e.Retardos),
                            Moneda(e.SueldoBase), Moneda(e.Bonos), Moneda(e.SueldoBase + e.Bonos + e.Viajes),
                            Moneda(e.DescuentoFaltas + e.Deducciones + e.Adelantos), Moneda(e.Prestamos),
                            Moneda(e.SaldoPrestamos), Moneda(e.Neto)}, fReg, False)
            Next
            ' The same check runs before the totals so they aren't drawn past the bottom margin.
            If yy + altoFila * 2 > AltoHoja - margen - 14 Then nuevaPagina()
            yy += 4
            ' Totales
            g.DrawString("Totales", fB, XBrushes.Black,
                         New XRect(margen + 3, yy + 2, anchos(0) + anchos(1), altoFila), XStringFormats.TopLeft)
            Dim x2 As Double = margen
            ' These follow the order of columns 8 to 14. Sueldo and Neto come from the DTO's own
            ' totals, and the others are summed from the rows.
            Dim totales() As String = {Moneda(calculo.TotalSueldoBase), Moneda(calculo.Empleados.Sum(Function(x) x.Bonos)),
                                       Moneda(totalPerc), Moneda(calculo.Empleados.Sum(Function(x) x.DescuentoFaltas + x.Deducciones + x.Adelantos)),
                                       Moneda(calculo.Empleados.Sum(Function(x) x.Prestamos)), Moneda(calculo.Empleados.Sum(Function(x) x.SaldoPrestamos)),
                                       Moneda(calculo.TotalNeto)}
            ' totales de posiciones: Sueldo(8) Bonos(9) Percep(10) Deduc(11) Prest(12) Saldo(13) Neto(14)
            For i = 0 To 7
                x2 += anchos(i)
            Next
            For i = 0 To 6
                g.DrawString(totales(i), fB, XBrushes.Black,
                             New XRect(x2 + 3, yy + 2, anchos(8 + i) - 6, altoFila), XStringFormats.TopRight)
                x2 += anchos(8 + i)
            Next
            ' The last page's graphics must be released before the pages are opened again below.
            g.Dispose()
            ' Pie
            For i = 0 To paginas.Count - 1
                ' Append mode draws over the existing page content. The stamp sits inside the
                ' bottom margin, right-aligned.
                Using gg As XGraphics = XGraphics.FromPdfPage(paginas(i), XGraphicsPdfPageOptions.Append)
                    gg.DrawString($"Impreso {FechaHora(Date.Now)}", fPeq, XBrushes.Gray,
                                  New XRect(margen, AltoHoja - margen, anchoUtil, 12), XStringFormats.TopRight)
                End Using
            Next
            If stLogo IsNot Nothing Then stLogo.Dispose()
            Using ms As New MemoryStream()
                ' Passing False leaves the memory stream open, so ToArray can still read it.
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Null or empty text gives "". Text that fits is returned unchanged. Otherwise the last
    ''' character is dropped until text plus "…" fits, but at least one character is always kept, so
    ''' a very narrow column can still overflow.
    ''' </summary>
    Private Function Recortar(g As XGraphics, texto As String, f As XFont, ancho As Double) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        If g.MeasureString(texto, f).Width <= ancho Then Return texto
        Dim t = texto
        While t.Length > 1 AndAlso g.MeasureString(t & "…", f).Width > ancho
            t = t.Substring(0, t.Length - 1)
        End While
        Return t & "…"
    End Function
End Module
