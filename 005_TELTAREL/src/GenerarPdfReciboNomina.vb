' Renders one payroll receipt as a single Letter-size PDF page and returns its bytes. Generar
' draws the page from top to bottom with a single vertical cursor y: letterhead, employee rows,
' two side-by-side amount columns, net pay box, stamping legend, then a signature block. Each
' Dibujar helper draws at the y it receives and returns the next free y, so the caller chains
' them. Percepciones and deducciones keep their own cursors, and the lower of the two decides
' where the layout continues.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public Module GenerarPdfReciboNomina

    ''' <summary>
    ''' Page sizes are in points (72 per inch), so 612 by 792 is 8.5 by 11 inches; the literal 572
    ''' used below is 612 minus this margin, and 532 is the width between both margins.
    ''' </summary>
    Private Const Margen As Double = 40
    Private Const AnchoHoja As Double = 612 'Carta
    Private Const AltoHoja As Double = 792

    ''' <summary>
    ''' Genera el PDF del recibo de nomina de un empleado: membrete, datos,
    ''' dos columnas de percepciones y deducciones, neto a pagar y -si esta
    ''' timbrado- la leyenda del UUID. Devuelve los bytes del PDF.
    ''' </summary>
    Public Function Generar(recibo As ReciboNominaDTO, nombreEmpresa As String, rfcEmpresa As String, logo As Byte()) As Byte()
        ' A missing receipt yields Nothing instead of a PDF, so callers must check for Nothing
        ' before using the bytes.
        If recibo Is Nothing Then Return Nothing
        ' Runs before any XFont is built below.
        FuentesPdf.Asegurar()

        Using doc As New PdfDocument
            doc.Info.Title = "Recibo de nomina - " & recibo.Empleado
            Dim pag As PdfPage = doc.AddPage()
            pag.Width = XUnit.FromPoint(AnchoHoja)
            pag.Height = XUnit.FromPoint(AltoHoja)

            Using gfx As XGraphics = XGraphics.FromPdfPage(pag)
                Dim fTitulo As New XFont("Arial", 15, XFontStyleEx.Bold)
                Dim fRotulo As New XFont("Arial", 9, XFontStyleEx.Bold)
                Dim fTexto As New XFont("Arial", 9)
                Dim fPeq As New XFont("Arial", 7.5)

                Dim y As Double = Margen

                ' ---- Membrete: logo + datos de la empresa + titulo ----
                If logo IsNot Nothing AndAlso logo.Length > 0 Then
                    Try
                        ' Read-only stream over the caller's array; if the image can't be decoded,
                        ' the empty Catch skips the logo and the rest of the page is still drawn.
                        Using ms As New MemoryStream(logo, 0, logo.Length, False, True)
                            Dim img As XImage = XImage.FromStream(ms)
                            gfx.DrawImage(img, Margen, y, 90, 45)
                        End Using
                    Catch
                    End Try
                End If
                gfx.DrawString(If(nombreEmpresa, ""), fRotulo, XBrushes.Black, New XRect(140, y, 300, 14), XStringFormats.TopLeft)
                gfx.DrawString("RFC: " & rfcEmpresa, fPeq, XBrushes.Black, New XRect(140, y + 15, 300, 12), XStringFormats.TopLeft)
                ' The box spans x 0 to 572, so right alignment puts the title flush with the right
                ' margin.
                gfx.DrawString("RECIBO DE NOMINA", fTitulo, XBrushes.Black, New XRect(0, y, 572, 20), XStringFormats.TopRight)
                ' 52 points clears the 45-point logo height plus a small gap before the rule.
                y += 52
                gfx.DrawLine(New XPen(XColors.Black, 1), Margen, y, 572, y)
                y += 10

                ' ---- Datos del empleado y de la nomina (renglones en dos columnas) ----
                y = DibujarRenglon(gfx, fRotulo, fTexto, y, "Empleado", recibo.Empleado & "   (" & recibo.Numero & ")", "Periodo", $"{recibo.FechaInicio.ToString(FormatoPos.FormatoFecha)} al {recibo.FechaFin.ToString(FormatoPos.FormatoFecha)}")
                y = DibujarRenglon(gfx, fRotulo, fTexto, y, "Puesto", recibo.Puesto, "Tipo de pago", recibo.TipoPago)
                y = DibujarRenglon(gfx, fRotulo, fTexto, y, "Sucursal", recibo.Sucursal, "RFC", recibo.Rfc)
                y = DibujarRenglon(gfx, fRotulo, fTexto, y, "CURP", recibo.Curp, "NSS", recibo.Nss)
                ' An empty second label makes DibujarRenglon skip the right-hand pair, so this row
                ' has only one column.
                y = DibujarRenglon(gfx, fRotulo, fTexto, y, "Asistencia", $"{recibo.DiasTrabajados} dias, {recibo.Faltas} faltas, {recibo.Retardos} retardos", "", "")
                y += 8

                ' ---- Percepciones y deducciones lado a lado ----
                Dim anchoCol As Double = 258
                ' Separate cursors let each column grow with its own number of concepts without
                ' pushing the other down.
                Dim yP As Double = y
                Dim yD As Double = y

                yP = DibujarTitulo(gfx, fRotulo, Margen, yP, anchoCol, "PERCEPCIONES")
                yP = DibujarConcepto(gfx, fTexto, Margen, yP, anchoCol, "Sueldo del periodo", recibo.SueldoBase)
                For Each c In recibo.Percepciones
                    yP = DibujarConcepto(gfx, fTexto, Margen, yP, anchoCol, c.Concepto, c.Importe)
                Next
                yP = DibujarTotal(gfx, fRotulo, Margen, yP, anchoCol, "Total percepciones", recibo.TotalPercepciones)

                ' 40 + 258 + 16 = 314, so the deductions column spans 314 to 572 and ends on the
                ' right margin.
                Dim xDed As Double = Margen + anchoCol + 16
                yD = DibujarTitulo(gfx, fRotulo, xDed, yD, anchoCol, "DEDUCCIONES")
                For Each c In recibo.Deducciones
                    yD = DibujarConcepto(gfx, fTexto, xDed, yD, anchoCol, c.Concepto, c.Importe)
                Next
                yD = DibujarTotal(gfx, fRotulo, xDed, yD, anchoCol, "Total deducciones", recibo.TotalDeducciones)

                ' The column that ends lower sets the next y; e.g. yP 300 and yD 250 give 314.
                y = Math.Max(yP, yD) + 14

                ' ---- Neto a pagar (destacado) ----
                gfx.DrawRectangle(New XPen(XColors.Black, 1), XBrushes.WhiteSmoke, New XRect(Margen, y, 532, 30))
                gfx.DrawString("NETO A PAGAR", fRotulo, XBrushes.Black, New XRect(50, y + 8, 200, 14), XStringFormats.TopLeft)
                ' The amount is right-aligned in a box ending at 562, 10 points inside the 572
                ' edge of the rectangle.
                gfx.DrawString(FormatoPos.Moneda(recibo.Neto), New XFont("Arial", 13, XFontStyleEx.Bold), XBrushes.Black, New XRect(Margen, y + 6, 522, 18), XStringFormats.TopRight)
                y += 48

                ' ---- Leyenda de timbrado o nota interna al pie ----
                If Not String.IsNullOrWhiteSpace(recibo.Uuid) Then
                    gfx.DrawString("CFDI timbrado - UUID: " & recibo.Uuid, fPeq, XBrushes.Black, New XRect(Margen, y, 532, 12), XStringFormats.TopLeft)
                    y += 20
                Else
                    gfx.DrawString("Documento interno: este recibo aun no tiene CFDI timbrado.", fPeq, XBrushes.Gray, New XRect(Margen, y, 532, 12), XStringFormats.TopLeft)
                    y += 20
                End If

                ' ---- Recibi de conformidad ----
                y = Math.Max(y, 652)
                gfx.DrawString("Recibi de conformidad el importe que ampara este recibo.", fTexto, XBrushes.Black, New XRect(Margen, y, 532, 14), XStringFormats.TopLeft)
                y += 56
                Dim anchoFirma As Double = 260
                ' (612 - 260) / 2 = 176, centering the 260-point signature line on the page.
                Dim xFirma As Double = (AnchoHoja - anchoFirma) / 2
                gfx.DrawLine(New XPen(XColors.Black, 0.8), xFirma, y, xFirma + anchoFirma, y)
                gfx.DrawString(recibo.Empleado, fPeq, XBrushes.Black, New XRect(xFirma, y + 4, anchoFirma, 12), XStringFormats.TopCenter)
            End Using

            Using ms As New MemoryStream()
                ' The second argument leaves the stream open, so ToArray can read the finished
                ' PDF.
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>Dibuja un renglon con dos pares etiqueta-valor. Devuelve la y siguiente.</summary>
    Private Function DibujarRenglon(gfx As XGraphics, negrita As XFont, normal As XFont, y As Double, etiqueta1 As String, valor1 As String, etiqueta2 As String, valor2 As String) As Double
        ' In VB a Nothing string equals "", so a Nothing label is skipped the same as an empty
        ' one.
        If etiqueta1 <> "" Then
            gfx.DrawString(etiqueta1 & ":", negrita, XBrushes.Black, New XRect(Margen, y, 70, 12), XStringFormats.TopLeft)
            gfx.DrawString(If(valor1, ""), normal, XBrushes.Black, New XRect(112, y, 210, 12), XStringFormats.TopLeft)
        End If
        If etiqueta2 <> "" Then
            gfx.DrawString(etiqueta2 & ":", negrita, XBrushes.Black, New XRect(340, y, 80, 12), XStringFormats.TopLeft)
            gfx.DrawString(If(valor2, ""), normal, XBrushes.Black, New XRect(422, y, 175, 12), XStringFormats.TopLeft)
        End If
        ' Each row advances a fixed 15 points, whatever the length of its text.
        Return y + 15
    End Function

    Private Function DibujarTitulo(gfx As XGraphics, fuente As XFont, x As Double, y As Double, ancho As Double, texto As String) As Double
        ' A 16-point shaded band; returning y + 20 leaves 4 points before the first concept.
        gfx.DrawRectangle(XBrushes.Gainsboro, New XRect(x, y, ancho, 16))
        gfx.DrawString(texto, fuente, XBrushes.Black, New XRect(x + 4, y + 3, ancho - 8, 12), XStringFormats.TopLeft)
        Return y + 20
    End Function

    Private Function DibujarConcepto(gfx As XGraphics, fuente As XFont, x As Double, y As Double, ancho As Double, texto As String, importe As Decimal) As Double
        ' A Nothing concept prints as an empty string.
        Dim concepto As String = If(texto, "")
        ' Acota el concepto para que el importe no se pise.
        If concepto.Length > 32 Then concepto = concepto.Substring(0, 31) & "."
        ' The text box is ancho - 90 wide (168 for 258), leaving the right 90 points for the
        ' right-aligned amount.
        gfx.DrawString(concepto, fuente, XBrushes.Black, New XRect(x + 4, y, ancho - 90, 12), XStringFormats.TopLeft)
        gfx.DrawString(FormatoPos.Moneda(importe), fuente, XBrushes.Black, New XRect(x, y, ancho - 4, 12), XStringFormats.TopRight)
        Return y + 13
    End Function

    Private Function DibujarTotal(gfx As XGraphics, fuente As XFont, x As Double, y As Double, ancho As Double, texto As String, importe As Decimal) As Double
        ' The total moves down 3 points, draws a gray rule, then moves 3 more, so a total row
        ' takes 21 points including the 15 returned.
        y += 3
        gfx.DrawLine(New XPen(XColors.Gray, 0.6), x + 4, y, x + ancho - 4, y)
        y += 3
        gfx.DrawString(texto, fuente, XBrushes.Black, New XRect(x + 4, y, ancho - 90, 12), XStringFormats.TopLeft)
        gfx.DrawString(FormatoPos.Moneda(importe), fuente, XBrushes.Black, New XRect(x, y, ancho - 4, 12), XStringFormats.TopRight)
        Return y + 15
    End Function

End Module
