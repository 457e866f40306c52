' Renders one document as PDF bytes from a saved JSON layout and a prepared data source, drawing
' with PDFsharp on Letter pages. Generar reads the page and style settings and preloads the logo
' and item photos. It then walks the active sections in order and sends each one, by its "tipo",
' to a drawing routine. All routines share one Lienzo and move its Y cursor, current page and
' graphics context forward; each calls Asegurar first, so a block that would pass Limite starts on
' a new page, where NuevaHoja redraws the header and any pending column header. Footers, page
' numbers and the watermark are added in a second pass once the page count is known, and the
' images and streams gathered along the way are disposed at the end.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Npgsql
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports Serilog

''' <summary>
''' Generador genérico de PDF a partir de formato guardado.
''' </summary>
''' <remarks>
''' Convierte una definición JSON en bloques dibujados sobre una página tamaño
''' carta con PDFsharp: el encabezado, las partidas, los totales y los datos se
''' arman recorriendo los bloques y sustituyendo las marcas <c>{campo}</c> por los
''' valores del documento. Un bloque de tipo desconocido se omite sin romper el
''' documento.
''' </remarks>
Public Module GenerarPdfFormato

    ''' <summary>
    ''' Group 1 is the field name. After an optional colon come group 2, one of "&lt;", "&gt;" or
    ''' "~"; group 3, a digit run; and group 4, a single digit after a dot. Resolver uses only
    ''' groups 1 and 4, so "{total:&gt;12.2}" formats with two decimals and the alignment and width
    ''' parts change nothing.
    ''' </summary>
    Private ReadOnly Marca As New Regex("\{([A-Za-z0-9_]+)(?::([<>~])?(\d+)?(?:\.(\d))?)?\}")

    ''' <summary>
    ''' Genera el PDF de un documento a partir de su formato guardado.
    ''' </summary>
    ''' <param name="cn">Conexión abierta a la base de datos.</param>
    ''' <param name="definicion">Texto JSON estructurado del formato.</param>
    ''' <param name="datos">Origen de datos ya armado por clase de documento.</param>
    ''' <returns>Bytes del PDF generado.</returns>
    Public Function Generar(cn As NpgsqlConnection,
                            definicion As String,
                            datos As OrigenDatosDocumentoPos.OrigenDatosDocumento) As Byte()
        FuentesPdf.Asegurar()
        ' The root must be a JSON object. Any other root makes the cast throw here, before the Try
        ' block, so nothing has been allocated yet.
        Dim definicion_doc = DirectCast(JsonNode.Parse(definicion), JsonObject)
        Dim lz As New Lienzo With {.Datos = datos}
        Try
            Dim pagina = TryCast(definicion_doc("pagina"), JsonObject)
            ' The margin is clamped to 14–72 points with a default of 28. A stored 10 becomes 14
            ' and a stored 100 becomes 72.
            lz.Margen = Math.Max(14, Math.Min(72, JsonLeer.Numero(pagina, "margen", 28)))
            ' Only an orientation whose upper-cased text starts with "HORIZ" turns landscape on.
            ' "horizontal" matches; "landscape" or an empty value stays portrait.
            lz.Horizontal = JsonLeer.Texto(pagina, "orientacion", "").ToUpperInvariant.StartsWith("HORIZ")

            Dim estiloDoc = TryCast(definicion_doc("estilo"), JsonObject)
            If estiloDoc IsNot Nothing Then
                lz.Es.Acento = Color(JsonLeer.Texto(estiloDoc, "acento", ""), lz.Es.Acento)
                ' By default the soft tone is derived from the accent just read, mixed 88% toward
                ' white.
                lz.Es.Suave = Color(JsonLeer.Texto(estiloDoc, "acentoSuave", ""), Mezclar(lz.Es.Acento, XColors.White, 0.88))
                lz.Es.TextoColor = Color(JsonLeer.Texto(estiloDoc, "texto", ""), lz.Es.TextoColor)
                ' The body font size is clamped to 5–20 points with a default of 9, and every
                ' relative size in the other blocks builds on it.
                lz.Es.Tam = Math.Max(5, Math.Min(20, JsonLeer.Numero(estiloDoc, "tamano", 9)))
                Dim fuente = JsonLeer.Texto(estiloDoc, "fuente", "")
                If fuente <> "" Then lz.Es.Fuente = fuente
                ' With no "acentoSuave" key, the soft tone is rebuilt from the final accent. For
                ' example, a channel of 0 becomes CInt(0 + 255 × 0.88) = 224.
                If estiloDoc("acentoSuave") Is Nothing Then
                    lz.Es.Suave = Mezclar(lz.Es.Acento, XColors.White, 0.88)
                End If
            End If

            ' Sólo se procesan los bloques activos; un bloque de tipo desconocido
            ' se omite sin romper el documento.
            Dim secciones = DirectCast(definicion_doc("secciones"), JsonArray).
                OfType(Of JsonObject)().
                Where(Function(s) JsonLeer.BoolDe(s, "activo", True)).ToList()
            ' Only the first active header section and the first active footer section are kept.
            ' They are drawn on every page from NuevaHoja and DibujarPie, not in the section loop.
            lz.Encabezado = secciones.FirstOrDefault(Function(s) JsonLeer.Texto(s, "tipo", "") = "encabezado")
            lz.Pie = secciones.FirstOrDefault(Function(s) JsonLeer.Texto(s, "tipo", "") = "pie")
            ' The footer's reserved height feeds Limite. It is 16 with no footer section, 34 with
            ' one, and 40 when that footer also draws corners.
            lz.AltoPie = If(lz.Pie Is Nothing, 16, 34 + If(JsonLeer.BoolDe(lz.Pie, "esquinas", False), 6, 0))

            If lz.Encabezado IsNot Nothing AndAlso JsonLeer.BoolDe(lz.Encabezado, "logo", True) Then
                ' The logo keeps its full resolution (achicar is False), unlike item photos.
                lz.Logo = Imagen(lz, OrigenDatosDocumentoPos.LogoEmpresa(cn, datos.EmpresaId), False)
            End If

            ' Si el bloque de partidas trae una columna de imagen, las fotos de los
            ' artículos se cargan una sola vez y las reusan todos los renglones.
            Dim partidasSec = secciones.FirstOrDefault(
                Function(s) JsonLeer.Texto(s, "tipo", "") = "partidas" AndAlso ListaDe(s) = "partidas")
            ' Photos are loaded only when the first partidas block that uses the "partidas" list
            ' has at least one active image column.
            If partidasSec IsNot Nothing Then
                Dim colsPart = Columnas(partidasSec)
                If colsPart.Any(Function(c) JsonLeer.Texto(c, "tipo", "") = "imagen") Then
                    ' Each entry pairs an article id with its image bytes. An image that fails to
                    ' load leaves no key in Fotos, so its cells stay empty.
                    For Each artId In OrigenDatosDocumentoPos.FotosDeArticulos(cn, datos.ArticulosDePartidas)
                        Dim imgPart = Imagen(lz, artId.Value, True)
                        If imgPart IsNot Nothing Then lz.Fotos(artId.Key) = imgPart
                    Next
                End If
            End If

            ' The PDF title joins the "tipo" and "folio" fields with a space. A missing field
            ' contributes an empty string.
            lz.Pdf.Info.Title = Campo(datos, "tipo") & " " & Campo(datos, "folio")
            ' The first page is opened before any section runs, so the page header is always drawn
            ' before the first block.
            NuevaHoja(lz)

            For Each seccion In secciones
                Select Case JsonLeer.Texto(seccion, "tipo", "")
                    Case "contraparte" : Contraparte(lz, seccion)
                    Case "partidas" : Partidas(lz, seccion)
                    Case "totales" : Totales(lz, seccion)
                    Case "bandaTotal" : BandaTotal(lz, seccion)
                    Case "texto" : TextoLibre(lz, seccion)
                    Case "firmas" : Firmas(lz, seccion)
                    Case "datos" : DatosEnColumnas(lz, seccion)
                    Case "sellos" : Sellos(lz, seccion)
                    Case "rayado" : Rayado(lz, seccion)
                End Select
                ' The callback is cleared after each section. Only the partidas block that set it
                ' repeats its column header on page breaks, and page breaks in later sections draw
                ' only the page header.
                lz.AlAbrirHoja = Nothing
            Next
            ' Si el formato no trae sellos y el documento es CFDI, el bloque se
            ' agrega al final con su diseño estándar.
            If datos.EsCfdi AndAlso Not secciones.Any(Function(s) JsonLeer.Texto(s, "tipo", "") = "sellos") Then
                ' Sellos receives no section object here, so all of its settings fall back to
                ' their defaults.
                Sellos(lz, Nothing)
            End If

            ' The last page's drawing context is released before the pages are reopened in append
            ' mode below, so no page ever has two contexts open at once.
            lz.Gfx.Dispose()
            ' The page count is final only after every section has run, which is why "Hoja n de
            ' total" is drawn in this later pass.
            Dim total = lz.Pdf.PageCount
            For i = 0 To total - 1
                Using g = XGraphics.FromPdfPage(lz.Pdf.Pages(i), XGraphicsPdfPageOptions.Append)
                    DibujarPie(lz, g, lz.Pdf.Pages(i), i + 1, total)
                    ' Any non-empty "estatus" field stamps "CANCELADO" across every page, on top
                    ' of the footer.
                    If Campo(datos, "estatus") <> "" Then MarcaDeAgua(g, lz.Pdf.Pages(i), "CANCELADO")
                End Using
            Next
            Using ms As New MemoryStream()
                ' The whole document is written to memory and returned as an array. The Using
                ' block still closes the stream after Return.
                lz.Pdf.Save(ms)
                Return ms.ToArray()
            End Using
        Finally
            ' This runs on both success and failure. A failing Dispose is swallowed so the
            ' remaining images and streams are still released.
            For Each r In lz.Recursos
                Try
                    r.Dispose()
                Catch
                End Try
            Next
        End Try
    End Function

    ' ===========================================================================
    ' Hoja, paginado previo y encabezado
    ' ===========================================================================

    Private Sub NuevaHoja(lz As Lienzo)
        ' Every page is Letter size. Landscape only changes the orientation, and AnchoUtil and
        ' Limite read the page's own width and height.
        lz.Pagina = lz.Pdf.AddPage()
        lz.Pagina.Size = PageSize.Letter
        If lz.Horizontal Then lz.Pagina.Orientation = PageOrientation.Landscape
        ' The previous page's context is disposed before a context is opened on the new page.
        If lz.Gfx IsNot Nothing Then lz.Gfx.Dispose()
        lz.Gfx = XGraphics.FromPdfPage(lz.Pagina)
        ' The cursor restarts at the top margin. The page header, if any, then moves it down
        ' before the pending section callback draws.
        lz.Y = lz.Margen
        If lz.Encabezado IsNot Nothing Then Encabezado(lz, lz.Encabezado)
        ' The pending callback, such as a partidas column header, is drawn after the page header
        ' so the table continues directly beneath it.
        If lz.AlAbrirHoja IsNot Nothing Then lz.AlAbrirHoja.Invoke()
    End Sub

    ''' <summary>
    ''' Pagina de forma anticipada si el bloque que viene no cabe. Devuelve True
    ''' si ya se cambió de hoja, para que un bloque repita sus encabezados.
    ''' </summary>
    Private Function Asegurar(lz As Lienzo, alto As Double) As Boolean
        ' For example, with Y = 700, a 60-point block and Limite = 748, 760 exceeds the limit and
        ' a new page is opened. Callers re-read lz.Gfx afterwards because the context has changed.
        If lz.Y + alto > lz.Limite Then
            NuevaHoja(lz)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lays out three regions that start at the same top: the logo at the left, centered company
    ''' and title text in the middle, and a label/value panel at the right behind an accent rule.
    ''' The header's height is the tallest of the three.
    ''' </summary>
    Private Sub Encabezado(lz As Lienzo, s As JsonObject)
        Dim gr = lz.Gfx
        Dim es = lz.Es
        Dim margen = lz.Margen
        Dim ancho = lz.AnchoUtil
        Dim inicio = lz.Y
        ' The default of 58 is only the target logo height. It is replaced by the height actually
        ' drawn, or by 0 when there is no logo.
        Dim altoLogo = JsonLeer.Numero(s, "altoLogo", 58)
        Dim wLogo As Double = 0

        If lz.Logo IsNot Nothing Then
            ' The logo width is capped at 28% of the usable width, and the height follows the
            ' aspect ratio. A 300×100 px logo at 58 gives min(155.68, 174) = 155.68 wide and 51.89
            ' high. The Max(1, …) guards against zero pixel sizes.
            wLogo = Math.Min(ancho * 0.28, altoLogo * lz.Logo.PixelWidth / Math.Max(1, lz.Logo.PixelHeight))
            Dim hL = wLogo * lz.Logo.PixelHeight / Math.Max(1, lz.Logo.PixelWidth)
            gr.DrawImage(lz.Logo, margen, inicio, wLogo, hL)
            altoLogo = hL
        Else
            altoLogo = 0
        End If

        ' Pairs whose value resolves to blank are dropped. If none remain, there is no right panel
        ' and the middle column extends to the right edge.
        Dim pares = ParesDatos(lz, TryCast(s("datos"), JsonArray), Nothing)
        Dim wDatos As Double = 0
        Dim fLab = es.F(es.Tam, True)
        Dim fVal = es.F(es.Tam, False)
        Dim altoDatos As Double = 0
        Dim xDatos As Double = -1
        If pares.Count > 0 Then
            ' Every label shares one column as wide as the widest label, so all values start at
            ' the same x.
            Dim anchoEtiqueta = pares.Max(Function(p) gr.MeasureString(p.Item1, fLab).Width)
            Dim anchoValor = pares.Max(Function(p) gr.MeasureString(p.Item2, fVal).Width)
            ' The panel is as wide as the widest label plus the widest value plus 22 points of
            ' padding, capped at 34% of the usable width. A value that is too wide then wraps.
            wDatos = Math.Min(ancho * 0.34, anchoEtiqueta + anchoValor + 22)
            Dim xDatosTmp = margen + ancho - wDatos
            Dim yTmp = inicio + 2
            For Each p In pares
                gr.DrawString(p.Item1, fLab, New XSolidBrush(es.Acento),
                                          New XRect(xDatosTmp + 10, yTmp, anchoEtiqueta + 4, 14), XStringFormats.TopLeft)
                ' A value can wrap onto several lines. Each line moves the panel's own cursor, and
                ' each pair adds 2 more points.
                For Each linea In Envolver(gr, p.Item2, fVal, wDatos - anchoEtiqueta - 18)
                    gr.DrawString(linea, fVal, New XSolidBrush(es.TextoColor),
                                              New XRect(xDatosTmp + anchoEtiqueta + 16, yTmp, wDatos - anchoEtiqueta - 16, 14), XStringFormats.TopLeft)
                    yTmp += AltoLinea(fVal)
                Next
                yTmp += 2
            Next
            ' The panel height is measured from the header top, so it can be compared with the
            ' logo and text heights.
            altoDatos = yTmp - inicio
            xDatos = xDatosTmp
        End If

        ' The middle column starts 12 points after the logo and ends 12 points before the panel.
        ' Either gap disappears when its neighbour is absent.
        Dim xCentro = margen + If(wLogo > 0, wLogo + 12, 0)
        Dim anchoCentro = ancho - (xCentro - margen) - If(wDatos > 0, wDatos + 12, 0)
        Dim alinear = Alineacion(JsonLeer.Texto(s, "alineacion", "centro"))
        Dim y = inicio

        ' The company line defaults to the "{empresa}" field. When that field is empty, Resolver
        ' returns "" and the line and its underline are skipped.
        Dim empresa = Resolver(lz, JsonLeer.Texto(s, "empresa", "{empresa}"), Nothing)
        If empresa <> "" Then
            Dim fe = es.F(es.Tam + 3, True)
            y = Parrafo(gr, empresa, fe, New XSolidBrush(es.Acento), xCentro, y, anchoCentro, alinear)
            If JsonLeer.BoolDe(s, "subrayarEmpresa", True) Then
                ' The underline matches the company text width, capped at 60% of the middle
                ' column, and is placed left, centered or right to follow the text alignment.
                Dim w = Math.Min(anchoCentro * 0.6, gr.MeasureString(empresa, fe).Width)
                Dim xl = If(alinear = "centro", xCentro + (anchoCentro - w) / 2, If(alinear = "derecha", xCentro + anchoCentro - w, xCentro))
                gr.DrawLine(New XPen(es.Acento, 1), xl, y + 2, xl + w, y + 2)
                y += 7
            End If
        End If
        Dim titulo = Resolver(lz, JsonLeer.Texto(s, "titulo", "{tipo}"), Nothing)
        ' The title defaults to the "{tipo}" field, in bold accent at a default size 7 points
        ' above the body size.
        If titulo <> "" Then y = Parrafo(gr, titulo, es.F(JsonLeer.Numero(s, "tamanoTitulo", es.Tam + 7), True), New XSolidBrush(es.Acento), xCentro, y + 2, anchoCentro, alinear)
        Dim subtitulo = Resolver(lz, JsonLeer.Texto(s, "subtitulo", ""), Nothing)
        If subtitulo <> "" Then y = Parrafo(gr, subtitulo, es.F(es.Tam + 2), New XSolidBrush(es.Gris), xCentro, y + 1, anchoCentro, alinear)
        Dim lineas = TryCast(s("lineas"), JsonArray)
        If lineas IsNot Nothing Then
            For Each l In lineas
                Dim t = Resolver(lz, If(l Is Nothing, "", l.ToString()), Nothing)
                If t <> "" Then y = Parrafo(gr, t, es.F(es.Tam - 0.5), New XSolidBrush(es.Gris), xCentro, y + 1, anchoCentro, alinear)
            Next
        End If

        ' Whichever region is tallest (logo, data panel or middle text) sets how far the cursor
        ' moves.
        Dim alto = Math.Max(Math.Max(altoLogo, altoDatos), y - inicio)
        ' xDatos stays -1 when there are no pairs, so the divider rule is drawn only when a panel
        ' exists.
        If xDatos >= 0 Then
            gr.DrawLine(New XPen(es.Acento, 1.2), xDatos, inicio, xDatos, inicio + alto)
        End If

        ' The content leaves an 8-point gap below the header. The optional full-width rule then
        ' adds 10 points more before the first section.
        lz.Y = inicio + alto + 8
        If JsonLeer.BoolDe(s, "lineaInferior", True) Then
            gr.DrawLine(New XPen(es.Acento, 1.4), margen, lz.Y, margen + ancho, lz.Y)
            lz.Y += 10
        End If
    End Sub

    ' ===========================================================================
    ' Pie de página
    ' ===========================================================================

    Private Sub DibujarPie(lz As Lienzo, g As XGraphics, pagina As PdfPage, n As Integer, total As Integer)
        ' Called once per page after every section has been drawn, with a context opened in append
        ' mode. It uses that page's own size, not the current page's.
        Dim es = lz.Es
        Dim ancho = pagina.Width.Point
        Dim alto = pagina.Height.Point
        Dim margen = lz.Margen
        Dim util = ancho - lz.Margen * 2
        Dim fuente = es.F(Math.Max(6, es.Tam - 1.5))
        ' The separator sits 8 points below the top of the reserved footer band. On a portrait
        ' page with no footer section this is 792 − 28 − 16 + 8 = 756.
        Dim yLinea = alto - lz.Margen - lz.AltoPie + 8
        Dim p = lz.Pie
        ' Corner decorations are optional. Each bottom corner gets one accent band and one soft
        ' band, both slanted by ox points from the bottom edge up to cabY.
        If p IsNot Nothing AndAlso JsonLeer.BoolDe(p, "esquinas", False) Then
            Dim ox = lz.Margen + 12
            Dim cabY = alto - ox
            ' Side 0 draws the left corner, measured from x = 0, and side 1 draws the right
            ' corner, measured back from the page width.
            For Each lado In {0, 1}
                Dim sombreado = New XSolidBrush(es.Acento)
                Dim suave = New XSolidBrush(es.Suave)
                If lado = 0 Then
                    g.DrawPolygon(sombreado, {New XPoint(0, cabY), New XPoint(52, cabY),
                                              New XPoint(52 - ox, alto), New XPoint(0, alto)}, XFillMode.Winding)
                    g.DrawPolygon(suave, {New XPoint(58, cabY), New XPoint(72, cabY),
                                          New XPoint(72 - ox, alto), New XPoint(58 - ox, alto)}, XFillMode.Winding)
                Else
                    g.DrawPolygon(sombreado, {New XPoint(ancho, cabY), New XPoint(ancho - 30, cabY),
                                              New XPoint(ancho - 30 - ox, alto), New XPoint(ancho, alto)}, XFillMode.Winding)
                    g.DrawPolygon(suave, {New XPoint(ancho - 36, cabY), New XPoint(ancho - 50, cabY),
                                          New XPoint(ancho - 50 - ox, alto), New XPoint(ancho - 36 - ox, alto)}, XFillMode.Winding)
                End If
            Next
        End If
        ' With no footer section the grey separator is always drawn. With one, "linea" can turn it
        ' off.
        If p Is Nothing OrElse JsonLeer.BoolDe(p, "linea", True) Then
            g.DrawLine(New XPen(XColor.FromArgb(200, 200, 200), 0.6), margen + util * 0.05, yLinea, margen + util * 0.95, yLinea)
        End If
        Dim texto = If(p Is Nothing, "", Resolver(lz, JsonLeer.Texto(p, "texto", ""), Nothing))
        ' On CFDI documents the fixed notice is put first, joined to any footer text by "  ·  ",
        ' unless the text already contains it.
        If lz.Datos.EsCfdi AndAlso Not texto.Contains("Este documento es una representación impresa de un CFDI.") Then
            texto = "Este documento es una representación impresa de un CFDI." &
                    If(texto <> "", "  ·  " & texto, "")
        End If
        ' Page numbering is on by default and is only removed when a footer section sets
        ' "paginacion" to false.
        Dim paginacion = If(p Is Nothing OrElse JsonLeer.BoolDe(p, "paginacion", True),
                            "Hoja " & CStr(n) & " de " & CStr(total), "")
        ' The page-number width is reserved on both sides so the centered text stays centered and
        ' clear of the right-aligned count. A 40-point count reserves 48 points each side, leaving
        ' the text util − 96 wide.
        Dim anchoPag = If(paginacion = "", 0, g.MeasureString(paginacion, fuente).Width + 8)
        If texto <> "" Then Parrafo(g, texto, fuente, New XSolidBrush(es.Gris), margen + anchoPag, yLinea + 4, util - anchoPag * 2, "centro")
        If paginacion <> "" Then
            g.DrawString(paginacion, fuente, New XSolidBrush(es.Gris),
                         New XRect(margen, yLinea + 4, util, 12), XStringFormats.TopRight)
        End If
    End Sub

    ''' <summary>
    ''' Dibuja una marca de agua diagonal en rojo translúcido. Se usa para
    ''' distinguir los documentos cancelados.
    ''' </summary>
    Private Sub MarcaDeAgua(g As XGraphics, pagina As PdfPage, texto As String)
        Dim ancho = pagina.Width.Point
        Dim alto = pagina.Height.Point
        ' The graphics state is saved and restored so the translation and rotation affect only
        ' this text.
        Dim estado = g.Save()
        ' The origin moves to the page center before rotating 35 degrees counter-clockwise. The
        ' text box is then centered on that origin, so the text runs diagonally through the middle
        ' of the page.
        g.TranslateTransform(ancho / 2, alto / 2)
        g.RotateTransform(-35)
        g.DrawString(texto,
                     New XFont("Arial", 72, XFontStyleEx.Bold),
                     New XSolidBrush(XColor.FromArgb(70, 200, 30, 30)),
                     New XRect(-ancho / 2, -50, ancho, 100), XStringFormats.Center)
        g.Restore(estado)
    End Sub

    ' ===========================================================================
    ' Bloques de documento
    ' ===========================================================================

    Private Sub Contraparte(lz As Lienzo, s As JsonObject)
        ' Draws the counterpart box: an accent title bar with the resolved lines below it (the
        ' first line in the larger bold name font), plus a soft-filled label/value panel to its
        ' right when pairs exist.
        Dim gr = lz.Gfx
        Dim es = lz.Es
        Dim titulo = Resolver(lz, JsonLeer.Texto(s, "titulo", "{contraparte_etiqueta}"), Nothing)
        Dim lineas As New List(Of String)
        Dim arr = TryCast(s("lineas"), JsonArray)
        If arr IsNot Nothing Then
            For Each l In arr
                Dim t = Resolver(lz, If(l Is Nothing, "", l.ToString()), Nothing)
                If t <> "" Then lineas.Add(t)
            Next
        End If
        Dim pares = ParesDatos(lz, TryCast(s("datos"), JsonArray), Nothing)
        ' With no non-empty line and no pair, the block is skipped and the cursor does not move.
        If lineas.Count = 0 AndAlso pares.Count = 0 Then Return

        Dim margen = lz.Margen
        Dim ancho = lz.AnchoUtil
        ' The line box takes 60% of the usable width when a data panel is present, and the full
        ' width otherwise.
        Dim anchoCaja = If(pares.Count > 0, ancho * 0.6, ancho)
        Dim fEtiq = es.F(es.Tam - 0.5, True)
        Dim fLin = es.F(es.Tam)
        Dim fNombre = es.F(es.Tam + 1, True)

        ' The 18 points cover the title bar and its gap. Each line then adds its wrapped height
        ' plus 1, using the name font for the first line only, exactly as the drawing loop below
        ' does.
        Dim altoCaja As Double = 18
        Dim primera As Boolean = True
        For Each l In lineas
            Dim f = If(primera, fNombre, fLin)
            altoCaja += Envolver(gr, l, f, anchoCaja - 16).Count * AltoLinea(f) + 1
            primera = False
        Next

        Dim fDatoEtiqueta = es.F(es.Tam, True)
        Dim anchoEtiqueta = If(pares.Count = 0, 0, pares.Max(Function(p) gr.MeasureString(p.Item1, fDatoEtiqueta).Width))
        ' Each pair takes one line of height plus 2, below the same 18-point top. Pair values are
        ' not wrapped here, so a long value is clipped to its rectangle.
        Dim altoDatos = 18 + pares.Count * (AltoLinea(fLin) + 2)
        Dim altoBloque = Math.Max(altoCaja, altoDatos) + 6

        ' The block is measured on the old context, then Gfx is re-read in case Asegurar opened a
        ' new page.
        Asegurar(lz, altoBloque + 8)
        gr = lz.Gfx
        Dim y = lz.Y
        gr.DrawRectangle(New XPen(es.Suave, 1), margen, y, ancho, altoBloque)
        gr.DrawRectangle(New XSolidBrush(es.Acento), margen, y, anchoCaja, 14)
        If titulo <> "" Then
            gr.DrawString(titulo.ToUpperInvariant(), fEtiq, XBrushes.White,
                          New XRect(margen + 8, y + 2, anchoCaja - 16, 12), XStringFormats.TopLeft)
        End If
        Dim yTexto = y + 18
        primera = True
        For Each l In lineas
            yTexto = Parrafo(gr, l, If(primera, fNombre, fLin), New XSolidBrush(es.TextoColor),
                             margen + 8, yTexto, anchoCaja - 16, "izquierda") + 1
            primera = False
        Next
        If pares.Count > 0 Then
            ' The data panel fills the space from the end of the line box to the right margin.
            Dim xDatos = margen + anchoCaja
            gr.DrawRectangle(New XSolidBrush(es.Suave), xDatos, y, ancho - anchoCaja, altoBloque)
            Dim yDatos = y + 8
            For Each par In pares
                gr.DrawString(par.Item1, fDatoEtiqueta, New XSolidBrush(es.Acento),
                              New XRect(xDatos + 10, yDatos, anchoEtiqueta + 4, 14), XStringFormats.TopLeft)
                gr.DrawString(par.Item2, fLin, New XSolidBrush(es.TextoColor),
                              New XRect(xDatos + anchoEtiqueta + 18, yDatos, ancho - anchoCaja - anchoEtiqueta - 24, 14), XStringFormats.TopLeft)
                yDatos += AltoLinea(fLin) + 2
            Next
        End If
        ' The next block starts 10 points below the frame.
        lz.Y = y + altoBloque + 10
    End Sub

    ''' <summary>
    ''' Columnas activas de un bloque de partidas, en el orden declarado, filtradas
    ''' por ancho positivo. Es la única fuente de verdad de las columnas: el
    ''' encabezado y el cuerpo las recorren igual, así que el orden se conserva
    ''' tal cual lo declaró el formato. Las columnas sin ancho se omiten.
    ''' </summary>
    Private Function Columnas(s As JsonObject) As List(Of JsonObject)
        Dim arr = TryCast(s("columnas"), JsonArray)
        ' Without a "columnas" array, the list is empty and Partidas draws nothing.
        If arr Is Nothing Then Return New List(Of JsonObject)()
        Return arr.OfType(Of JsonObject)().
            Where(Function(c) JsonLeer.BoolDe(c, "activo", True) AndAlso JsonLeer.Numero(c, "ancho", 0) > 0).
            ToList()
    End Function

    ''' <summary>
    ''' Lista del documento con la que se arma un bloque. Si el bloque no la
    ''' declara (formatos guardados antes de existir listas por bloque), usa
    ''' "partidas", así los formatos viejos siguen funcionando igual.
    ''' </summary>
    Private Function ListaDe(s As JsonObject) As String
        Dim lista = JsonLeer.Texto(s, "lista", "").Trim()
        Return If(lista <> "", lista, "partidas")
    End Function

    ''' <summary>
    ''' Draws a table from one of the document's lists. Each row is built in a first pass that
    ''' measures every cell; the row and its optional subrow are then kept together on one page and
    ''' drawn in a second pass.
    ''' </summary>
    Private Sub Partidas(lz As Lienzo, s As JsonObject)
        Dim es = lz.Es
        Dim cols = Columnas(s)
        If cols.Count = 0 Then Return

        ' La lista de la que se arma el bloque. Sin renglones y con "omitirVacia"
        ' el bloque no se dibuja.
        Dim lista = ListaDe(s)
        Dim renglones As List(Of Dictionary(Of String, String)) = Nothing
        ' A list name that is missing from the data source is treated as an empty list.
        lz.Datos.Listas.TryGetValue(lista, renglones)
        If renglones Is Nothing Then renglones = New List(Of Dictionary(Of String, String))()
        If renglones.Count = 0 AndAlso JsonLeer.BoolDe(s, "omitirVacia", False) Then Return

        ' El ancho relativo de cada columna se vuelve absoluto dentro del área útil
        ' y el propio acumulado conserva el orden guardado.
        Dim total = cols.Sum(Function(c) JsonLeer.Numero(c, "ancho", 0))
        ' Widths are shares of the usable width. On a portrait page with a 28-point margin (556
        ' usable), widths 1 and 3 become 139 and 417 points.
        Dim anchos = cols.Select(Function(c) lz.AnchoUtil * JsonLeer.Numero(c, "ancho", 0) / total).ToArray()
        Dim tam = JsonLeer.Numero(s, "tamano", es.Tam)
        Dim altoImagen = JsonLeer.Numero(s, "altoImagen", 70)
        Dim alternas = JsonLeer.BoolDe(s, "filasAlternas", True)
        Dim bordes = JsonLeer.BoolDe(s, "bordes", True)
        ' The value under "rdorvevan" is clamped to 2–20 (default 10) and is added to each row's
        ' height as vertical padding.
        Dim relleno = Math.Max(2, Math.Min(20, JsonLeer.Numero(s, "rdorvevan", 10)))
        Dim margenCelda = Math.Max(1, Math.Min(10, JsonLeer.Numero(s, "margenCelda", 5)))
        ' A "suave" header uses the soft fill with text-colored titles aligned like their columns.
        ' Any other value gives an accent fill with white, centered titles and thin dividers.
        Dim cabSuave = JsonLeer.Texto(s, "cabecera", "acento").ToLowerInvariant() = "suave"

        ' Subrenglón opcional: una línea chica debajo de cada partida con el texto
        ' resuelto contra el renglón; si queda vacío, el renglón no lo lleva.
        Dim txtSub = JsonLeer.Texto(s, "subrenglon", "")
        Dim fSub = es.F(JsonLeer.Numero(s, "tamanoSubrenglon", Math.Max(5, tam - 0.5)))
        ' "subrenglonDesde" is a percentage of the usable width, clamped to 0–90. 25% of 556
        ' starts the subrow text 139 points in.
        Dim xSubMax = lz.AnchoUtil * Math.Max(0, Math.Min(90, JsonLeer.Numero(s, "subrenglonDesde", 0))) / 100

        Dim titulo = Resolver(lz, JsonLeer.Texto(s, "titulo", ""), Nothing)
        Dim fTit = es.F(tam + 0.5, True)
        ' The header row is the bold title font's line height plus 9 points, or plus 5 for the
        ' soft style.
        Dim altoRen = AltoLinea(fTit) + If(cabSuave, 5, 9)
        Dim sombreado = Mezclar(es.Suave, XColors.White, 0.55)
        Dim pluma = New XPen(XColor.FromArgb(222, 226, 232), 0.6)
        ' The lambda reads lz.Gfx and lz.Y when it is called, so when NuevaHoja invokes it after a
        ' page break it draws on the new page below the page header.
        Dim dibujarCabecera As Action = Sub()
                                            Dim g = lz.Gfx
                                            Dim x = lz.Margen
                                            g.DrawRectangle(New XSolidBrush(If(cabSuave, es.Suave, es.Acento)),
                                                            lz.Margen, lz.Y, lz.AnchoUtil, altoRen)
                                            For c = 0 To cols.Count - 1
                                                Dim et = Resolver(lz, JsonLeer.Texto(cols(c), "titulo", ""), Nothing)
                                                Dim tipo = JsonLeer.Texto(cols(c), "tipo", "campo")
                                                Dim al = Alineacion(JsonLeer.Texto(cols(c), "alineacion", If(tipo = "consecutivo" OrElse tipo = "imagen", "centro", "izquierda")))
                                                Dim fmt = If(cabSuave,
                                                             If(al = "derecha", XStringFormats.TopRight,
                                                                If(al = "centro", XStringFormats.TopCenter, XStringFormats.TopLeft)),
                                                             XStringFormats.TopCenter)
                                                g.DrawString(et, fTit, If(cabSuave, CType(New XSolidBrush(es.TextoColor), XBrush), XBrushes.White),
                                                             New XRect(x + margenCelda, lz.Y + If(cabSuave, 2.5, 4.5), anchos(c) - margenCelda * 2, altoRen), fmt)
                                                If c > 0 AndAlso Not cabSuave Then
                                                    g.DrawLine(New XPen(Mezclar(es.Acento, XColors.White, 0.35), 0.6), x, lz.Y + 3, x, lz.Y + altoRen - 3)
                                                End If
                                                x += anchos(c)
                                            Next
                                            lz.Y += altoRen
                                        End Sub
        ' The title, the header row and 30 more points are reserved together so a header never
        ' sits alone at the bottom of a page.
        Asegurar(lz, altoRen + 30 + If(titulo <> "", AltoLinea(es.F(es.Tam, True)) + 2, 0))
        If titulo <> "" Then
            lz.Gfx.DrawString(titulo, es.F(es.Tam, True), New XSolidBrush(es.TextoColor),
                              New XRect(lz.Margen, lz.Y, lz.AnchoUtil, AltoLinea(es.F(es.Tam, True))), XStringFormats.TopLeft)
            lz.Y += AltoLinea(es.F(es.Tam, True)) + 2
        End If
        dibujarCabecera()
        ' This is registered only after the first header has been drawn, so the header is repeated
        ' only on page breaks inside this table.
        lz.AlAbrirHoja = dibujarCabecera

        For i = 0 To renglones.Count - 1
            Dim fila = renglones(i)
            ' Artículo vinculado a la partida: el origen llena las listas de artículos
            ' en ese mismo orden, así el i-ésimo renglón usa al i-ésimo artículo.
            Dim artId = If(lista = "partidas" AndAlso i < lz.Datos.ArticulosDePartidas.Count, lz.Datos.ArticulosDePartidas(i), 0)
            ' Primera pasada: construye cada celda y calcula la altura del renglón.
            ' Las fotos ya vienen reducidas desde su carga y aquí sólo se escalan
            ' al alto de la celda.
            Dim celdas As New List(Of Object)
            ' Every row is at least one body line high plus the padding minus 2. Taller cells
            ' raise it.
            Dim altoFila = AltoLinea(es.F(tam)) + relleno - 2
            For c = 0 To cols.Count - 1
                Dim col = cols(c)
                Dim tipo = JsonLeer.Texto(col, "tipo", "campo")
                Dim anchoCelda = anchos(c) - margenCelda * 2
                If tipo = "imagen" Then
                    Dim img As XImage = Nothing
                    ' A missing photo still adds a Nothing entry, so the cell list keeps one entry
                    ' per column and the second pass can index it by column.
                    lz.Fotos.TryGetValue(artId, img)
                    celdas.Add(img)
                    If img Is Nothing Then Continue For
                    altoFila = Math.Max(altoFila, altoImagen + relleno)
                ElseIf tipo = "texto" Then
                    ' Bloque de texto con etiqueta y detalle debajo, ambos en su
                    ' propio estilo y con sus marcas {campo} resueltas contra la fila.
                    Dim f1 = FuenteCelda(lz, col, tam, True)
                    Dim f2 = es.F(JsonLeer.Numero(col, "tamanoDetalle", tam))
                    Dim etiquetas = Envolver(lz.Gfx, Resolver(lz, JsonLeer.Texto(col, "campo", "{descripcion}"), fila), f1, anchoCelda)
                    Dim detalles = Envolver(lz.Gfx, Resolver(lz, JsonLeer.Texto(col, "detalle", ""), fila), f2, anchoCelda)
                    ' Envolver returns one empty line for empty text. Clearing it removes the
                    ' 3-point gap and the detail height from the row.
                    If detalles.Count = 1 AndAlso detalles(0) = "" Then detalles.Clear()
                    celdas.Add(Tuple.Create(etiquetas, detalles, f1, f2))
                    altoFila = Math.Max(altoFila, etiquetas.Count * AltoLinea(f1) + If(detalles.Count > 0, 3 + detalles.Count * AltoLinea(f2), 0) + relleno)
                Else
                    ' A "consecutivo" column shows the 1-based row number. Any other non-image,
                    ' non-text column resolves its template against the row, falling back to
                    ' document fields.
                    Dim texto = If(tipo = "consecutivo", (i + 1).ToString(), Resolver(lz, JsonLeer.Texto(col, "campo", ""), fila))
                    Dim f = FuenteCelda(lz, col, tam, tipo = "consecutivo")
                    ' A "resaltado" cell wraps 6 pt narrower and uses a fixed 18 pt padding
                    ' instead of the style's padding.
                    Dim lineas = Envolver(lz.Gfx, texto, f, anchoCelda - If(EstiloDe(col) = "resaltado", 6, 0))
                    celdas.Add(Tuple.Create(lineas, f))
                    ' Each cell's height is its wrapped lines times the line height plus padding.
                    ' The row takes the largest cell's height.
                    altoFila = Math.Max(altoFila, lineas.Count * AltoLinea(f) + If(EstiloDe(col) = "resaltado", 18, relleno))
                End If
            Next

            ' Subrenglón de esta partida: se arma y se calcula su altura antes de
            ' paginar, para que el renglón y su subrenglón viajen juntos.
            Dim lSub As New List(Of String)
            If txtSub <> "" Then
                ' Only leading and trailing line breaks are trimmed. A template that resolves to
                ' blank yields no subrow, and its height stays 0.
                Dim textoSub = Resolver(lz, txtSub, fila).Trim(New Char() {Chr(10), Chr(13)})
                If textoSub.Trim() <> "" Then
                    lSub = Envolver(lz.Gfx, textoSub, fSub, lz.AnchoUtil - xSubMax - margenCelda * 2)
                End If
            End If
            Dim altoSub = If(lSub.Count > 0, lSub.Count * AltoLinea(fSub) + 2, 0)

            ' The row and its subrow are reserved as one unit. If they do not fit, the new page
            ' gets the page header and the column header before this row.
            Asegurar(lz, altoFila + altoSub)
            Dim gr = lz.Gfx
            Dim yFila = lz.Y
            ' Rows with odd indexes (the 2nd, 4th and so on) are shaded across both the row and
            ' its subrow.
            If alternas AndAlso i Mod 2 = 1 Then
                gr.DrawRectangle(New XSolidBrush(sombreado), lz.Margen, yFila, lz.AnchoUtil, altoFila + altoSub)
            End If
            ' Segunda pasada: dibuja cada celda ya armada a la altura común.
            Dim x2 = lz.Margen
            For c = 0 To cols.Count - 1
                Dim col = cols(c)
                Dim tipo = JsonLeer.Texto(col, "tipo", "campo")
                Dim al = Alineacion(JsonLeer.Texto(col, "alineacion", If(tipo = "consecutivo" OrElse tipo = "imagen", "centro", "izquierda")))
                Dim estiloCol = EstiloDe(col)
                ' Accent ink applies to "acento" and "resaltado" cells and to the row number.
                ' Everything else uses the text color.
                Dim brocha As New XSolidBrush(If(estiloCol = "acento" OrElse estiloCol = "resaltado" OrElse tipo = "consecutivo", es.Acento, es.TextoColor))
                If tipo = "imagen" Then
                    Dim img = TryCast(celdas(c), XImage)
                    If img IsNot Nothing Then
                        Dim anchoCelda = anchos(c) - margenCelda * 2
                        Dim altoCelda = altoImagen
                        ' The photo is scaled to fit both the cell width and altoImagen, then
                        ' centered in the row. A 600×400 px image in an 80-point cell with a
                        ' 70-point height gets scale min(0.133, 0.175), and is drawn 80 × 53.3.
                        Dim esc = Math.Min(anchoCelda / Math.Max(1, img.PixelWidth), altoCelda / Math.Max(1, img.PixelHeight))
                        Dim wI = img.PixelWidth * esc
                        Dim hI = img.PixelHeight * esc
                        gr.DrawImage(img, x2 + (anchos(c) - wI) / 2, yFila + (altoFila - hI) / 2, wI, hI)
                    End If
                ElseIf tipo = "texto" Then
                    ' The cast relies on the first pass having stored this tuple shape at the same
                    ' column index. Both passes branch on the same "tipo", so they stay in step.
                    Dim bloque = CType(celdas(c), Tuple(Of List(Of String), List(Of String), XFont, XFont))
                    Dim altoBloque = bloque.Item1.Count * AltoLinea(bloque.Item3) + If(bloque.Item2.Count > 0, 3 + bloque.Item2.Count * AltoLinea(bloque.Item4), 0)
                    ' The label-and-detail block is centered vertically within the common row
                    ' height.
                    Dim yLin = yFila + (altoFila - altoBloque) / 2
                    For Each lin In bloque.Item1
                        DibujarLinea(gr, lin, bloque.Item3, brocha, x2 + margenCelda, yLin, anchos(c) - margenCelda * 2, al)
                        yLin += AltoLinea(bloque.Item3)
                    Next
                    If bloque.Item2.Count > 0 Then yLin += 3
                    For Each lin In bloque.Item2
                        DibujarLinea(gr, lin, bloque.Item4, New XSolidBrush(es.Gris), x2 + margenCelda, yLin, anchos(c) - margenCelda * 2, al)
                        yLin += AltoLinea(bloque.Item4)
                    Next
                Else
                    Dim bloque = CType(celdas(c), Tuple(Of List(Of String), XFont))
                    Dim altoTexto = bloque.Item1.Count * AltoLinea(bloque.Item2)
                    If estiloCol = "resaltado" Then
                        ' A "resaltado" cell gets a soft-filled box inset 3 points on every side,
                        ' and its text is indented 3 points to sit inside it.
                        gr.DrawRectangle(New XSolidBrush(es.Suave), x2 + 3, yFila + 3, anchos(c) - 6, altoFila - 6)
                    End If
                    Dim yLin = yFila + (altoFila - altoTexto) / 2
                    For Each ln In bloque.Item1
                        DibujarLinea(gr, ln, bloque.Item2, brocha, x2 + margenCelda + If(estiloCol = "resaltado", 3, 0), yLin,
                                     anchos(c) - margenCelda * 2 - If(estiloCol = "resaltado", 6, 0), al)
                        yLin += AltoLinea(bloque.Item2)
                    Next
                End If
                ' Vertical separators are drawn at the left edge of every column except the first,
                ' across the row height but not the subrow.
                If bordes AndAlso c > 0 Then
                    gr.DrawLine(pluma, x2, yFila, x2, yFila + altoFila)
                End If
                x2 += anchos(c)
            Next
            ' Dibuja el subrenglón bajo su partida, si el bloque lo trae y el
            ' documento aporta un texto para este renglón.
            If lSub.Count > 0 Then
                ' The subrow starts 1 point above the bottom of the row area, in grey, from the
                ' subrenglonDesde offset to the right margin.
                Dim ySub = yFila + altoFila - 1
                For Each l In lSub
                    DibujarLinea(gr, l, fSub, New XSolidBrush(es.Gris), lz.Margen + xSubMax + margenCelda, ySub, lz.AnchoUtil - xSubMax - margenCelda * 2, "izquierda")
                    ySub += AltoLinea(fSub)
                Next
            End If
            ' The rule under each row runs below the subrow when there is one.
            If bordes Then gr.DrawLine(pluma, lz.Margen, yFila + altoFila + altoSub, lz.Margen + lz.AnchoUtil, yFila + altoFila + altoSub)
            lz.Y = yFila + altoFila + altoSub
        Next
        ' An empty list that was not skipped by "omitirVacia" shows an italic grey placeholder so
        ' the header does not stand alone.
        If renglones.Count = 0 Then
            lz.Gfx.DrawString("(sin partidas)", lz.Es.F(tam, False, True), New XSolidBrush(lz.Es.Gris),
                              New XRect(lz.Margen, lz.Y + 4, lz.AnchoUtil, 14), XStringFormats.TopCenter)
            lz.Y += 20
        End If
        If bordes Then
            ' The closing line is a 0.4-point-high rectangle outlined with the accent mixed 60%
            ' toward white.
            lz.Gfx.DrawRectangle(New XPen(Mezclar(lz.Es.Acento, XColors.White, 0.6), 0.8), lz.Margen, lz.Y - 0.4, lz.AnchoUtil, 0.4)
        End If
        lz.Y += 10
    End Sub

    ''' <summary>
    ''' Dibuja los datos de la entidad fuera de la tabla de partidas: los campos
    ''' del documento o, si declara "lista", cada renglón de esa lista, como un
    ''' bloque de pares etiqueta-valor. Un bloque sin renglones, o cuyos datos
    ''' estén vacíos, se omite por entero.
    ''' </summary>
    Private Sub DatosEnColumnas(lz As Lienzo, s As JsonObject)
        ' With a list name, the block is skipped entirely when that list is missing or empty, and
        ' each row is drawn as its own block.
        Dim lista = JsonLeer.Texto(s, "lista", "").Trim()
        Dim renglones As New List(Of Dictionary(Of String, String))
        If lista <> "" Then
            Dim lst As List(Of Dictionary(Of String, String)) = Nothing
            If Not lz.Datos.Listas.TryGetValue(lista, lst) OrElse lst Is Nothing OrElse lst.Count = 0 Then Return
            renglones.AddRange(lst)
        Else
            ' Sin lista, los datos se toman de los campos del documento.
            renglones.Add(Nothing)
        End If

        Dim titulo = Resolver(lz, JsonLeer.Texto(s, "titulo", ""), Nothing)
        Dim primero = True
        For Each renglon In renglones
            ' Only the first block that actually draws receives the title. Rows whose block is
            ' skipped as empty do not use it up.
            If BloqueDatos(lz, s, renglon, If(primero, titulo, "")) Then primero = False
        Next
        ' Línea opcional al pie del bloque, sólo si se dibujó algo.
        If Not primero AndAlso JsonLeer.BoolDe(s, "lineaInferior", False) Then
            lz.Gfx.DrawLine(New XPen(XColor.FromArgb(190, 190, 190), 0.75), lz.Margen, lz.Y, lz.Margen + lz.AnchoUtil, lz.Y)
            lz.Y += 5
        End If
    End Sub

    ''' <summary>
    ''' Arma un bloque de datos en columnas en la posición actual ("columnas"
    ''' entre 1 y 3, "lineaSuperior" opcional) sobre la fila dada: <c>Nothing</c>
    ''' usa los campos del documento. Devuelve si dibujó algo, para que la
    ''' llamada sepa si el bloque dejó datos o se omitió por estar vacío.
    ''' </summary>
    Private Function BloqueDatos(lz As Lienzo, s As JsonObject, fila As Dictionary(Of String, String), titulo As String) As Boolean
        Dim es = lz.Es
        ' The column count is clamped to 1–3 with a default of 2.
        Dim numCols = CInt(Math.Max(1, Math.Min(3, JsonLeer.Numero(s, "columnas", 2))))
        Dim tam = JsonLeer.Numero(s, "tamano", es.Tam)
        ' Los pares se resuelven contra la fila primero: un par sin valor se
        ' omite, y sin ningún valor el bloque entero se omite.
        Dim cols(numCols - 1) As List(Of ParDato)
        For i = 0 To numCols - 1 : cols(i) = New List(Of ParDato)() : Next
        Dim hayDatos As Boolean = False
        Dim arr = TryCast(s("datos"), JsonArray)
        If arr IsNot Nothing Then
            For Each o As JsonObject In arr.OfType(Of JsonObject)()
                If Not JsonLeer.BoolDe(o, "activo", True) Then Continue For
                ' "columna" is 1-based and clamped to the available columns. A pair asking for
                ' column 5 in a two-column block lands in the second column (index 1).
                Dim c = CInt(Math.Max(1, Math.Min(numCols, JsonLeer.Numero(o, "columna", 1)))) - 1
                Dim estiloPar = JsonLeer.Texto(o, "estilo", "normal").ToLowerInvariant()
                ' Labels keep their text even when their markers resolve empty, so a fixed label
                ' is not dropped.
                Dim etiq = Resolver(lz, JsonLeer.Texto(o, "etiqueta", ""), fila, True)
                If estiloPar = "titulo" Then
                    ' Heading entries are kept only when their text is non-blank, and they never
                    ' set hayDatos. A block holding only headings is therefore skipped.
                    If etiq.Trim() <> "" Then cols(c).Add(New ParDato With {.Estilo = estiloPar, .Etiqueta = etiq})
                Else
                    Dim valor = Resolver(lz, JsonLeer.Texto(o, "valor", ""), fila)
                    If valor.Trim() <> "" Then
                        cols(c).Add(New ParDato With {.Estilo = estiloPar, .Etiqueta = etiq, .Valor = valor})
                        hayDatos = True
                    End If
                End If
            Next
        End If
        If Not hayDatos Then Return False

        ' The columns share the usable width after 16-point gutters. Two columns on 556 points are
        ' (556 − 16) / 2 = 270 points each.
        Dim anchoCol = (lz.AnchoUtil - 16 * (numCols - 1)) / numCols
        Dim fTit = es.F(tam + 0.5, True)
        Dim altoTitulo = If(titulo <> "", AltoLinea(fTit) + 2, 0)
        Dim lineaSup = JsonLeer.BoolDe(s, "lineaSuperior", False)
        Dim altoCol As Double = 0
        For i = 0 To numCols - 1
            ' The measuring pass draws nothing and uses a 0,0 origin. The block's height is its
            ' tallest column.
            altoCol = Math.Max(altoCol, Columna(lz, cols(i), 0, 0, anchoCol, tam, False))
        Next
        ' The whole block is reserved at once, including the optional top rule and the title, so
        ' it is never split across pages.
        Asegurar(lz, altoCol + altoTitulo + If(lineaSup, 5, 0) + 4)
        If lineaSup Then
            lz.Gfx.DrawLine(New XPen(XColor.FromArgb(190, 190, 190), 0.75), lz.Margen, lz.Y, lz.Margen + lz.AnchoUtil, lz.Y)
            lz.Y += 5
        End If
        If titulo <> "" Then
            lz.Gfx.DrawString(titulo, fTit, New XSolidBrush(es.TextoColor),
                              New XRect(lz.Margen, lz.Y, lz.AnchoUtil, AltoLinea(fTit)), XStringFormats.TopLeft)
            lz.Y += altoTitulo
        End If
        For i = 0 To numCols - 1
            ' Each column starts at margin + i × (width + 16), all from the same Y. The cursor
            ' then moves down by the tallest column plus 4.
            Columna(lz, cols(i), lz.Margen + i * (anchoCol + 16), lz.Y, anchoCol, tam, True)
        Next
        lz.Y += altoCol + 4
        Return True
    End Function

    ''' <summary>
    ''' Pinta o mide una columna de pares etiqueta-valor: el valor sigue a su
    ''' etiqueta y, si no cabe en esa línea, continúa debajo a todo el ancho;
    ''' una etiqueta demasiado ancha va sola en sus propias líneas. Con
    ''' <paramref name="dibujar"/> en falso sólo mide, para dimensionar el bloque
    ''' antes de escribirlo.
    ''' </summary>
    Private Function Columna(lz As Lienzo, pares As List(Of ParDato), x As Double, y0 As Double,
                             ancho As Double, tam As Double, dibujar As Boolean) As Double
        Dim g = lz.Gfx
        Dim es = lz.Es
        ' The label font and the heading font are both bold at the body size. Only the "nombre"
        ' style uses a larger size (2 points more).
        Dim fEtiq = es.F(tam, True)
        Dim fVal = es.F(tam)
        Dim fEntera = es.F(tam, True)
        Dim fTitulo = es.F(tam + 2, True)
        Dim tinta As New XSolidBrush(es.TextoColor)
        Dim yy = y0
        For Each p In pares
            Select Case p.Estilo
                Case "titulo"
                    If dibujar Then g.DrawString(p.Etiqueta, fEntera, New XSolidBrush(es.Acento), New XRect(x, yy, ancho, AltoLinea(fEntera)), XStringFormats.TopLeft)
                    ' A heading line shows only its label text, in accent, and adds one line plus
                    ' 1 point.
                    yy += AltoLinea(fEntera) + 1
                Case "nombre"
                    ' A "nombre" entry shows only its value, wrapped at the full column width in
                    ' the larger bold font.
                    For Each linea In Envolver(g, p.Valor, fTitulo, ancho)
                        If dibujar Then g.DrawString(linea, fTitulo, tinta, New XRect(x, yy, ancho, AltoLinea(fTitulo)), XStringFormats.TopLeft)
                        yy += AltoLinea(fTitulo)
                    Next
                    yy += 1
                Case Else
                    Dim et = If(p.Etiqueta, "").Trim()
                    ' The measured label includes a trailing space, so the value starts one space
                    ' after it.
                    Dim wEt = If(et = "", 0, g.MeasureString(et & " ", fEtiq).Width)
                    ' A label wider than 60% of the column is wrapped on its own lines, and its
                    ' value then starts at the column's left edge on the next line.
                    If wEt > ancho * 0.6 Then
                        For Each l In Envolver(g, et, fEtiq, ancho)
                            If dibujar Then g.DrawString(l, fEtiq, tinta, New XRect(x, yy, ancho, AltoLinea(fEtiq)), XStringFormats.TopLeft)
                            yy += AltoLinea(fEtiq)
                        Next
                        wEt = 0
                        et = ""
                    End If
                    ' The first value line is wrapped in the width left beside the label.
                    Dim lin = Envolver(g, p.Valor, fVal, ancho - wEt)
                    If et <> "" AndAlso dibujar Then
                        g.DrawString(et, fEtiq, tinta, New XRect(x, yy, wEt, AltoLinea(fEtiq)), XStringFormats.TopLeft)
                    End If
                    ' A value that fits on one line, including an empty one, takes one line plus 1
                    ' point.
                    If lin.Count <= 1 Then
                        If dibujar Then g.DrawString(If(lin.Count = 0, "", lin(0)), fVal, tinta, New XRect(x + wEt, yy, ancho - wEt, AltoLinea(fVal)), XStringFormats.TopLeft)
                        yy += AltoLinea(fVal) + 1
                    Else
                        If dibujar Then g.DrawString(lin(0), fVal, tinta, New XRect(x + wEt, yy, ancho - wEt, AltoLinea(fVal)), XStringFormats.TopLeft)
                        yy += AltoLinea(fVal)
                        ' The remaining words are joined and rewrapped at the full column width.
                        ' With a label 60 points wide in a 270-point column, the first line has
                        ' 210 points and the lines after it have 270.
                        For Each l In Envolver(g, String.Join(" ", lin.Skip(1)), fVal, ancho)
                            If dibujar Then g.DrawString(l, fVal, tinta, New XRect(x, yy, ancho, AltoLinea(fVal)), XStringFormats.TopLeft)
                            yy += AltoLinea(fVal)
                        Next
                        yy += 1
                    End If
            End Select
        Next
        ' Returns only the height used, so the measuring pass and the drawing pass can share the
        ' same code.
        Return yy - y0
    End Function

    ''' <summary>
    ''' Sección de sellos digitales del comprobante fiscal: el código QR a la
    ''' izquierda y los tres bloques de texto a la derecha, cada uno con su
    ''' encabezado arriba y su contenido abajo; debajo, los datos de la
    ''' certificación en dos columnas.
    ''' </summary>
    Private Sub Sellos(lz As Lienzo, s As JsonObject)
        ' Without a QR address or an original chain there is nothing to certify, and the section
        ' draws nothing and does not move the cursor.
        Dim qrUrl = Campo(lz.Datos, "qr_url")
        Dim cadena = Campo(lz.Datos, "cadena_original")
        If qrUrl = "" AndAlso cadena = "" Then Return
        Dim es = lz.Es
        ' The text size is clamped to 5–9 points (default 6.3) and the QR side to 72–140 points
        ' (default 86), whether or not a section object was passed.
        Dim tam = Math.Max(5, Math.Min(9, JsonLeer.Numero(s, "tamano", 6.3)))
        Dim ladoQr = Math.Max(72, Math.Min(140, JsonLeer.Numero(s, "ladoQr", 86)))
        Dim fEnc = es.F(tam, True)
        Dim fDato = es.F(tam)
        Dim fEtiq = es.F(es.Tam, True)
        Dim fFecha = es.F(es.Tam)
        Dim x0 = lz.Margen
        Dim ancho = lz.AnchoUtil
        Dim xTextos = x0 + ladoQr + 10
        Dim anchoTexto = ancho - ladoQr - 10
        Dim bloques = {
            Tuple.Create("Cadena original del complemento de certificación digital del SAT", cadena),
            Tuple.Create("Sello digital del CFDI", Campo(lz.Datos, "sello_cfd")),
            Tuple.Create("Sello digital del SAT", Campo(lz.Datos, "sello_sat"))}
        Dim g = lz.Gfx
        ' Each text is wrapped to the width right of the QR before measuring, so the reserved
        ' height matches what is drawn.
        Dim envueltos = bloques.Select(Function(b) GenerarPdfCfdi.EnvolverPorCaracteres(g, b.Item2, fDato, anchoTexto)).ToList()
        Dim altoBloques = envueltos.Sum(Function(l) AltoLinea(fEnc) + l.Count * AltoLinea(fDato) + 2)
        Dim altoFechas = 2 * (AltoLinea(fFecha) + 2)
        ' The section's height is the taller of the QR (plus 4) and the three text blocks, plus
        ' two date lines and 8 points.
        Dim altoSeccion = Math.Max(ladoQr + 4, altoBloques) + altoFechas + 8
        Asegurar(lz, altoSeccion)
        ' Gfx is re-read because Asegurar may have moved to a new page.
        g = lz.Gfx
        g.DrawLine(New XPen(XColor.FromArgb(190, 190, 190), 0.75), x0, lz.Y, x0 + ancho, lz.Y)
        lz.Y += 5
        Dim yQr = lz.Y
        GenerarPdfCfdi.DibujarQr(g, qrUrl, x0, yQr, ladoQr)
        Dim y = yQr
        Dim tinta As New XSolidBrush(es.TextoColor)
        For i = 0 To bloques.Length - 1
            g.DrawString(bloques(i).Item1, fEnc, tinta, New XRect(xTextos, y, anchoTexto, AltoLinea(fEnc)), XStringFormats.TopLeft)
            y += AltoLinea(fEnc)
            For Each linea In envueltos(i)
                g.DrawString(linea, fDato, tinta, New XRect(xTextos, y, anchoTexto, AltoLinea(fDato)), XStringFormats.TopLeft)
                y += AltoLinea(fDato)
            Next
            y += 2
        Next
        ' The certification data starts below whichever is lower: the QR code or the last text
        ' block.
        lz.Y = Math.Max(yQr + ladoQr + 4, y)
        Dim mitad = (ancho - 16) / 2
        Dim izqF = New List(Of ParDato) From {
            New ParDato With {.Estilo = "normal", .Etiqueta = "Fecha y hora de certificación:", .Valor = Campo(lz.Datos, "fecha_certificacion")},
            New ParDato With {.Estilo = "normal", .Etiqueta = "RFC del proveedor de certificación:", .Valor = Campo(lz.Datos, "rfc_pac")}}
        Dim derF = New List(Of ParDato) From {
            New ParDato With {.Estilo = "normal", .Etiqueta = "No. de certificado del SAT:", .Valor = Campo(lz.Datos, "no_certificado_sat")}}
        ' The certification data reuses Columna, with two pairs on the left and one on the right,
        ' each half of the width after a 16-point gutter.
        Dim altoIzq = Columna(lz, izqF, x0, lz.Y, mitad, es.Tam, True)
        Dim altoDer = Columna(lz, derF, x0 + mitad + 16, lz.Y, mitad, es.Tam, True)
        lz.Y += Math.Max(altoIzq, altoDer) + 6
    End Sub

    ''' <summary>
    ''' Draws a right-aligned column of label/value rows, with bold rows highlighted in the soft
    ''' tone, and an optional wrapped text with its own title at the left. The block is skipped when
    ''' both are empty.
    ''' </summary>
    Private Sub Totales(lz As Lienzo, s As JsonObject)
        Dim es = lz.Es
        Dim renglones As New List(Of Tuple(Of String, String, Boolean))
        Dim arr = TryCast(s("renglones"), JsonArray)
        If arr IsNot Nothing Then
            For Each o As JsonObject In arr.OfType(Of JsonObject)()
                Dim lst = JsonLeer.Texto(o, "lista", "")
                Dim negrita = JsonLeer.BoolDe(o, "negrita", False)
                If lst <> "" Then
                    ' Por renglón de una lista del documento: un total por cada uno
                    ' (por ejemplo el pago al momento en un cobro). Sin renglones,
                    ' no se dibuja.
                    Dim renglonesLista As List(Of Dictionary(Of String, String)) = Nothing
                    ' An entry tied to a list adds one row per list row, each resolved against
                    ' that row. A missing list adds nothing.
                    If lz.Datos.Listas.TryGetValue(lst, renglonesLista) Then
                        For Each r In renglonesLista
                            Dim valorL = Resolver(lz, JsonLeer.Texto(o, "valor", ""), r)
                            If valorL <> "" Then renglones.Add(Tuple.Create(Resolver(lz, JsonLeer.Texto(o, "etiqueta", ""), r), valorL, negrita))
                        Next
                    End If
                Else
                    Dim val = Resolver(lz, JsonLeer.Texto(o, "valor", ""), Nothing)
                    ' A row whose value resolves to empty is dropped. This is how a total that
                    ' does not apply disappears.
                    If val <> "" Then renglones.Add(Tuple.Create(Resolver(lz, JsonLeer.Texto(o, "etiqueta", ""), Nothing), val, negrita))
                End If
            Next
        End If
        Dim tituloL = Resolver(lz, JsonLeer.Texto(s, "tituloIzquierda", ""), Nothing)
        Dim izq = Resolver(lz, JsonLeer.Texto(s, "izquierda", ""), Nothing)
        If renglones.Count = 0 AndAlso izq = "" Then Return

        Dim gr = lz.Gfx
        ' The totals column is a percentage of the usable width, clamped to 20–70 with a default
        ' of 38. 38% of 556 is 211.28 points.
        Dim anchoTot = lz.AnchoUtil * Math.Max(20, Math.Min(70, JsonLeer.Numero(s, "ancho", 38))) / 100
        Dim fEtiq = es.F(es.Tam)
        Dim fValor = es.F(es.Tam + 1.5, True)
        ' Each row is its font's line height plus 4, and bold rows use the larger font; 6 more
        ' points are added for the block.
        Dim altoTot = renglones.Sum(Function(r) AltoLinea(If(r.Item3, fValor, fEtiq)) + 4) + 6
        Dim anchoIzq = lz.AnchoUtil - anchoTot - 14
        Dim linIzq = If(izq = "", New List(Of String), Envolver(gr, izq, fEtiq, anchoIzq))
        Dim altoIzq = If(izq = "", 0, linIzq.Count * AltoLinea(fEtiq) + If(tituloL <> "", AltoLinea(fValor), 0) + 4)
        Asegurar(lz, Math.Max(altoTot, altoIzq) + 6)
        gr = lz.Gfx
        Dim y = lz.Y
        If izq <> "" Then
            Dim yi = y + 3
            If tituloL <> "" Then
                gr.DrawString(tituloL, es.F(es.Tam - 0.5, True), New XSolidBrush(es.Acento),
                              New XRect(lz.Margen, yi, anchoIzq, 12), XStringFormats.TopLeft)
                yi += AltoLinea(fValor)
            End If
            For Each l In linIzq
                gr.DrawString(l, fEtiq, New XSolidBrush(es.TextoColor),
                              New XRect(lz.Margen, yi, anchoIzq, 12), XStringFormats.TopLeft)
                yi += AltoLinea(fEtiq)
            Next
        End If
        Dim xTot = lz.Margen + lz.AnchoUtil - anchoTot
        Dim yy = y + 3
        For Each r In renglones
            Dim fv = If(r.Item3, fValor, fEtiq)
            Dim alt = AltoLinea(fv) + 4
            If r.Item3 Then gr.DrawRectangle(New XSolidBrush(es.Suave), xTot, yy - 1, anchoTot, alt)
            ' The label takes the left 55% of the column and the value is right-aligned 6 points
            ' from the edge. Very long labels and values can overlap.
            gr.DrawString(r.Item1, fv, New XSolidBrush(If(r.Item3, es.Acento, es.Gris)),
                          New XRect(xTot + 6, yy + 1, anchoTot * 0.55, alt), XStringFormats.TopLeft)
            gr.DrawString(r.Item2, fv, New XSolidBrush(If(r.Item3, es.Acento, es.TextoColor)),
                          New XRect(xTot, yy + 1, anchoTot - 6, alt), XStringFormats.TopRight)
            yy += alt
        Next
        ' The cursor moves by whichever side is taller, the rows or the left text, plus 10 points.
        lz.Y = y + Math.Max(yy - y, altoIzq) + 10
    End Sub

    Private Sub BandaTotal(lz As Lienzo, s As JsonObject)
        Dim es = lz.Es
        ' The default template combines "total" and "moneda". Only when both are empty does
        ' Resolver return "", and then no band is drawn.
        Dim valor = Resolver(lz, JsonLeer.Texto(s, "valor", "${total} {moneda}"), Nothing)
        If valor = "" Then Return
        Dim etiqueta = Resolver(lz, JsonLeer.Texto(s, "etiqueta", "TOTAL:"), Nothing)
        ' The band is at least 30 points high, with a default of 46.
        Dim alto = Math.Max(30, JsonLeer.Numero(s, "alto", 46))
        Asegurar(lz, alto + 12)
        Dim g = lz.Gfx
        Dim x = lz.Margen
        Dim ancho = lz.AnchoUtil
        Dim y = lz.Y + 4
        Dim rad As Double = 8
        g.DrawRoundedRectangle(New XSolidBrush(es.Acento), x, y, ancho, alto, rad * 2, rad * 2)
        Dim mitad = ancho * 0.42
        ' The label font is 42% of the band height, so it scales with the band.
        Dim fEtiq = es.F(alto * 0.42, True)
        Dim xEtiq = x + 16
        If JsonLeer.BoolDe(s, "icono", True) Then
            ' The optional icon is a rounded outline about 56% of the band height with three
            ' horizontal strokes. The label starts 18 points after it.
            Dim donde = alto * 0.56
            Dim wd = donde * 0.78
            Dim xd = x + 18
            Dim yd = y + (alto - donde) / 2
            Dim b As New XPen(XColors.White, 1.8)
            g.DrawRoundedRectangle(b, xd, yd, wd, donde, 4, 4)
            For k = 1 To 3
                g.DrawLine(b, xd + wd * 0.22, yd + donde * (0.25 + 0.2 * k), xd + wd * 0.78, yd + donde * (0.25 + 0.2 * k))
            Next
            xEtiq = xd + wd + 18
        End If
        g.DrawString(etiqueta, fEtiq, XBrushes.White, New XRect(xEtiq, y, x + mitad - xEtiq, alto), XStringFormats.CenterLeft)
        Dim xCap = x + mitad
        Dim wCap = ancho - mitad - 4
        ' The value sits in a white rounded capsule that fills the band from 42% of its width to 4
        ' points before its right end.
        g.DrawRoundedRectangle(New XPen(es.Acento, 2), XBrushes.White, xCap, y + 4, wCap, alto - 8, rad * 1.6, rad * 1.6)
        Dim tv = alto * 0.5
        Dim fVal = es.F(tv, True)
        ' The value font starts at half the band height and shrinks by 1 point until the text fits
        ' the capsule less 20 points, never below 8. With a 46-point band it starts at 23.
        While tv > 8 AndAlso g.MeasureString(valor, fVal).Width > wCap - 20
            tv -= 1
            fVal = es.F(tv, True)
        End While
        g.DrawString(valor, fVal, New XSolidBrush(es.Acento),
                     New XRect(xCap, y + 4, wCap, alto - 8), XStringFormats.Center)
        lz.Y = y + alto + 12
    End Sub

    Private Sub TextoLibre(lz As Lienzo, s As JsonObject)
        Dim es = lz.Es
        ' Blank text, including text whose markers all resolve empty, skips the block.
        Dim texto = Resolver(lz, JsonLeer.Texto(s, "texto", ""), Nothing)
        If texto.Trim() = "" Then Return
        Dim titulo = Resolver(lz, JsonLeer.Texto(s, "titulo", ""), Nothing)
        Dim tam = JsonLeer.Numero(s, "tamano", es.Tam)
        Dim fuente = es.F(tam, JsonLeer.BoolDe(s, "negrita", False))
        Dim fTit = es.F(es.Tam - 0.5, True)
        Dim recuadro = JsonLeer.BoolDe(s, "recuadro", False)
        Dim inset = If(recuadro, 8, 0)
        Dim align = Alineacion(JsonLeer.Texto(s, "alineacion", "izquierda"))
        Dim tinta = ColorPorNombre(lz, JsonLeer.Texto(s, "color", "texto"))
        Dim lin = Envolver(lz.Gfx, texto, fuente, lz.AnchoUtil - inset * 2)
        Dim altoBloque = lin.Count * AltoLinea(fuente) + If(titulo <> "", AltoLinea(fTit) + 2, 0) + inset * 2
        ' Only tall blocks (over 160 points) that do not fit in the space left are split. A
        ' shorter block that does not fit moves whole to the next page.
        If altoBloque + 6 > lz.Limite - lz.Y AndAlso altoBloque > 160 Then
            ' Un bloque que no cabe en lo que resta de la hoja y pasa de 160 puntos
            ' se parte entre páginas: cada línea que quepa se pinta en la que esté
            ' y el resto salta.
            Asegurar(lz, If(titulo <> "", AltoLinea(fTit) + 2, 0) + AltoLinea(fuente) * 3)
            If titulo <> "" Then
                lz.Gfx.DrawString(titulo.ToUpperInvariant(), fTit, New XSolidBrush(es.Acento),
                                  New XRect(lz.Margen, lz.Y, lz.AnchoUtil, 12), XStringFormats.TopLeft)
                lz.Y += AltoLinea(fTit) + 2
            End If
            ' In this path the text is rewrapped at the full usable width and drawn line by line
            ' with no box or inset, even when "recuadro" is set.
            For Each l In Envolver(lz.Gfx, texto, fuente, lz.AnchoUtil)
                Asegurar(lz, AltoLinea(fuente))
                DibujarLinea(lz.Gfx, l, fuente, New XSolidBrush(tinta), lz.Margen, lz.Y, lz.AnchoUtil, align)
                lz.Y += AltoLinea(fuente)
            Next
            lz.Y += 8
            Return
        End If
        ' The fitting path reserves the whole block so a boxed text is never cut.
        Asegurar(lz, altoBloque + 6)
        Dim g = lz.Gfx
        Dim inicio = lz.Y
        If recuadro Then
            ' The box has a soft outline and is filled with the soft tone mixed halfway toward
            ' white. The text sits 8 points inside it.
            g.DrawRectangle(New XPen(es.Suave, 1), New XSolidBrush(Mezclar(es.Suave, XColors.White, 0.5)), lz.Margen, inicio, lz.AnchoUtil, altoBloque)
        End If
        Dim y = inicio + inset
        If titulo <> "" Then
            g.DrawString(titulo.ToUpperInvariant(), fTit, New XSolidBrush(es.Acento),
                         New XRect(lz.Margen + inset, y, lz.AnchoUtil - inset * 2, 12), XStringFormats.TopLeft)
            y += AltoLinea(fTit) + 2
        End If
        For Each l In lin
            DibujarLinea(g, l, fuente, New XSolidBrush(tinta), lz.Margen + inset, y, lz.AnchoUtil - inset * 2, align)
            y += AltoLinea(fuente)
        Next
        lz.Y = inicio + altoBloque + 8
    End Sub

    Private Sub Rayado(lz As Lienzo, s As JsonObject)
        Dim es = lz.Es
        ' The number of ruled lines is clamped to 1–40 (default 5), and each line's height to
        ' 14–40 points (default 22).
        Dim renglones = CInt(Math.Max(1, Math.Min(40, JsonLeer.Numero(s, "renglones", 5))))
        Dim titulo = Resolver(lz, JsonLeer.Texto(s, "titulo", ""), Nothing, True)
        Dim fTit = es.F(es.Tam - 0.5, True)
        Dim alto = Math.Max(14, Math.Min(40, JsonLeer.Numero(s, "alto", 22)))
        ' Only the title and the first two lines are reserved up front. The rest are checked one
        ' by one, so the ruled area can flow across pages.
        Asegurar(lz, If(titulo <> "", AltoLinea(fTit) + 2, 0) + alto * Math.Min(renglones, 2))
        If titulo <> "" Then
            lz.Gfx.DrawString(titulo.ToUpperInvariant(), fTit, New XSolidBrush(es.Acento),
                              New XRect(lz.Margen, lz.Y, lz.AnchoUtil, 12), XStringFormats.TopLeft)
            lz.Y += AltoLinea(fTit) + 2
        End If
        Dim pluma = New XPen(XColor.FromArgb(170, 170, 170), 0.6)
        For i = 1 To renglones
            Asegurar(lz, alto)
            ' Each rule is drawn 4 points above the bottom of its line's height.
            lz.Gfx.DrawLine(pluma, lz.Margen, lz.Y + alto - 4, lz.Margen + lz.AnchoUtil, lz.Y + alto - 4)
            lz.Y += alto
        Next
        lz.Y += 8
    End Sub

    ''' <summary>
    ''' Convierte el nombre de un color de texto ("texto", "gris", "acento" o
    ''' "rojo") a su color sólido. Otro valor se lee como color hexadecimal y,
    ''' si no lo es, cae a la tinta de texto.
    ''' </summary>
    Private Function ColorPorNombre(lz As Lienzo, nombre As String) As XColor
        Select Case If(nombre, "").ToLowerInvariant()
            Case "acento" : Return lz.Es.Acento
            Case "gris" : Return lz.Es.Gris
            ' The red case is a fixed color, while the other names follow the layout's style.
            Case "rojo" : Return XColor.FromArgb(190, 30, 30)
            Case "texto", "" : Return lz.Es.TextoColor
            Case Else : Return Color(nombre, lz.Es.TextoColor)
        End Select
    End Function

    ''' <summary>
    ''' Una o varias filas de cajas de firma, con un texto opcional encima. Cada
    ''' firma es una línea para firmar y, debajo, los renglones de su texto
    ''' centrados en su columna.
    ''' </summary>
    Private Sub Firmas(lz As Lienzo, s As JsonObject)
        Dim es = lz.Es
        Dim arr = TryCast(s("firmas"), JsonArray)
        ' A missing or empty "firmas" array draws nothing.
        If arr Is Nothing OrElse arr.Count = 0 Then Return

        ' Con "omitirVacia", si ninguna firma resuelve a un texto con dato, la
        ' sección no se dibuja.
        If JsonLeer.BoolDe(s, "omitirVacia", False) AndAlso
            arr.All(Function(nd) Resolver(lz, If(nd Is Nothing, "", nd.ToString()), Nothing).Trim() = "") Then Return

        ' Cada elemento de "firmas" define el texto de una caja.
        Dim cajas = arr.Select(Function(nd) Resolver(lz, If(nd Is Nothing, "", nd.ToString()), Nothing, True)).ToList()
        Dim espacio = JsonLeer.Numero(s, "espacio", 42)
        Dim fPuesto = es.F(es.Tam - 0.5)

        ' The number of boxes per row is clamped between 1 and the number of boxes, and defaults
        ' to all of them in a single row. Five boxes with "porFila" 2 give Ceiling(5 / 2) = 3
        ' rows.
        Dim porFila = CInt(Math.Max(1, Math.Min(cajas.Count, JsonLeer.Numero(s, "porFila", cajas.Count))))
        Dim filas = CInt(Math.Ceiling(cajas.Count / porFila))
        ' Box texts can span several lines separated by line feeds. The box with the most lines
        ' sets the height for every row.
        Dim renglonesMax = cajas.Max(Function(t) t.Split(Chr(10)).Length)
        ' El alto de fila deja el espacio para firmar y los renglones del texto
        ' más largo.
        Dim altoCaja = espacio + renglonesMax * AltoLinea(fPuesto) + 8

        Dim texto = Resolver(lz, JsonLeer.Texto(s, "texto", ""), Nothing)
        Dim fTexto = es.F(es.Tam)
        Dim lineasTexto = If(texto.Trim() = "", New List(Of String), Envolver(lz.Gfx, texto, fTexto, lz.AnchoUtil))
        Dim altoTexto = If(lineasTexto.Count = 0, 0, lineasTexto.Count * AltoLinea(fTexto) + 4)

        ' The text above the boxes and all the rows of boxes are reserved together, so the
        ' signatures are never split across pages.
        Asegurar(lz, altoTexto + altoCaja * filas)
        Dim g = lz.Gfx
        ' El texto previo ocupa el ancho completo por encima de las firmas.
        For Each linea In lineasTexto
            DibujarLinea(g, linea, fTexto, New XSolidBrush(es.TextoColor), lz.Margen, lz.Y, lz.AnchoUtil, "izquierda")
            lz.Y += AltoLinea(fTexto)
        Next
        If altoTexto > 0 Then lz.Y += 4
        Dim anchoColumna = lz.AnchoUtil / porFila
        For f = 0 To filas - 1
            ' Each signature line sits "espacio" points (default 42) below the top of its row,
            ' which leaves room to sign.
            Dim yFirma = lz.Y + espacio
            For c = 0 To porFila - 1
                Dim i = f * porFila + c
                If i >= cajas.Count Then Exit For
                Dim x = lz.Margen + anchoColumna * c
                ' The line is at most 210 points and is centered in its column. In a 278-point
                ' column it starts (278 − 210) / 2 = 34 points in.
                Dim anchoFirma = Math.Min(210, anchoColumna - 24)
                Dim x1 = x + (anchoColumna - anchoFirma) / 2
                g.DrawLine(New XPen(es.TextoColor, 0.7), x1, yFirma, x1 + anchoFirma, yFirma)
                ' Cada renglón del texto se centra en su propia columna.
                Dim yTexto = yFirma + 3
                For Each rglCaja In cajas(i).Split(Chr(10))
                    g.DrawString(rglCaja.Trim(), fPuesto, New XSolidBrush(es.TextoColor), New XRect(x, yTexto, anchoColumna, 12), XStringFormats.TopCenter)
                    yTexto += AltoLinea(fPuesto)
                Next
            Next
            lz.Y += altoCaja
        Next
        lz.Y += 4
    End Sub

    ' ===========================================================================
    ' Valores del documento y helpers de estilo
    ' ===========================================================================

    Private Function Campo(d As OrigenDatosDocumentoPos.OrigenDatosDocumento, clave As String) As String
        Dim v As String = Nothing
        ' A missing key and a null value both give an empty string, so callers compare only with
        ' "".
        If d.Campos.TryGetValue(clave, v) Then Return If(v, "")
        Return ""
    End Function

    ''' <summary>
    ''' Resuelve las marcas <c>{campo}</c> a su valor, tomado de la fila si lo
    ''' trae y si no de los campos del documento. Si la plantilla tiene marcas y
    ''' ninguna trae dato, el resultado es vacío (una etiqueta "Taller:" sin el
    ''' dato se cae), salvo que se pida conservar vacías. Una marca con decimales
    ''' ("{total:.2}") da formato numérico al valor; la alineación y el ancho de
    ''' la marca se aceptan pero no cambian el texto.
    ''' </summary>
    Private Function Resolver(lz As Lienzo,
                              plantilla As String,
                              fila As Dictionary(Of String, String),
                              Optional conservarVacias As Boolean = False) As String
        ' A null or empty template resolves to "" without being checked for markers.
        If String.IsNullOrEmpty(plantilla) Then Return ""
        ' Una marca con dato basta para que la plantilla se conserve. Una
        ' plantilla sin ninguna marca (un texto libre) se conserva íntegra.
        Dim huboMarca As Boolean = False
        Dim conDato As Boolean = False
        ' The replacement lambda sets the two flags as a side effect, and they are checked after
        ' Replace has visited every marker.
        Dim salida = Marca.Replace(plantilla,
            Function(m As Match) As String
                huboMarca = True
                Dim nombre = m.Groups(1).Value
                Dim v As String = Nothing
                ' A value in the row takes priority. If there is no row, or the row lacks that
                ' name, the document field is used.
                If fila Is Nothing OrElse Not fila.TryGetValue(nombre, v) Then v = Campo(lz.Datos, nombre)
                v = If(v, "")
                If v.Trim() <> "" Then conDato = True
                ' Con decimales ("{total:.2}") el número se formatea con esos
                ' decimales; sin ellos, o si no es número, el texto va tal cual.
                If m.Groups(4).Success Then
                    Dim numero As Decimal
                    ' Commas are removed and the rest is parsed with the invariant culture.
                    ' "1,234.5" with ".2" becomes "1,234.50"; text that does not parse as a number
                    ' is kept as it is.
                    If Decimal.TryParse(v.Replace(",", ""), System.Globalization.NumberStyles.Number,
                                        System.Globalization.CultureInfo.InvariantCulture, numero) Then
                        v = numero.ToString("N" & m.Groups(4).Value, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
                Return v
            End Function)
        ' For example, "Taller: {taller}" with an empty field gives "". With conservarVacias the
        ' result is "Taller: ". A template without markers is always kept.
        If huboMarca AndAlso Not conDato AndAlso Not conservarVacias Then Return ""
        ' The two-character sequence backslash-n becomes a real line feed, and CRLF becomes LF,
        ' because Envolver and Firmas split only on LF.
        Return salida.Replace("\n", vbLf).Replace(vbCrLf, vbLf)
    End Function

    ''' <summary>
    ''' Returns label/value pairs, dropping any pair whose value resolves to blank. Labels are
    ''' resolved with empty markers kept, so a fixed label survives.
    ''' </summary>
    Private Function ParesDatos(lz As Lienzo, arr As JsonArray, fila As Dictionary(Of String, String)) As List(Of Tuple(Of String, String))
        Dim r As New List(Of Tuple(Of String, String))
        If arr Is Nothing Then Return r
        For Each o As JsonObject In arr.OfType(Of JsonObject)()
            Dim valor = Resolver(lz, JsonLeer.Texto(o, "valor", ""), fila)
            If valor.Trim() <> "" Then
                r.Add(Tuple.Create(Resolver(lz, JsonLeer.Texto(o, "etiqueta", ""), fila, conservarVacias:=True), valor))
            End If
        Next
        Return r
    End Function

    Private Function AltoLinea(f As XFont) As Double
        ' Line height is 1.22 times the font size. The default 9-point body gives 10.98 points per
        ' line.
        Return f.Size * 1.22
    End Function

    Private Function EstiloDe(c As JsonObject) As String
        Return JsonLeer.Texto(c, "estilo", "normal").ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Fuente de una celda del cuerpo de partidas según su estilo: un tamaño
    ''' relativo al del cuerpo (más grande en "acento" y "resaltado") o el
    ''' declarado en la columna; negrita por el tipo o por el estilo.
    ''' </summary>
    Private Function FuenteCelda(lz As Lienzo, c As JsonObject, tam As Double, negritaPorTipo As Boolean) As XFont
        Dim estiloCelda = EstiloDe(c)
        ' An explicit "tamano" on the column wins. Otherwise "resaltado" adds 4 points and
        ' "acento" adds 1.5, so a 9-point body gives 13 and 10.5.
        Dim tamCelda = JsonLeer.Numero(c, "tamano",
                                       If(estiloCelda = "resaltado", tam + 4, If(estiloCelda = "acento", tam + 1.5, tam)))
        Return lz.Es.F(tamCelda, negritaPorTipo OrElse estiloCelda = "negrita" OrElse
                       estiloCelda = "acento" OrElse estiloCelda = "resaltado")
    End Function

    Private Function Alineacion(a As String) As String
        Select Case If(a, "").ToLowerInvariant()
            Case "centro", "center", "centrado" : Return "centro"
            Case "derecha", "right" : Return "derecha"
            Case Else : Return "izquierda"
        End Select
    End Function

    ''' <summary>
    ''' Wraps by words separated by spaces, keeping the line feeds already in the text as forced
    ''' breaks. Each line-feed-separated piece adds at least one line, so empty text still yields
    ''' one empty line.
    ''' </summary>
    Private Function Envolver(g As XGraphics, texto As String, f As XFont, ancho As Double) As List(Of String)
        Dim lineas As New List(Of String)
        ' Widths under 10 points are raised to 10 so that cutting an oversized word always ends.
        If ancho < 10 Then ancho = 10
        For Each ren In (If(texto, "")).Split(vbLf)
            Dim actual = ""
            For Each palabraCruda In ren.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim palabra = palabraCruda
                ' Una palabra que por sí sola supera el ancho se parte a la
                ' fuerza: en un subrenglón angosto la dirección o el RFC no caben
                ' en ningún renglón aparte, y dejarla entera la empujaría fuera
                ' de su caja.
                While g.MeasureString(palabra, f).Width > ancho AndAlso palabra.Length > 1
                    If actual <> "" Then
                        lineas.Add(actual)
                        actual = ""
                    End If
                    ' The cut is the longest prefix, searched from one character shorter than the
                    ' word, that fits the width, but it is never shorter than one character. The
                    ' rest of the word is checked again on the next turn of the loop.
                    Dim quepa = palabra.Length - 1
                    While quepa > 1 AndAlso g.MeasureString(palabra.Substring(0, quepa), f).Width > ancho
                        quepa -= 1
                    End While
                    lineas.Add(palabra.Substring(0, quepa))
                    palabra = palabra.Substring(quepa)
                End While
                Dim prueba As String = If(actual = "", palabra, actual & " " & palabra)
                ' A word joins the current line only if the joined text still fits. Otherwise the
                ' current line is closed and the word starts a new one.
                If g.MeasureString(prueba, f).Width <= ancho Then
                    actual = prueba
                Else
                    lineas.Add(actual)
                    actual = palabra
                End If
            Next
            lineas.Add(actual)
        Next
        Return lineas
    End Function

    Private Sub DibujarLinea(g As XGraphics, texto As String, f As XFont,
                             b As XBrush, x As Double, y As Double, ancho As Double, al As String)
        Dim fmt = If(al = "centro", XStringFormats.TopCenter, If(al = "derecha", XStringFormats.TopRight, XStringFormats.TopLeft))
        g.DrawString(texto, f, b, New XRect(x, y, ancho, AltoLinea(f)), fmt)
    End Sub

    ''' <summary>
    ''' Returns the Y just below the last line drawn, so callers can place the next text directly
    ''' below it.
    ''' </summary>
    Private Function Parrafo(g As XGraphics, texto As String, f As XFont, b As XBrush,
                             x As Double, y As Double, ancho As Double, al As String) As Double
        For Each linea In Envolver(g, texto, f, ancho)
            DibujarLinea(g, linea, f, b, x, y, ancho, al)
            y += AltoLinea(f)
        Next
        Return y
    End Function

    Private Function Color(hex As String, porDefecto As XColor) As XColor
        Dim t = If(hex, "").Trim()
        ' Only "#RRGGBB" with exactly six hex digits is accepted. "#abc", named colors or a
        ' missing value all return the given default.
        If Not Regex.IsMatch(t, "^#[0-9A-Fa-f]{6}$") Then Return porDefecto
        Return XColor.FromArgb(Convert.ToInt32(t.Substring(1, 2), 16),
                               Convert.ToInt32(t.Substring(3, 2), 16),
                               Convert.ToInt32(t.Substring(5, 2), 16))
    End Function

    ''' <summary>
    ''' Linear blend per channel: k = 0 keeps a and k = 1 gives b. A channel of 100 mixed 0.5 toward
    ''' 255 gives CInt(177.5) = 178.
    ''' </summary>
    Private Function Mezclar(a As XColor, b As XColor, k As Double) As XColor
        Return XColor.FromArgb(CInt(a.R + (b.R - a.R) * k),
                               CInt(a.G + (b.G - a.G) * k),
                               CInt(a.B + (b.B - a.B) * k))
    End Function

    Private Function Imagen(lz As Lienzo, bytes As Byte(), achicar As Boolean) As XImage
        ' Missing or empty bytes give no image rather than an error, and the cells and header
        ' simply leave that space blank.
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Try
            Dim datos = If(achicar, Reducir(bytes, 600), bytes)
            ' The stream is kept with the image in Recursos and released only in Generar's Finally
            ' block, after the PDF has been saved.
            Dim ms As New MemoryStream(datos, 0, datos.Length, False, True)
            Dim img = XImage.FromStream(ms)
            lz.Recursos.Add(img)
            lz.Recursos.Add(ms)
            Return img
        Catch ex As Exception
            Log.Debug(ex, "Una imagen no se pudo leer para el formato impreso")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reduce una foto de artículo antes de meterla al PDF: se escala hasta que
    ''' el lado mayor quede en <paramref name="maximo"/> píxeles y se vuelve a
    ''' JPEG, para no cargar el documento con fotos a resolución completa. Fuera
    ''' de Windows, o si la imagen no carga, regresa los bytes originales.
    ''' </summary>
    Private Function Reducir(bytes As Byte(), maximo As Integer) As Byte()
        If Not Net48Compat.IsWindows() Then Return bytes
        Try
            Using ms As New MemoryStream(bytes), img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                ' Images already within the limit on both sides are returned unchanged, without
                ' re-encoding.
                If img.Width <= maximo AndAlso img.Height <= maximo Then Return bytes
                ' The scale fits the longer side to the maximum. A 1200×800 image with a maximum
                ' of 600 scales by 0.5 to 600×400.
                Dim escala = Math.Min(maximo / img.Width, maximo / img.Height)
                Using reducida As New System.Drawing.Bitmap(Math.Max(1, CInt(img.Width * escala)), Math.Max(1, CInt(img.Height * escala)))
                    Using gf = System.Drawing.Graphics.FromImage(reducida)
                        ' The canvas is cleared to white first, so transparent areas come out
                        ' white in the JPEG.
                        gf.Clear(System.Drawing.Color.White)
                        gf.InterpolationMode = InterpolationMode.HighQualityBicubic
                        gf.DrawImage(img, 0, 0, reducida.Width, reducida.Height)
                    End Using
                    Using out As New MemoryStream()
                        reducida.Save(out, ImageFormat.Jpeg)
                        Return out.ToArray()
                    End Using
                End Using
            End Using
        Catch
            Return bytes
        End Try
    End Function

    ''' <summary>
    ''' Holds the layout's colors, base size and font family, with the defaults shown here when the
    ''' definition has no "estilo". F builds every font used by the blocks.
    ''' </summary>
    Private Class Estilo
        Public Acento As XColor = XColor.FromArgb(52, 73, 94)
        Public Suave As XColor = XColor.FromArgb(234, 238, 243)
        Public TextoColor As XColor = XColor.FromArgb(34, 34, 34)
        Public Gris As XColor = XColor.FromArgb(110, 110, 110)
        Public Tam As Double = 9
        Public Fuente As String = "Arial"
        Public Function F(tam As Double, Optional negrita As Boolean = False, Optional cursiva As Boolean = False) As XFont
            Dim s = If(negrita AndAlso cursiva, XFontStyleEx.BoldItalic, If(negrita, XFontStyleEx.Bold, If(cursiva, XFontStyleEx.Italic, XFontStyleEx.Regular)))
            ' Sizes below 4 points are raised to 4, so negative or tiny computed sizes still
            ' produce a usable font.
            Return New XFont(Fuente, Math.Max(4, tam), s)
        End Function
    End Class

    ''' <summary>
    ''' Shared state for one render: the document, the current page and its context, the Y cursor,
    ''' the layout's header and footer, the loaded images and the objects to dispose. Every block
    ''' reads and advances it in order.
    ''' </summary>
    Private Class Lienzo
        Public Pdf As New PdfDocument()
        Public Pagina As PdfPage
        Public Gfx As XGraphics
        ''' <summary>
        ''' The vertical position for the next block, in points from the top of the current page.
        ''' Blocks set it to just below what they drew.
        ''' </summary>
        Public Y As Double
        Public Margen As Double = 28
        Public Horizontal As Boolean
        Public AltoPie As Double
        Public Es As New Estilo()
        Public Datos As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Public Encabezado As JsonObject
        Public Pie As JsonObject
        Public Logo As XImage
        ' Una foto por artículo de las partidas, cargada una sola vez.
        Public Fotos As New Dictionary(Of Integer, XImage)
        ''' <summary>
        ''' Images and their backing streams collected while loading. They must outlive drawing and
        ''' saving, and are disposed together at the end.
        ''' </summary>
        Public Recursos As New List(Of IDisposable)
        ' Sección en curso: una tabla de partidas la usa para repetir su
        ' encabezado de columnas cuando pase a una página nueva.
        Public AlAbrirHoja As Action

        Public ReadOnly Property AnchoPag As Double
            Get
                Return Pagina.Width.Point
            End Get
        End Property

        Public ReadOnly Property AltoPag As Double
            Get
                Return Pagina.Height.Point
            End Get
        End Property

        ''' <summary>
        ''' The usable width between the side margins. On a portrait Letter page with the default
        ''' 28-point margin this is 612 − 56 = 556 points.
        ''' </summary>
        Public ReadOnly Property AnchoUtil As Double
            Get
                Return AnchoPag - Margen * 2
            End Get
        End Property

        ''' <summary>
        ''' The lowest Y a block may reach before Asegurar opens a new page. With a default margin
        ''' and no footer section it is 792 − 28 − 16 = 748.
        ''' </summary>
        Public ReadOnly Property Limite As Double
            Get
                Return AltoPag - Margen - AltoPie
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One entry for Columna. Estilo chooses among the heading, name and label/value layouts, and
    ''' Valor is unused for headings.
    ''' </summary>
    Private Class ParDato
        Public Estilo As String
        Public Etiqueta As String
        Public Valor As String
    End Class

End Module
