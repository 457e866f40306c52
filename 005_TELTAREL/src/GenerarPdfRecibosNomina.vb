' Builds a PDF of payroll receipts with PdfSharp and returns it as bytes, placing up to two
' receipts on each landscape page. Generar fills one shared Contexto with fonts, row height,
' company data and logo. For each receipt it builds the earnings and deduction rows, measures the
' receipt with AlturaRecibo, and puts it in the top or bottom half of the current page or on a
' page of its own. DibujarRecibo draws each receipt through the Celda, Campo, Tabla and
' RenglonResumen helpers. When clock-in records are requested, DibujarAnexo lists them below the
' receipt and may add pages, returning the XGraphics that the caller must keep using.
Imports System.Globalization
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public Module GenerarPdfRecibosNomina

    ''' <summary>
    ''' Page size in points: 792 by 612 is a landscape letter sheet (11 by 8.5 inches), set on every
    ''' page that either routine adds.
    ''' </summary>
    Private Const AnchoHoja As Double = 792.0
    Private Const AltoHoja As Double = 612.0
    Private Const Margen As Double = 24.0
    ''' <summary>
    ''' Width of the receipt body (header fields and both tables). The space to its right on the
    ''' page holds the signature box.
    ''' </summary>
    Private Const AnchoRecibo As Double = 520.0

    ''' <summary>
    ''' Both tables are 252 wide. Each row is a 180-wide text cell followed by a 72-wide amount cell
    ''' at the right edge, so the two cells meet exactly.
    ''' </summary>
    Private Const AnchoTabla As Double = 252.0
    Private Const AnchoImporte As Double = 72.0

    ''' <summary>
    ''' Used only to format the weekday abbreviation of each clock-in date in the annex.
    ''' </summary>
    Private ReadOnly Mx As CultureInfo = CultureInfo.GetCultureInfo("es-MX")

    ''' <summary>
    ''' Light blue fill for table titles, annex column headers and the highlighted net-pay label.
    ''' </summary>
    Private ReadOnly Azul As XColor = XColor.FromArgb(225, 238, 248)

    ''' <summary>
    ''' Per-call drawing state shared by every helper. Fila is the single row height from which all
    ''' vertical spacing is derived, so AlturaRecibo and the drawing code stay in step.
    ''' </summary>
    Private Class Contexto
        Public Fuente As String = "Arial"
        Public Tamano As Double = 8.5
        Public Normal As XFont
        Public Negrita As XFont
        Public Italica As XFont
        Public Chica As XFont
        Public Titulo As XFont
        Public Fila As Double
        Public NombreEmpresa As String = ""
        Public RfcEmpresa As String = ""
        Public Logo As XImage
        Public QuienAutorizo As Boolean
        Public Encabezado As Boolean = True
    End Class

    ''' <summary>
    ''' One table row. A Nothing Importe leaves the amount cell blank; Tabla draws the cell but
    ''' writes no text in it.
    ''' </summary>
    Private Class Renglon
        Public Texto As String
        Public Importe As Decimal?
        Public Negrita As Boolean
    End Class

    ''' <summary>
    ''' If the requested font name cannot be built, any exception falls back to Arial with the same
    ''' size and style, so a bad font choice never stops the document.
    ''' </summary>
    Private Function Fuente(ByVal nombre As String, ByVal tam As Double, ByVal estilo As XFontStyleEx) As XFont
        Try
            Return New XFont(nombre, tam, estilo)
        Catch
            Return New XFont("Arial", tam, estilo)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new thin black pen on every access, so no pen object is shared between drawing
    ''' calls.
    ''' </summary>
    Private ReadOnly Property Lapiz As XPen
        Get
            Return New XPen(XColors.Black, 0.6)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a null or empty list. Otherwise returns the saved PDF bytes. A size
    ''' outside 6 to 14 is replaced by 8.5, and a blank font name becomes Arial.
    ''' </summary>
    Public Function Generar(ByVal recibos As List(Of ReciboNominaDTO),
                            ByVal nombreEmpresa As String, ByVal rfcEmpresa As String,
                            ByVal logo As Byte(), ByVal fuenteNombre As String, ByVal tamano As Double,
                            ByVal incluirChecadas As Boolean, ByVal mostrarQuienAutorizo As Boolean,
                            Optional ByVal conEncabezado As Boolean = True) As Byte()
        If recibos Is Nothing OrElse recibos.Count = 0 Then Return Nothing

        FuentesPdf.Asegurar()
        If String.IsNullOrWhiteSpace(fuenteNombre) Then fuenteNombre = "Arial"
        If tamano < 6 OrElse tamano > 14 Then tamano = 8.5

        Dim ctx As New Contexto() With {
            .Fuente = fuenteNombre,
            .Tamano = tamano,
            .NombreEmpresa = If(nombreEmpresa, ""),
            .RfcEmpresa = If(rfcEmpresa, ""),
            .QuienAutorizo = mostrarQuienAutorizo,
            .Encabezado = conEncabezado
        }
        ctx.Normal = Fuente(fuenteNombre, tamano, XFontStyleEx.Regular)
        ctx.Negrita = Fuente(fuenteNombre, tamano, XFontStyleEx.Bold)
        ctx.Italica = Fuente(fuenteNombre, tamano, XFontStyleEx.BoldItalic)
        ' The small font is 1.5 pt smaller but never below 6. At the lowest allowed size of 6 it
        ' stays 6.
        ctx.Chica = Fuente(fuenteNombre, Math.Max(6.0, tamano - 1.5), XFontStyleEx.Regular)
        ctx.Titulo = Fuente(fuenteNombre, tamano + 2, XFontStyleEx.Bold)
        ' Row height is 1.25 times the font size, rounded to one decimal. For example, 8.5 gives
        ' 10.625, which rounds to 10.6.
        ctx.Fila = Math.Round(tamano * 1.25, 1)

        Dim ms As MemoryStream = Nothing
        If logo IsNot Nothing AndAlso logo.Length > 0 Then
            Try
                ' The stream wraps the logo bytes read-only. It stays open while every receipt is
                ' drawn and is disposed only after the loop. If the image cannot be decoded, the
                ' receipts are drawn without a logo.
                ms = New MemoryStream(logo, 0, logo.Length, False, True)
                ctx.Logo = XImage.FromStream(ms)
            Catch
                ctx.Logo = Nothing
            End Try
        End If

        Using doc As New PdfDocument()
            doc.Info.Title = "Recibos de nomina"
            Dim gfx As XGraphics = Nothing
            ' Slot 0 means the current page is empty, 1 means the top half is used, and 2 means
            ' the page is full, so the next receipt needs a new page.
            Dim slot As Integer = 0
            ' Disposes the previous page's graphics before creating the next page. It also resets
            ' the slot, so every caller sets the slot after calling it.
            Dim nuevaPagina As Action =
                Sub()
                    gfx?.Dispose()
                    Dim page As PdfPage = doc.AddPage()
                    page.Width = XUnit.FromPoint(AnchoHoja)
                    page.Height = XUnit.FromPoint(AltoHoja)
                    gfx = XGraphics.FromPdfPage(page)
                    slot = 0
                End Sub

            ' Height of one half-page slot. The bottom slot starts at 24 + 282 + 4 = 310.
            Dim altoRecibo As Double = 282.0
            For Each r As ReciboNominaDTO In recibos
                Dim perc = LineasPercepciones(r, ctx)
                Dim dedu = LineasDeducciones(r)
                Dim filas As Integer = Math.Max(perc.Count, dedu.Count)
                ' A receipt shares a page only if it measures at most 276 and no clock-in annex
                ' will follow it. With size 8.5 and the header on, 8 rows measure 269.4 and fit,
                ' while 9 rows measure 280 and do not.
                Dim cabe As Boolean =
                    (AlturaRecibo(ctx, filas) <= altoRecibo - 6) _
                    AndAlso (Not incluirChecadas OrElse r.Checadas.Count <= 0)

                ' An oversized receipt, or one with an annex, starts a fresh page at the top
                ' margin. The slot is set to 2 so the following receipt also starts a new page.
                If Not cabe Then
                    nuevaPagina()
                    slot = 2
                    Dim finRecibo As Double = DibujarRecibo(gfx, ctx, r, perc, dedu, Margen)
                    If incluirChecadas AndAlso r.Checadas.Count > 0 Then
                        ' The annex may add pages and dispose the graphics passed in, so the
                        ' returned XGraphics replaces gfx. Later pages and the final Dispose then
                        ' use the live object.
                        gfx = DibujarAnexo(doc, gfx, ctx, r, finRecibo + 8)
                    End If
                    Continue For
                End If

                ' Opens the first page, or a new page once both halves are taken.
                If gfx Is Nothing OrElse slot = 2 Then nuevaPagina()

                Dim y As Double = Margen + If(slot = 1, altoRecibo + 4, 0)
                DibujarRecibo(gfx, ctx, r, perc, dedu, y)
                If slot = 0 Then
                    slot = 1
                Else
                    slot = 2
                End If

                ' After the top receipt, a dotted separator is drawn across the page at y = 306,
                ' between the two slots.
                If slot = 1 Then
                    Dim yLinea As Double = Margen + altoRecibo
                    gfx.DrawLine(New XPen(XColors.Gray, 0.6) With {.DashStyle = XDashStyle.Dot}, Margen, yLinea, AnchoHoja - Margen, yLinea)
                End If
            Next

            ' Disposes the last page's graphics before saving so its content is written out. The
            ' logo stream is also released at this point.
            gfx?.Dispose()
            ms?.Dispose()

            Using salida As New MemoryStream()
                ' The False argument keeps the MemoryStream open after saving, so ToArray can
                ' still read it.
                doc.Save(salida, False)
                Return salida.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Truncates to max characters in total, ending in "...". A 70-character text with max 58 keeps
    ''' 55 characters plus the dots. Nothing becomes an empty string.
    ''' </summary>
    Private Function Corta(ByVal s As String, ByVal max As Integer) As String
        If s Is Nothing Then Return ""
        If s.Length <= max Then Return s
        Return s.Substring(0, max - 3) & "..."
    End Function

    ''' <summary>
    ''' Appends a non-blank note after " - ". A blank or missing note leaves the label unchanged.
    ''' </summary>
    Private Function ConNota(ByVal etiqueta As String, ByVal nota As String) As String
        If String.IsNullOrWhiteSpace(nota) Then Return etiqueta
        Return etiqueta & " - " & nota
    End Function

    ''' <summary>
    ''' First lists every non-zero trip concept. Any part of r.Viajes more than 0.01 above their sum
    ''' becomes a "Viajes" line. The second pass sorts the other concepts into extras, employment
    ''' subsidy or their own lines.
    ''' </summary>
    Private Function LineasPercepciones(ByVal r As ReciboNominaDTO, ByVal ctx As Contexto) As List(Of Renglon)
        Dim lineas As New List(Of Renglon)
        lineas.Add(New Renglon() With {.Texto = "Salario ordinario", .Importe = r.SueldoBase})

        Dim sumaViajesIncluidos As Decimal = 0D
        For Each p As PrenominaConceptoDTO In r.Percepciones
            If p.Importe = 0D OrElse Not ConceptoNominaTipo.EsViaje(p.Tipo) Then Continue For
            Dim txt As String = p.Concepto
            ' The trip count is added only when above 1. It uses invariant formatting, so a factor
            ' of 2.5 shows as "(2.5 viajes)" in any culture.
            If p.CapturaFactor > 1D Then
                txt &= " (" & p.CapturaFactor.ToString("0.##", CultureInfo.InvariantCulture) & " viajes)"
            End If
            lineas.Add(New Renglon() With {.Texto = Corta(ConNota(txt, NominaReciboPos.ObservacionPercepcion(p.Observacion, ctx.QuienAutorizo)), 58), .Importe = p.Importe})
            sumaViajesIncluidos += p.Importe
        Next
        If (r.Viajes - sumaViajesIncluidos) > 0.01D Then
            lineas.Add(New Renglon() With {.Texto = "Viajes", .Importe = r.Viajes - sumaViajesIncluidos})
        End If

        Dim bono As Decimal = 0D
        Dim extras As Decimal = 0D
        Dim subsidio As Decimal = 0D
        For Each p As PrenominaConceptoDTO In r.Percepciones
            If p.Importe = 0D OrElse ConceptoNominaTipo.EsViaje(p.Tipo) Then Continue For
            ' Attendance-sourced concepts and any concept whose name contains "extra" are merged
            ' into one Extras total. Names containing "subsidio" are merged into the subsidy
            ' total. Both checks ignore case.
            If String.Equals(p.Origen, "ASISTENCIA", StringComparison.OrdinalIgnoreCase) _
               OrElse p.Concepto.IndexOf("extra", StringComparison.OrdinalIgnoreCase) >= 0 Then
                extras += p.Importe
            ElseIf p.Concepto.IndexOf("subsidio", StringComparison.OrdinalIgnoreCase) >= 0 Then
                subsidio += p.Importe
            Else
                lineas.Add(New Renglon() With {.Texto = Corta(ConNota(p.Concepto, NominaReciboPos.ObservacionPercepcion(p.Observacion, ctx.QuienAutorizo)), 58), .Importe = p.Importe})
                bono += p.Importe
            End If
        Next

        ' The bonus remainder is total earnings minus base salary, trips and every amount already
        ' shown. For example, 5000 - 3000 - 800 = 1200; with 500 itemised and 300 extras, a 400
        ' "Bono" line is added.
        Dim bonoTotal As Decimal = r.TotalPercepciones - r.SueldoBase - r.Viajes
        If (bonoTotal - bono - extras - subsidio) > 0.01D Then
            lineas.Add(New Renglon() With {.Texto = "Bono", .Importe = bonoTotal - bono - extras - subsidio})
        End If

        ' Extras and subsidy are always listed, even at zero. The earnings table therefore always
        ' has at least three rows.
        lineas.Add(New Renglon() With {.Texto = "Extras", .Importe = extras})
        lineas.Add(New Renglon() With {.Texto = "Subsidio al empleo", .Importe = subsidio})
        Return lineas
    End Function

    ''' <summary>
    ''' The first four deduction rows always appear. The last three are added only when positive, so
    ''' this list has four to seven rows.
    ''' </summary>
    Private Function LineasDeducciones(ByVal r As ReciboNominaDTO) As List(Of Renglon)
        Dim lineas As New List(Of Renglon)
        lineas.Add(New Renglon() With {.Texto = "Adeudo", .Importe = r.Adeudo})
        lineas.Add(New Renglon() With {.Texto = "Prestamo", .Importe = r.PrestamoNuevo})
        lineas.Add(New Renglon() With {.Texto = "Abono", .Importe = r.Abono})
        lineas.Add(New Renglon() With {.Texto = "Nueva deuda", .Importe = r.NuevaDeuda})
        If r.DescuentoFaltas > 0D Then lineas.Add(New Renglon() With {.Texto = "Descuento por faltas", .Importe = r.DescuentoFaltas})
        If r.OtrasDeducciones > 0D Then lineas.Add(New Renglon() With {.Texto = "Otras deducciones", .Importe = r.OtrasDeducciones})
        If r.Adelantos > 0D Then lineas.Add(New Renglon() With {.Texto = "Adelantos", .Importe = r.Adelantos})
        Return lineas
    End Function

    ''' <summary>
    ''' Mirrors the vertical steps of DibujarRecibo: header, four field rows of fila+3, the table
    ''' block of (rows+2) rows (title and total included), three summary rows, and the two-row
    ''' received-amount block, plus fixed gaps.
    ''' </summary>
    Private Function AlturaRecibo(ByVal ctx As Contexto, ByVal renglones As Integer) As Double
        Dim fila As Double = ctx.Fila
        Return AltoEncabezado(ctx) + 4 * (fila + 3) + 6 + (renglones + 2) * fila + 6 + 3 * fila + 12 + 2 * fila + 6
    End Function

    Private Function AltoEncabezado(ByVal ctx As Contexto) As Double
        ' Without the header, only the receipt number and period line remains above the fields.
        If Not ctx.Encabezado Then Return ctx.Fila + 6
        ' At least 26 pt, and tall enough for the company line drawn below the title.
        Return Math.Max(10 + 16, ctx.Fila + 3 + ctx.Fila)
    End Function

    ''' <summary>
    ''' The fill is drawn before the border so the border stays visible. The text is inset 3 pt on
    ''' both sides and 1.5 pt from the top.
    ''' </summary>
    Private Sub Celda(ByVal gfx As XGraphics, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double,
                      ByVal texto As String, ByVal f As XFont, ByVal formato As XStringFormat,
                      Optional ByVal relleno As Boolean = False, Optional ByVal caja As Boolean = True)
        If relleno Then gfx.DrawRectangle(New XSolidBrush(Azul), New XRect(x, y, w, h))
        If caja Then gfx.DrawRectangle(Lapiz, New XRect(x, y, w, h))
        If Not String.IsNullOrEmpty(texto) Then
            gfx.DrawString(texto, f, XBrushes.Black, New XRect(x + 3, y + 1.5, w - 6, h), formato)
        End If
    End Sub

    ''' <summary>
    ''' Draws the label in the small font without a box, then the boxed value directly to its right
    ''' at x + anchoEtiqueta.
    ''' </summary>
    Private Sub Campo(ByVal gfx As XGraphics, ByVal ctx As Contexto, ByVal etiqueta As String, ByVal valor As String,
                      ByVal x As Double, ByVal y As Double, ByVal anchoEtiqueta As Double, ByVal anchoCaja As Double,
                      ByVal formato As XStringFormat)
        gfx.DrawString(etiqueta, ctx.Chica, XBrushes.Black,
                       New XRect(x, y + 1.5, anchoEtiqueta, ctx.Fila), XStringFormats.TopLeft)
        Celda(gfx, x + anchoEtiqueta, y, anchoCaja, ctx.Fila, valor, ctx.Normal, formato, False, True)
    End Sub

    ''' <summary>
    ''' Returns the height drawn, which is always (lines + 2) rows: the title, one row per line and
    ''' the total. This matches the table term in AlturaRecibo.
    ''' </summary>
    Private Function Tabla(ByVal gfx As XGraphics, ByVal ctx As Contexto, ByVal titulo As String,
                           ByVal lineas As List(Of Renglon), ByVal x As Double, ByVal y As Double,
                           ByVal etiquetaTotal As String, ByVal total As Decimal) As Double
        Dim fila As Double = ctx.Fila
        Dim yInicio As Double = y
        Celda(gfx, x, y, AnchoTabla, fila, titulo, ctx.Negrita, XStringFormats.TopLeft, True, True)
        y += fila
        For Each linea As Renglon In lineas
            Celda(gfx, x, y, 180, fila, linea.Texto, ctx.Normal, XStringFormats.TopLeft, False, True)
            Celda(gfx, x + AnchoTabla - AnchoImporte, y, AnchoImporte, fila,
                  If(linea.Importe.HasValue, FormatoPos.Moneda(linea.Importe.Value), ""),
                  ctx.Normal, XStringFormats.TopRight, False, True)
            y += fila
        Next
        Celda(gfx, x, y, 180, fila, etiquetaTotal, ctx.Italica, XStringFormats.TopLeft, False, True)
        Celda(gfx, x + AnchoTabla - AnchoImporte, y, AnchoImporte, fila,
              FormatoPos.Moneda(total), ctx.Italica, XStringFormats.TopRight, False, True)
        y += fila
        Return y - yInicio
    End Function

    ''' <summary>
    ''' Only the highlighted row gets a filled, boxed label. Plain rows show the label without a
    ''' border, but the value cell is always boxed.
    ''' </summary>
    Private Sub RenglonResumen(ByVal gfx As XGraphics, ByVal ctx As Contexto, ByVal etiqueta As String, ByVal valor As String,
                               ByVal x As Double, ByVal y As Double, ByVal fuente As XFont, ByVal resaltar As Boolean)
        Dim fila As Double = ctx.Fila
        If resaltar Then
            Celda(gfx, x, y, 180, fila, etiqueta, fuente, XStringFormats.TopLeft, True, True)
        Else
            Celda(gfx, x, y, 180, fila, etiqueta, fuente, XStringFormats.TopLeft, False, False)
        End If
        Celda(gfx, x + AnchoTabla - AnchoImporte, y, AnchoImporte, fila, valor, fuente, XStringFormats.TopRight, False, True)
    End Sub

    Private Function DibujarRecibo(ByVal gfx As XGraphics, ByVal ctx As Contexto, ByVal r As ReciboNominaDTO,
                                   ByVal perc As List(Of Renglon), ByVal dedu As List(Of Renglon),
                                   ByVal y0 As Double) As Double
        Dim x As Double = Margen
        Dim anchoPagina As Double = 744.0
        Dim y As Double = y0
        Dim fila As Double = ctx.Fila

        Dim xTexto As Double = x
        ' The logo is drawn 20 pt high with its aspect ratio kept, but no wider than 60. A 200x100
        ' image becomes 40 wide, and a 400x100 image is capped at 60. The title then moves right
        ' by the logo width plus 6.
        If ctx.Encabezado AndAlso ctx.Logo IsNot Nothing Then
            Try
                Dim altoLogo As Double = 20
                ' Math.Max keeps the divisor at least 1, so a zero-height image cannot divide by
                ' zero.
                Dim anchoLogo As Double = altoLogo * (ctx.Logo.PointWidth / Math.Max(1, ctx.Logo.PointHeight))
                anchoLogo = Math.Min(anchoLogo, 60.0)
                gfx.DrawImage(ctx.Logo, x, y, anchoLogo, altoLogo)
                xTexto = x + anchoLogo + 6
            Catch
            End Try
        End If

        If ctx.Encabezado Then
            gfx.DrawString("RECIBO DE NÓMINA", ctx.Titulo, XBrushes.Black,
                           New XRect(xTexto, y, 300, fila + 4), XStringFormats.TopLeft)
            gfx.DrawString(ctx.NombreEmpresa & If(ctx.RfcEmpresa <> "", "   RFC " & ctx.RfcEmpresa, ""),
                           ctx.Chica, XBrushes.DimGray,
                           New XRect(xTexto, y + fila + 3, 360, fila), XStringFormats.TopLeft)
        End If

        ' The number, branch and period line is right-aligned across the receipt width on the same
        ' baseline as the title, so it is drawn even when the header is off.
        gfx.DrawString("No. " & r.Numero & "    " & r.Sucursal & "    Periodo: " & r.FechaInicio.ToString(FormatoPos.FormatoFecha) & " - " & r.FechaFin.ToString(FormatoPos.FormatoFecha),
                       ctx.Negrita, XBrushes.Black,
                       New XRect(x, y + 1, AnchoRecibo, fila), XStringFormats.TopRight)
        y += AltoEncabezado(ctx)

        Dim xTabla As Double = x
        ' The left field column uses an 80-pt label and a 220-pt box. The right column starts 310
        ' further right and uses 92 plus 118, so it ends exactly at the 520 receipt width.
        Dim anchoCajaEnc As Double = 310.0
        Dim xEnc As Double = xTabla + anchoCajaEnc
        Dim paso As Double = fila + 3
        Dim rfcComp As String = (r.Rfc & "  " & r.Curp).Trim()
        Campo(gfx, ctx, "Nombre del empleado:", r.Empleado, xTabla, y, 80, 220, XStringFormats.TopLeft)
        Campo(gfx, ctx, "Días trabajados", r.DiasTrabajados.ToString(), xEnc, y, 92, 118, XStringFormats.TopCenter)
        y += paso
        Campo(gfx, ctx, "R.F.C. / CURP:", rfcComp, xTabla, y, 80, 220, XStringFormats.TopLeft)
        Campo(gfx, ctx, "F. de Pago", r.FechaPago.ToString(FormatoPos.FormatoFecha), xEnc, y, 92, 118, XStringFormats.TopCenter)
        y += paso
        Campo(gfx, ctx, "No. Afil. IMSS:", r.Nss, xTabla, y, 80, 220, XStringFormats.TopLeft)
        Campo(gfx, ctx, "Salario diario ordinario", FormatoPos.Moneda(r.DiarioOrdinario), xEnc, y, 92, 118, XStringFormats.TopRight)
        y += paso
        ' The fourth row has only the right-hand field, for the integrated daily salary.
        Campo(gfx, ctx, "Salario diario integrado", FormatoPos.Moneda(r.Sdi), xEnc, y, 92, 118, XStringFormats.TopRight)
        y += paso + 6

        ' The deductions table sits flush with the right edge of the receipt at x + 268, leaving a
        ' 16-pt gap after the earnings table.
        Dim xDed As Double = x + AnchoRecibo - AnchoTabla
        Dim altoPerc As Double = Tabla(gfx, ctx, "PERCEPCIONES", perc, xTabla, y, "Total de percepciones", r.TotalPercepciones)
        Dim altoDed As Double = Tabla(gfx, ctx, "DEDUCCIONES", dedu, xDed, y, "Total de deducciones", r.TotalDeducciones)
        ' The summary begins below the taller of the two tables, so the tables can have different
        ' row counts without overlapping it.
        Dim yRes As Double = y + Math.Max(altoPerc, altoDed) + 6

        RenglonResumen(gfx, ctx, "Percepciones", FormatoPos.Moneda(r.TotalPercepciones), xDed, yRes, ctx.Normal, False)
        RenglonResumen(gfx, ctx, "(-) Deducciones", FormatoPos.Moneda(r.TotalDeducciones), xDed, yRes + fila, ctx.Normal, False)
        RenglonResumen(gfx, ctx, "NETO A PAGAR", FormatoPos.MonedaConSigno(r.Neto), xDed, yRes + fila * 2 + 3, ctx.Negrita, True)

        Dim yRecibi As Double = yRes + fila * 3 + 12
        Campo(gfx, ctx, "Recibí la cantidad de:", FormatoPos.MonedaConSigno(r.Neto), xTabla, yRecibi, 80, 172, XStringFormats.TopLeft)
        gfx.DrawString("A mi entera satisfacción por los conceptos que se relacionan en este recibo",
                       ctx.Chica, XBrushes.Black,
                       New XRect(xTabla, yRecibi + fila + 2, 330, fila), XStringFormats.TopLeft)

        ' The signature box starts 14 pt right of the receipt. With these constants its width is
        ' 768 - 558 = 210, so the width check passes and the box is drawn.
        Dim xFirma As Double = x + AnchoRecibo + 14
        Dim anchoFirma As Double = (x + anchoPagina) - xFirma
        If anchoFirma > 100 Then
            Dim yFirma As Double = yRes - 8
            gfx.DrawRectangle(Lapiz, New XRect(xFirma, yFirma, anchoFirma, 46))
            gfx.DrawString("Firma del trabajador", ctx.Normal, XBrushes.Black,
                           New XRect(xFirma, yFirma + 3, anchoFirma, fila), XStringFormats.TopCenter)
            gfx.DrawLine(Lapiz, xFirma + 10, yFirma + 34, xFirma + anchoFirma - 10, yFirma + 34)
            gfx.DrawString(r.Numero & " - " & r.Empleado, ctx.Chica, XBrushes.Black,
                           New XRect(xFirma + 2, yFirma + 35, anchoFirma - 4, fila), XStringFormats.TopCenter)
        End If

        ' Returns the bottom of the received-amount block. Generar starts the annex 8 pt below
        ' this.
        Return yRecibi + fila * 2 + 4
    End Function

    ''' <summary>
    ''' Returns the XGraphics that is current when drawing ends. If rows overflow the page, the
    ''' incoming graphics is disposed and replaced.
    ''' </summary>
    Private Function DibujarAnexo(ByVal documento As PdfDocument, ByVal gfxInicial As XGraphics,
                                  ByVal ctx As Contexto, ByVal r As ReciboNominaDTO,
                                  ByVal yInicio As Double) As XGraphics
        Dim gfx As XGraphics = gfxInicial
        Dim fila As Double = ctx.Fila

        Dim y As Double = yInicio
        Dim x As Double = Margen
        ' Annex rows are 90% of the receipt row height, rounded to one decimal. A row height of
        ' 10.6 gives 9.5.
        Dim altoFilaGrid As Double = Math.Round(ctx.Fila * 0.9, 1)

        Const anchoTablaA As Double = 470
        ' The last column takes the rest of the 470-pt width: 470 - 214 = 256.
        Dim anchos() As Double = {82, 40, 40, 52, anchoTablaA - 214}
        Dim encabezado() As String = {"Fecha", "Entrada", "Salida", "Estado", "Checador"}

        Dim nuevaPagina As Action =
            Sub()
                Dim page As PdfPage = documento.AddPage()
                page.Width = XUnit.FromPoint(AnchoHoja)
                page.Height = XUnit.FromPoint(AltoHoja)
                ' The old graphics is disposed only after the new page exists. The lambda updates
                ' the captured gfx and y, so the loop and the return value see the new page.
                gfx.Dispose()
                gfx = XGraphics.FromPdfPage(page)
                y = Margen
            End Sub

        Dim imprimirEncabezado As Action =
            Sub()
                gfx.DrawString("CHECADAS DEL PERIODO", ctx.Negrita, XBrushes.Black,
                               New XRect(x, y, anchoTablaA, fila), XStringFormats.TopLeft)
                y += fila + 1
                Dim xr As Double = x
                For c As Integer = 0 To anchos.Length - 1
                    Celda(gfx, xr, y, anchos(c), altoFilaGrid, encabezado(c), ctx.Chica, XStringFormats.TopLeft, True, True)
                    xr += anchos(c)
                Next
                y += altoFilaGrid
            End Sub

        imprimirEncabezado()

        For Each c As ReciboChecadaDTO In r.Checadas
            ' A row that would pass the bottom margin at 612 - 24 = 588 goes to a new page, and
            ' the title and column headers are repeated there.
            If y + altoFilaGrid > AltoHoja - Margen Then
                nuevaPagina()
                imprimirEncabezado()
            End If

            Dim renglon() As String = {
                c.Fecha.ToString("ddd " & FormatoPos.FormatoFecha, Mx),
                c.Entrada, c.Salida, c.Estado, c.Checador}
            Dim xr As Double = x
            For i As Integer = 0 To anchos.Length - 1
                Celda(gfx, xr, y, anchos(i), altoFilaGrid, Corta(renglon(i), 30), ctx.Chica, XStringFormats.TopLeft, False, True)
                xr += anchos(i)
            Next
            y += altoFilaGrid
        Next

        Return gfx
    End Function

End Module
