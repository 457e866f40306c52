' Builds the printed PDF of a stamped CFDI 4.0 XML and returns it as a byte array. Generar parses
' the XML and reads the company logo and SAT catalog descriptions through the open PostgreSQL
' connection. It then draws the sections from top to bottom on a Lienzo, whose Y cursor most
' helpers take in and hand back advanced. The Lienzo only changes page in Asegurar, which keeps
' every block above a reserved bottom band, so code that may break pages must fetch the current
' XGraphics again. Once the body is finished, a second pass reopens every page to write the legend
' and the "Hoja n de N" footer, and then saves the document to memory.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Npgsql
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports QRCoder

''' <summary>
''' Genera la representación impresa (PDF) de un CFDI 4.0 (factura electrónica) a partir del
''' archivo XML timbrado.
'''
''' Estructura del documento:
'''   1. Encabezado: tipo de comprobante, serie y folio; logo del emisor si la empresa lo tiene.
'''   2. Emisor y receptor: nombre, RFC, régimen fiscal y demás datos fiscales.
'''   3. Folio fiscal (UUID), fecha y hora de emisión, número de certificado del emisor,
'''      tipo de comprobante, exportación, moneda, tipo de cambio, forma y método de pago.
'''   4. Cuerpo del documento: conceptos o complemento de pago según el tipo de comprobante.
'''   5. Resumen de Carta Porte, si el comprobante lo trae.
'''   6. Código bidimensional QR con la URL de verificación del SAT.
'''   7. Cadena original del complemento de certificación digital del SAT y sellos digitales
'''      del CFDI y del SAT; fecha y hora de certificación; RFC del proveedor de certificación;
'''      número de certificado del SAT.
''' </summary>
Public Module GenerarPdfCfdi

    ''' <summary>
    ''' Distance in points used for the left, right and top margins. The footer baseline is also
    ''' placed this far above the bottom edge.
    ''' </summary>
    Private Const Margen As Double = 28.0
    ''' <summary>
    ''' Space reserved with Asegurar before the QR and certification block, so that block starts on
    ''' a page with at least this much room left.
    ''' </summary>
    Private Const AltoPie As Double = 150.0

    ''' <summary>
    ''' Namespaces used to look up CFDI, stamp and payment nodes. Carta Porte nodes are matched by
    ''' local name instead, so no namespace is kept for them.
    ''' </summary>
    Friend ReadOnly nsCfdi As XNamespace = "http://www.sat.gob.mx/cfd/4"
    Friend ReadOnly nsTfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"
    Friend ReadOnly nsPago20 As XNamespace = "http://www.sat.gob.mx/Pagos20"

    ' Estado de la página en curso; el cursor Y avanza contra el lugar libre de la hoja.
    Private Class Lienzo
        Public Pdf As PdfDocument
        Public Pagina As PdfPage
        Public Gfx As XGraphics
        ''' <summary>
        ''' Top of the next free band, in points from the top of the page. Each drawing step adds
        ''' the height it used, and Asegurar compares it against the bottom limit.
        ''' </summary>
        Public Y As Double
        ''' <summary>
        ''' NuevaHoja draws this only when it is non-empty. Generar sets it after opening the first
        ''' page, so it appears on continuation pages only.
        ''' </summary>
        Public Encabezado As String

        Public ReadOnly Property AnchoPag As Double
            Get
                ' Page sizes are read through XUnit.Point, so every layout number in this module
                ' is in points.
                Return Pagina.Width.Point
            End Get
        End Property

        Public ReadOnly Property AltoPag As Double
            Get
                Return Pagina.Height.Point
            End Get
        End Property

        Public ReadOnly Property AnchoUtil As Double
            Get
                ' For a Letter page this is 612 − 2 × 28 = 556 points, the width shared by the
                ' full-width rows and tables.
                Return AnchoPag - Margen * 2
            End Get
        End Property

        ' Abre una hoja nueva (carta) con el margen estándar y, si hay encabezado para
        ' las hojas de continuación, lo dibuja en una línea discreta arriba del cuerpo.
        Public Sub NuevaHoja()
            ' Each new page is created with Letter size, 612 × 792 points, so the page-break
            ' threshold below resolves to a fixed value.
            Pagina = Pdf.AddPage()
            Pagina.Size = PdfSharp.PageSize.Letter
            ' The previous page's XGraphics is released before a new one is opened on the new
            ' page. On the first call Gfx is still Nothing, which the null-conditional skips.
            Gfx?.Dispose()
            Gfx = XGraphics.FromPdfPage(Pagina)
            Y = Margen

            If Not String.IsNullOrEmpty(Encabezado) Then
                Gfx.DrawString(Encabezado, New XFont("Arial", 7.5, XFontStyleEx.Bold), XBrushes.Gray,
                               New XPoint(Margen, Y + 7))
                ' The continuation header uses 14 points, so the body of later pages starts at Y =
                ' 28 + 14 = 42. The table code depends on this value to decide when to repeat its
                ' column header.
                Y += 14
            End If
        End Sub

        ' Pasa a hoja nueva si el bloque que viene (de alto `alto`) no cabe antes de la
        ' zona del pie de página.
        Public Sub Asegurar(alto As Double)
            ' On Letter the limit is 792 − 28 − 14 = 750, which leaves room for the footer text
            ' drawn at 764. For example, Y = 700 with alto = 60 gives 760 > 750, so a new page
            ' opens and Y resets to 28 or 42.
            If Y + alto > AltoPag - Margen - 14 Then NuevaHoja()
        End Sub
    End Class

    ''' <summary>
    ''' cn must already be open, because the logo and catalog lookups run commands on it. If xmlCfdi
    ''' cannot be parsed, XDocument.Parse throws. Absent nodes or attributes show up as blanks,
    ''' because Atrib accepts Nothing.
    ''' </summary>
    Public Function Generar(cn As NpgsqlConnection, xmlCfdi As String, empresaId As Integer) As Byte()
        ' Runs before any XFont below is created.
        FuentesPdf.Asegurar()

        Dim doc = XDocument.Parse(xmlCfdi).Root
        Dim emisor = doc.Element(nsCfdi + "Emisor")
        Dim receptor = doc.Element(nsCfdi + "Receptor")
        Dim complemento = doc.Element(nsCfdi + "Complemento")
        ' Without a Complemento or stamp this is Nothing. Every stamp field then prints empty,
        ' because Atrib returns "" for a Nothing element.
        Dim timbre = complemento?.Element(nsTfd + "TimbreFiscalDigital")

        Dim tipo = Atrib(doc, "TipoDeComprobante")
        ' Trim removes the separating space when Serie or Folio is absent. When both are absent
        ' the result is "", and the "Serie y folio" row is skipped.
        Dim serieFolio = $"{Atrib(doc, "Serie")} {Atrib(doc, "Folio")}".Trim()

        Dim lz As New Lienzo With {.Pdf = New PdfDocument()}
        lz.Pdf.Info.Title = $"{TituloPorTipo(tipo)} {serieFolio}"
        lz.NuevaHoja()
        ' The header is assigned only after the first NuevaHoja has run, so page one carries the
        ' full heading and never this condensed line.
        lz.Encabezado = $"{TituloPorTipo(tipo)}  {serieFolio}  ·  Folio fiscal {Atrib(timbre, "UUID")}  (continuación)"

        Dim colorTitulo As New XSolidBrush(XColor.FromArgb(35, 75, 140))
        Dim fTitulo As New XFont("Arial", 15, XFontStyleEx.Bold)
        Dim fSub As New XFont("Arial", 9.5, XFontStyleEx.Bold)
        Dim fEtiqueta As New XFont("Arial", 7.5, XFontStyleEx.Bold)
        Dim fValor As New XFont("Arial", 7.5, XFontStyleEx.Regular)
        Dim fMini As New XFont("Arial", 6.3, XFontStyleEx.Regular)
        Dim fMiniBold As New XFont("Arial", 6.3, XFontStyleEx.Bold)

        ' This local stays valid only while everything is on page one. Sections 4 and 5 may add
        ' pages, which is why it is fetched again before the QR block.
        Dim gfx = lz.Gfx
        Dim anchoPag = lz.AnchoPag
        Dim x = Margen
        ' On Letter this gives two columns of 266 points: the left one from 28 to 294 and the
        ' right one from 314 to 580.
        Dim xDer = anchoPag / 2 + 8
        Dim anchoCol = anchoPag / 2 - Margen - 12

        ' El logo se dibuja a una altura fija, conservando su proporción original.
        Dim altoLogo As Double = 0
        ' Returns Nothing when the company has no logo or the query fails, so the PDF is then
        ' built without an image.
        Dim logo = ObtenerLogoEmpresa(cn, empresaId)
        If logo IsNot Nothing Then
            Try
                ' The stream is opened read-only over the logo bytes and is disposed together with
                ' the image once it has been drawn.
                Using ms = New MemoryStream(logo, 0, logo.Length, False, True),
                      img = XImage.FromStream(ms)
                    altoLogo = 62.0
                    ' The width follows the image aspect ratio at a 62-point height, capped at 160
                    ' points. A 400×200 px logo is drawn 124 points wide, while a 1000×100 px logo
                    ' is squeezed to 160.
                    Dim anchoLogo = Math.Min(160, altoLogo * (CDbl(img.PixelWidth) / img.PixelHeight))
                    gfx.DrawImage(img, anchoPag - Margen - anchoLogo, lz.Y, anchoLogo, altoLogo)
                End Using
            Catch
                ' If the bytes are not a readable image, the height goes back to 0, so the header
                ' keeps its text-only height.
                altoLogo = 0
            End Try
        End If

        ' ---------- 1. Encabezado: tipo de comprobante, serie y folio ----------
        gfx.DrawString(TituloPorTipo(tipo), fTitulo, colorTitulo, New XPoint(x, lz.Y + 14))

        If serieFolio <> "" Then
            gfx.DrawString("Serie y folio: " & serieFolio, fSub, XBrushes.Black, New XPoint(x, lz.Y + 28))
        End If

        ' The header band is 36 points without a logo and 62 + 4 = 66 points with one.
        lz.Y += Math.Max(36, altoLogo + 4)
        lz.Y = LineaSeparadora(gfx, x, anchoPag - Margen, lz.Y)

        ' ---------- 2. Emisor y receptor, columnas paralelas ----------
        Dim y = lz.Y
        gfx.DrawString("EMISOR", fEtiqueta, colorTitulo, New XPoint(x, y + 7))
        y += 10
        ' The issuer name is wrapped to the column width at 11 points per line, so a long name
        ' pushes the rows below it down.
        y = TextoAjustado(gfx, x, y, anchoCol, fSub, Atrib(emisor, "Nombre"), 11)
        y = FilaEtiqueta(gfx, x, y, anchoCol, fEtiqueta, fValor, "RFC:", Atrib(emisor, "Rfc"))
        y = FilaEtiqueta(gfx, x, y, anchoCol, fEtiqueta, fValor, "Régimen fiscal:",
                         CatDesc(cn, "cat_sat_regimen_fiscal", Atrib(emisor, "RegimenFiscal")))
        y = FilaEtiqueta(gfx, x, y, anchoCol, fEtiqueta, fValor, "Lugar de expedición (CP):",
                         Atrib(doc, "LugarExpedicion"))

        ' The receptor column starts at the same Y as the issuer column and keeps its own cursor.
        ' The two are merged at the end by taking the larger value.
        Dim yRec = lz.Y
        gfx.DrawString("RECEPTOR", fEtiqueta, colorTitulo, New XPoint(xDer, yRec + 7))
        yRec += 10
        yRec = TextoAjustado(gfx, xDer, yRec, anchoCol, fSub, Atrib(receptor, "Nombre"), 11)
        yRec = FilaEtiqueta(gfx, xDer, yRec, anchoCol, fEtiqueta, fValor, "RFC:", Atrib(receptor, "Rfc"))
        yRec = FilaEtiqueta(gfx, xDer, yRec, anchoCol, fEtiqueta, fValor, "Régimen fiscal:",
                            CatDesc(cn, "cat_sat_regimen_fiscal", Atrib(receptor, "RegimenFiscalReceptor")))
        yRec = FilaEtiqueta(gfx, xDer, yRec, anchoCol, fEtiqueta, fValor, "Domicilio fiscal (CP):",
                            Atrib(receptor, "DomicilioFiscalReceptor"))
        yRec = FilaEtiqueta(gfx, xDer, yRec, anchoCol, fEtiqueta, fValor, "Uso del CFDI:",
                            CatDesc(cn, "cat_sat_uso_cfdi", Atrib(receptor, "UsoCFDI")))
        If Atrib(receptor, "ResidenciaFiscal") <> "" Then
            yRec = FilaEtiqueta(gfx, xDer, yRec, anchoCol, fEtiqueta, fValor, "Residencia fiscal:",
                                Atrib(receptor, "ResidenciaFiscal") & " · NumRegIdTrib " & Atrib(receptor, "NumRegIdTrib"))
        End If

        ' Taking the lower of the two columns keeps the separator below whichever side wrapped
        ' further.
        lz.Y = Math.Max(y, yRec) + 3
        lz.Y = LineaSeparadora(gfx, x, anchoPag - Margen, lz.Y)

        ' ---------- 3. Folio fiscal (UUID) y datos generales del comprobante ----------
        Dim yA = lz.Y
        yA = FilaEtiqueta(gfx, x, yA, anchoCol, fEtiqueta, fValor, "Folio fiscal (UUID):", Atrib(timbre, "UUID"))
        yA = FilaEtiqueta(gfx, x, yA, anchoCol, fEtiqueta, fValor, "Fecha y hora de emisión:",
                          FechaCfdi(Atrib(doc, "Fecha")))
        yA = FilaEtiqueta(gfx, x, yA, anchoCol, fEtiqueta, fValor, "No. de certificado del emisor:", Atrib(doc, "NoCertificado"))
        yA = FilaEtiqueta(gfx, x, yA, anchoCol, fEtiqueta, fValor, "Tipo de comprobante:",
                          $"{tipo} - {DescripcionTipo(tipo)}")
        yA = FilaEtiqueta(gfx, x, yA, anchoCol, fEtiqueta, fValor, "Exportación:", DescExportacion(Atrib(doc, "Exportacion")))

        Dim yM = lz.Y
        Dim codMoneda = Atrib(doc, "Moneda")
        ' The catalog description is used when the table has the code. Otherwise DescMoneda
        ' provides the fallback, for example "USD - Dólar americano".
        yM = FilaEtiqueta(gfx, xDer, yM, anchoCol, fEtiqueta, fValor, "Moneda:", CatDesc(cn, "cat_sat_moneda", codMoneda, DescMoneda(codMoneda)))
        ' The exchange rate is printed only when it is present and the currency is neither pesos
        ' nor "XXX".
        If Atrib(doc, "TipoCambio") <> "" AndAlso codMoneda <> "MXN" AndAlso codMoneda <> "XXX" Then
            yM = FilaEtiqueta(gfx, xDer, yM, anchoCol, fEtiqueta, fValor, "Tipo de cambio:", Atrib(doc, "TipoCambio"))
        End If
        ' Payment receipts (P) carry no top-level payment form or method, so these rows are shown
        ' only for the other types.
        If tipo <> "P" Then
            yM = FilaEtiqueta(gfx, xDer, yM, anchoCol, fEtiqueta, fValor, "Forma de pago:",
                              CatDesc(cn, "cat_sat_forma_pago", Atrib(doc, "FormaPago")))
            yM = FilaEtiqueta(gfx, xDer, yM, anchoCol, fEtiqueta, fValor, "Método de pago:", DescMetodoPago(Atrib(doc, "MetodoPago")))
        End If
        If Atrib(doc, "CondicionesDePago") <> "" Then
            yM = FilaEtiqueta(gfx, xDer, yM, anchoCol, fEtiqueta, fValor, "Condiciones de pago:", Atrib(doc, "CondicionesDePago"))
        End If

        ' As with emisor and receptor, the section ends below the longer of its two columns.
        lz.Y = Math.Max(yA, yM) + 3

        Dim infoGlobal = doc.Element(nsCfdi + "InformacionGlobal")
        If infoGlobal IsNot Nothing Then
            lz.Y = LineaSeparadora(gfx, x, anchoPag - Margen, lz.Y)
            ' This row and the related-CFDI rows use the full usable width rather than one column.
            lz.Y = FilaEtiqueta(gfx, x, lz.Y, lz.AnchoUtil, fEtiqueta, fValor, "Información global:",
                                $"Periodicidad {DescPeriodicidad(Atrib(infoGlobal, "Periodicidad"))} · Meses {Atrib(infoGlobal, "Meses")} · Año {Atrib(infoGlobal, "Año")}")
        End If

        ' Each CfdiRelacionados group becomes its own row, labeled with its relation type and
        ' listing that group's UUIDs separated by commas.
        Dim relacionados = doc.Elements(nsCfdi + "CfdiRelacionados").ToList()
        If relacionados.Count > 0 Then
            lz.Y = LineaSeparadora(gfx, x, anchoPag - Margen, lz.Y)
            For Each grupo In relacionados
                Dim uuids = String.Join(", ",
                    grupo.Elements(nsCfdi + "CfdiRelacionado").Select(Function(cr) Atrib(cr, "UUID")))
                lz.Y = FilaEtiqueta(gfx, x, lz.Y, lz.AnchoUtil, fEtiqueta, fValor,
                                    $"CFDI relacionados ({DescTipoRelacion(cn, Atrib(grupo, "TipoRelacion"))}):", uuids)
            Next
        End If
        ' A separator is always drawn here, even when neither optional block above was printed.
        lz.Y = LineaSeparadora(gfx, x, anchoPag - Margen, lz.Y)

        ' ---------- 4. Cuerpo del documento según el tipo de comprobante ----------
        If tipo = "I" OrElse tipo = "E" OrElse tipo = "T" Then
            ' Types I, E and T get the concept table. P gets the payment complement, and any other
            ' type (such as N) gets a one-line placeholder.
            DibujarDetalleConceptos(lz, cn, doc, fEtiqueta, fMiniBold, fMini)
        ElseIf tipo = "P" Then
            ' ---------- Complemento de pago (P) ----------
            lz.Y = DibujarDetallePago(lz, cn, complemento, x, lz.Y, lz.AnchoUtil, fEtiqueta, fValor, fMiniBold, fMini)
        Else
            ' The placeholder uses the cached page-one graphics through lz.Gfx and takes 12
            ' points.
            lz.Gfx.DrawString($"(Tipo de comprobante {tipo} sin bloque de detalle.)", fValor, XBrushes.Black, New XPoint(x, lz.Y + 8))
            lz.Y += 12
        End If

        ' ---------- 5. Resumen de Carta Porte, sólo cuando el comprobante lo trae ----------
        Dim cartaPorte = If(complemento Is Nothing, Nothing, complemento.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CartaPorte"))
        If cartaPorte IsNot Nothing Then
            ' Sixty points are reserved so the separator, the first title and a few rows never
            ' land alone at the bottom of a page.
            lz.Asegurar(60)
            lz.Y = LineaSeparadora(lz.Gfx, x, lz.AnchoPag - Margen, lz.Y)
            lz.Y = DibujarResumenCartaPorte(lz, cartaPorte, x, lz.Y, fEtiqueta, fMini)
        End If

        ' ---------- Totales ----------
        If tipo <> "P" Then DibujarTotales(lz, cn, doc, fEtiqueta, fValor)

        ' ---------- 6. Código bidimensional QR y 7. Certificación digital, arriba del pie
        ' de página. El QR contiene la URL de verificación del SAT. ----------
        lz.Asegurar(AltoPie)
        ' The local gfx must be taken again from the Lienzo, because the body or the Asegurar call
        ' just above may have moved to a new page.
        gfx = lz.Gfx

        lz.Y = LineaSeparadora(gfx, x, lz.AnchoPag - Margen, lz.Y)
        Dim yCert = lz.Y + 2
        ' The QR text comes from the CFDI total, both RFCs, the UUID and the tail of SelloCFD, as
        ' assembled by ArmarUrlVerificacion.
        Dim textoQr = ArmarUrlVerificacion(Atrib(doc, "Total"), Atrib(emisor, "Rfc"), Atrib(receptor, "Rfc"),
                                           Atrib(timbre, "UUID"), Atrib(timbre, "SelloCFD"))
        ' The QR is an 86-point square drawn at the left margin. The certification text is placed
        ' to its right.
        Dim lado = 86.0
        DibujarQr(gfx, textoQr, x, yCert, lado)

        Dim xDatos = x + lado + 10
        ' On Letter the text column starts at 28 + 86 + 10 = 124 and is 584 − 124 = 460 points
        ' wide.
        Dim anchoDatos = lz.AnchoPag - Margen - xDatos
        Dim ySello = yCert
        ySello = BloqueTextoLargo(gfx, xDatos, ySello, anchoDatos, fMiniBold, fMini,
                                  "Cadena original del complemento de certificación digital del SAT",
                                  ArmarCadenaOriginalTfd(timbre))
        ySello = BloqueTextoLargo(gfx, xDatos, ySello, anchoDatos, fMiniBold, fMini,
                                  "Sello digital del CFDI", Atrib(timbre, "SelloCFD"))
        ySello = BloqueTextoLargo(gfx, xDatos, ySello, anchoDatos, fMiniBold, fMini,
                                  "Sello digital del SAT", Atrib(timbre, "SelloSAT"))

        ' The next rows start below either the QR (plus 4 points) or the last wrapped seal,
        ' whichever reaches lower.
        lz.Y = Math.Max(yCert + lado + 4, ySello)
        Dim yC = lz.Y
        yC = FilaEtiqueta(gfx, x, yC, anchoCol, fEtiqueta, fValor, "Fecha y hora de certificación:",
                          FechaCfdi(Atrib(timbre, "FechaTimbrado")))
        yC = FilaEtiqueta(gfx, x, yC, anchoCol, fEtiqueta, fValor, "RFC del proveedor de certificación:", Atrib(timbre, "RfcProvCertif"))
        ' The SAT certificate number sits in the right column at the same starting Y as the
        ' certification date.
        Dim yC2 = FilaEtiqueta(gfx, xDer, lz.Y, anchoCol, fEtiqueta, fValor, "No. de certificado del SAT:", Atrib(timbre, "NoCertificadoSAT"))
        lz.Y = Math.Max(yC, yC2)

        ' ---------- Leyenda del SAT y paginado, al pie de cada hoja ----------
        Dim fPie As New XFont("Arial", 7.5, XFontStyleEx.Italic)
        ' The total page count is known only after the whole body has been drawn, so the footer is
        ' written in a separate pass over all pages.
        Dim totalHojas = lz.Pdf.PageCount
        ' The last page's graphics are released before the pages are reopened with fresh XGraphics
        ' objects below.
        lz.Gfx.Dispose()
        For p = 0 To totalHojas - 1
            ' Each page gets its own short-lived XGraphics, disposed right after its legend and
            ' page number have been drawn.
            Using gp = XGraphics.FromPdfPage(lz.Pdf.Pages(p))
                Dim alto = lz.Pdf.Pages(p).Height.Point
                Dim ancho = lz.Pdf.Pages(p).Width.Point
                DibujarCentrado(gp, "Este documento es una representación impresa de un CFDI.", fPie, XBrushes.Gray, ancho, alto - Margen)
                DibujarDerecha(gp, $"Hoja {p + 1} de {totalHojas}", fPie, XBrushes.Gray, ancho - Margen, alto - Margen)
            End Using
        Next

        Using ms As New MemoryStream()
            ' With closeStream set to False the MemoryStream stays open, so ToArray can read the
            ' finished document.
            lz.Pdf.Save(ms, False)
            Return ms.ToArray()
        End Using
    End Function

    ' Tabla de conceptos: clave SAT, número de identificación, cantidad, unidad, descripción,
    ' valor unitario, descuento, importe y objeto de impuesto, con los impuestos de cada
    ' concepto debajo de su renglón.
    Private Sub DibujarDetalleConceptos(lz As Lienzo, cn As NpgsqlConnection, comprobante As XElement,
                                        fTitulo As XFont, fEncab As XFont, fFila As XFont)
        Dim gfx = lz.Gfx
        Dim x = Margen
        Dim conceptos = comprobante.Element(nsCfdi + "Conceptos")

        ' The column fractions add up to 1.00 of the usable width. On Letter, Descripción gets
        ' 0.31 × 556 ≈ 172 points.
        Dim anchos = {0.1, 0.09, 0.07, 0.1, 0.31, 0.11, 0.08, 0.11, 0.03}
        Dim etiquetas = {"Clave SAT", "No. ident.", "Cant.", "Unidad", "Descripción",
                         "Valor unitario", "Descuento", "Importe", "Obj."}
        ' Right-aligned columns hold numbers and are never wrapped. Left-aligned columns go
        ' through EnvolverPorPalabras.
        Dim derecha = {False, False, True, False, False, True, True, True, False}

        ' The title and column header are drawn even when there is no Conceptos node, so an empty
        ' table still shows its header.
        lz.Asegurar(30)
        lz.Gfx.DrawString("Conceptos", fTitulo, XBrushes.Black, New XPoint(x, lz.Y + 7))
        lz.Y += 10
        lz.Y = EncabezadoTabla(lz.Gfx, x, lz.Y, lz.AnchoUtil, fEncab, etiquetas, anchos, derecha)

        If conceptos Is Nothing Then Return

        ' Las columnas alineadas a la izquierda se envuelven por palabras; cada concepto
        ' ocupa tantas líneas como pida su columna más larga.
        For Each concepto In conceptos.Elements(nsCfdi + "Concepto")
            ' The unit shows ClaveUnidad followed by the Unidad attribute, or by the catalog name
            ' when that attribute is absent. Trim later removes the trailing space when both are
            ' blank.
            Dim unidadTexto = $"{Atrib(concepto, "ClaveUnidad")}" &
                If(Atrib(concepto, "Unidad") <> "",
                   $" {Atrib(concepto, "Unidad")}",
                   $" {CatSoloDesc(cn, "cat_sat_clave_unidad", Atrib(concepto, "ClaveUnidad"))}")

            ' The value array follows the same order as etiquetas, anchos and derecha. Unit values
            ' keep up to four decimals and the other amounts keep up to two.
            Dim valores = {Atrib(concepto, "ClaveProdServ"),
                           Atrib(concepto, "NoIdentificacion"),
                           Cantidad(Atrib(concepto, "Cantidad")),
                           unidadTexto.Trim(),
                           Atrib(concepto, "Descripcion"),
                           $"${MonedaCfdi(Atrib(concepto, "ValorUnitario"), 4)}",
                           If(Atrib(concepto, "Descuento") = "", "", $"${MonedaCfdi(Atrib(concepto, "Descuento"), 2)}"),
                           $"${MonedaCfdi(Atrib(concepto, "Importe"), 2)}",
                           Atrib(concepto, "ObjetoImp")}

            ' Each left-aligned cell is wrapped to its column width minus 4 points of padding. A
            ' right-aligned cell becomes a one-item list.
            Dim columnas = valores.Select(Function(v, i) If(derecha(i),
                New List(Of String) From {v},
                EnvolverPorPalabras(lz.Gfx, v, fFila, lz.AnchoUtil * anchos(i) - 4))).ToList()
            ' The row height is set by the cell with the most lines. At least one line is always
            ' reserved, even when every cell is empty.
            Dim lineas = Math.Max(1, columnas.Max(Function(l) l.Count))

            ' The reserved height combines both parts of the block: three text lines and two taxes
            ' ask for 3 × 8 + 2 + 2 × 7.5 + 4 = 45 points.
            Dim impuestosConcepto = LineasImpuestosConcepto(concepto)

            ' El concepto completo (sus renglones y los impuestos que lo afectan) debe
            ' quedar junto en la misma hoja, por ello se asegura primero todo su bloque.
            lz.Asegurar(lineas * 8 + 2 + impuestosConcepto.Count * 7.5 + 4)
            ' A Y below 48 can only mean that Asegurar has just opened a page (body starting at
            ' 42), so the column header is repeated there.
            If lz.Y < Margen + 20 Then
                lz.Y = EncabezadoTabla(lz.Gfx, x, lz.Y, lz.AnchoUtil, fEncab, etiquetas, anchos, derecha)
            End If

            Dim xCol = x
            For i = 0 To valores.Length - 1
                ' Column x positions add up as the loop runs: each column starts where the
                ' previous one ended.
                Dim cw = lz.AnchoUtil * anchos(i)
                Dim yc = lz.Y
                For Each l In columnas(i)
                    If derecha(i) Then
                        ' Right-aligned cells are measured so that their right edge sits 2 points
                        ' inside the column.
                        Dim sz = lz.Gfx.MeasureString(l, fFila)
                        lz.Gfx.DrawString(l, fFila, XBrushes.Black, New XPoint(xCol + cw - sz.Width - 2, yc + 6))
                    Else
                        lz.Gfx.DrawString(l, fFila, XBrushes.Black, New XPoint(xCol + 2, yc + 6))
                    End If
                    yc += 8
                Next
                xCol += cw
            Next
            ' Lines are 8 points apart, plus 1 point before the tax lines.
            lz.Y += lineas * 8 + 1

            For Each imp In impuestosConcepto
                ' Tax lines start under the Descripción column, at the sum of the first four
                ' fractions (0.36 × 556 ≈ 200 points) from the margin.
                lz.Gfx.DrawString(imp, fFila, XBrushes.DimGray, New XPoint(x + lz.AnchoUtil * (anchos(0) + anchos(1) + anchos(2) + anchos(3)) + 2, lz.Y + 5.5))
                lz.Y += 7.5
            Next

            ' A light rule separates this concept from the next one, and Y then moves 3 points
            ' past it.
            lz.Gfx.DrawLine(New XPen(XColor.FromArgb(225, 225, 225), 0.4),
                            x, lz.Y + 1, x + lz.AnchoUtil, lz.Y + 1)
            lz.Y += 3
        Next

        lz.Y += 2
    End Sub

    ' Impuestos que afectan a un concepto: traslados y retenciones, una línea por cada uno.
    Friend Function LineasImpuestosConcepto(concepto As XElement) As List(Of String)
        ' Returns an empty list when the concept has no Impuestos node. The caller then reserves
        ' and draws no tax lines.
        Dim lineas As New List(Of String)

        Dim impuestos = concepto.Element(nsCfdi + "Impuestos")
        If impuestos Is Nothing Then Return lineas

        Dim traslados = impuestos.Element(nsCfdi + "Traslados")
        ' A missing Traslados node falls back to an empty sequence. An exempt transfer has no
        ' Importe, so that part of the text is left out.
        For Each t In If(traslados?.Elements(nsCfdi + "Traslado"), Enumerable.Empty(Of XElement))
            ' For a 16% VAT on 1000 the text reads "Traslado IVA 16% · Base $1,000.00 · Importe
            ' $160.00".
            lineas.Add("Traslado " & NombreImpuesto(Atrib(t, "Impuesto")) & DetalleTasa(t) &
                " · Base $" & MonedaCfdi(Atrib(t, "Base"), 2) &
                If(Atrib(t, "Importe") <> "", " · Importe $" & MonedaCfdi(Atrib(t, "Importe"), 2), ""))
        Next

        Dim retenciones = impuestos.Element(nsCfdi + "Retenciones")
        ' Withholdings always print their Importe, because the text has no branch that skips it.
        For Each r In If(retenciones?.Elements(nsCfdi + "Retencion"), Enumerable.Empty(Of XElement))
            lineas.Add("Retención " & NombreImpuesto(Atrib(r, "Impuesto")) & DetalleTasa(r) &
                " · Base $" & MonedaCfdi(Atrib(r, "Base"), 2) &
                " · Importe $" & MonedaCfdi(Atrib(r, "Importe"), 2))
        Next

        Return lineas
    End Function

    ' Describe el régimen de la tasa o cuota de un traslado o retención.
    Friend Function DetalleTasa(t As XElement) As String
        ' The result starts with a space so callers can append it directly after the tax name.
        Dim factor = Atrib(t, "TipoFactor")

        ' Exempt entries carry no rate, so only the word is returned.
        If factor = "Exento" Then Return " Exento"

        Dim tasa = Atrib(t, "TasaOCuota")
        ' When the rate is absent, the factor name is returned alone, with a leading space.
        If tasa = "" Then Return " " & factor

        Dim d As Decimal
        ' Only "Tasa" factors are shown as percentages: "0.160000" becomes 16 and then " 16%".
        ' Trailing zeros are dropped, so "0.106667" becomes " 10.6667%".
        If factor = "Tasa" AndAlso
           Decimal.TryParse(tasa, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            Return " " & (d * 100D).ToString("0.######", CultureInfo.InvariantCulture) & "%"
        End If

        ' Quotas and unparsable rates keep their raw text, for example " Cuota 1.5000".
        Return " " & factor & " " & tasa
    End Function

    ' Desglose de importes justificado a la derecha.
    Private Sub DibujarTotales(lz As Lienzo, cn As NpgsqlConnection, comprobante As XElement, fEtiqueta As XFont, fValor As XFont)
        ' Rows are collected first, so the block height can be reserved before anything is drawn.
        Dim filas As New List(Of (Etiqueta As String, Valor As String))
        filas.Add(("Subtotal:", "$" & MonedaCfdi(Atrib(comprobante, "SubTotal"), 2)))
        If Atrib(comprobante, "Descuento") <> "" Then
            ' The discount is shown with a minus sign before the dollar sign.
            filas.Add(("Descuento:", "-$" & MonedaCfdi(Atrib(comprobante, "Descuento"), 2)))
        End If
        Dim impuestos = comprobante.Element(nsCfdi + "Impuestos")
        If impuestos IsNot Nothing Then
            For Each t In If(impuestos.Element(nsCfdi + "Traslados")?.Elements(nsCfdi + "Traslado"), Enumerable.Empty(Of XElement))
                ' Exempt transfers carry no Importe, so their row shows a fixed $0.00.
                If Atrib(t, "TipoFactor") = "Exento" Then
                    filas.Add((NombreImpuesto(Atrib(t, "Impuesto")) & " exento:", "$0.00"))
                Else
                    filas.Add((NombreImpuesto(Atrib(t, "Impuesto")) & DetalleTasa(t) & ":",
                               "$" & MonedaCfdi(Atrib(t, "Importe"), 2)))
                End If
            Next
            ' Withholdings are labeled by tax name only, without the rate, and shown as negative
            ' amounts.
            For Each r In If(impuestos.Element(nsCfdi + "Retenciones")?.Elements(nsCfdi + "Retencion"), Enumerable.Empty(Of XElement))
                filas.Add(("Retención " & NombreImpuesto(Atrib(r, "Impuesto")) & ":",
                           "-$" & MonedaCfdi(Atrib(r, "Importe"), 2)))
            Next
        End If

        Dim fTotal As New XFont("Arial", 11, XFontStyleEx.Bold)
        ' The reserve is 10 points per row plus 30 for the separator, the total line and spacing.
        ' Five rows therefore ask for 80 points.
        Dim altoBloque = filas.Count * 10 + 30
        lz.Asegurar(altoBloque)

        Dim gfx = lz.Gfx
        lz.Y = LineaSeparadora(gfx, Margen, lz.AnchoPag - Margen, lz.Y)
        Dim xDer = lz.AnchoPag - Margen
        ' The breakdown column is 200 points wide and right-justified to the margin, starting at
        ' 384 on Letter.
        Dim xIzq = xDer - 200

        Dim yy = lz.Y
        For Each par In filas
            gfx.DrawString(par.Etiqueta, fEtiqueta, XBrushes.Black, New XPoint(xIzq, yy + 7))
            DibujarDerecha(gfx, par.Valor, fValor, XBrushes.Black, xDer, yy + 7)
            yy += 10
        Next

        gfx.DrawLine(New XPen(XColor.FromArgb(120, 120, 120), 0.6), xIzq, yy + 1, xDer, yy + 1)
        yy += 3
        gfx.DrawString("Total:", fTotal, XBrushes.Black, New XPoint(xIzq, yy + 10))
        DibujarDerecha(gfx, "$" & MonedaCfdi(Atrib(comprobante, "Total"), 2), fTotal, XBrushes.Black, xDer, yy + 10)
        yy += 14

        ' Importe total con letra, a la izquierda del desglose.
        Dim letra = ImporteConLetra(Atrib(comprobante, "Total"), Atrib(comprobante, "Moneda"))
        ' The amount in words starts at the same Y as the breakdown and wraps within the space to
        ' its left (384 − 28 − 12 = 344 points).
        Dim yLetra = lz.Y
        gfx.DrawString("Importe con letra:", fEtiqueta, XBrushes.Black, New XPoint(Margen, yLetra + 7))
        yLetra += 10
        For Each l In EnvolverPorPalabras(gfx, letra, fValor, xIzq - Margen - 12)
            gfx.DrawString(l, fValor, XBrushes.Black, New XPoint(Margen, yLetra + 7))
            yLetra += 9
        Next

        ' The block ends below whichever is taller, the breakdown with its total or the wrapped
        ' amount in words.
        lz.Y = Math.Max(yy, yLetra) + 2
    End Sub

    ' Complemento de pago (pagos 2.0, tipo P). Regresa la Y tras el último renglón.
    Private Function DibujarDetallePago(lz As Lienzo, cn As NpgsqlConnection, complemento As XElement, x As Double, y As Double, anchoUtil As Double,
                          fEtiqueta As XFont, fValor As XFont, fEncab As XFont, fFila As XFont) As Double

        ' The graphics and the y parameter are both captured by the asegurar lambda. After a page
        ' break it rewrites them, and the code that follows keeps drawing on the new page.
        Dim gfx = lz.Gfx
        ' Like the concepts: a block that does not fit above the footer zone goes to a new page,
        ' whose graphics are fetched again.
        Dim asegurar = Sub(alto As Double)
                           ' lz.Y is synced to the local y before Asegurar checks the space, and
                           ' the result is copied back. This helper never writes lz.Y by itself at
                           ' the end; the caller stores the returned value.
                           lz.Y = y : lz.Asegurar(alto) : gfx = lz.Gfx : y = lz.Y
                       End Sub

        Dim pagos = complemento?.Element(nsPago20 + "Pagos")
        ' Without a Pagos node nothing is drawn and the Y passed in comes back unchanged.
        If pagos Is Nothing Then Return y

        ' The totals node is read before the loop and printed once, after all payments.
        Dim totales = pagos.Element(nsPago20 + "Totales")

        For Each pago In pagos.Elements(nsPago20 + "Pago")
            ' The payment's six label rows stay together with the table title, its header and a
            ' first row.
            asegurar(6 * 10 + 3 + 10 + 11 + 9)
            y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Fecha de pago:", FechaCfdi(Atrib(pago, "FechaPago")))
            y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Forma de pago:", CatDesc(cn, "cat_sat_forma_pago", Atrib(pago, "FormaDePagoP")))
            ' The exchange rate is appended only when it is present and the payment currency is
            ' not MXN.
            y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Moneda del pago:",
                             Atrib(pago, "MonedaP") &
                             If(Atrib(pago, "TipoCambioP") <> "" AndAlso Atrib(pago, "MonedaP") <> "MXN",
                                " · Tipo de cambio " & Atrib(pago, "TipoCambioP"), ""))
            y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Monto del pago:", "$" & MonedaCfdi(Atrib(pago, "Monto"), 2))
            If Atrib(pago, "NumOperacion") <> "" Then
                y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Número de operación:", Atrib(pago, "NumOperacion"))
            End If

            y += 3
            ' The title, header and rows below use the same gfx local that asegurar refreshes.
            y = TituloTabla(gfx, x, y, fEtiqueta, "Documentos relacionados")
            ' These fractions also add up to 1.00, and the UUID takes 0.3 of the width.
            Dim anchos = {0.3, 0.1, 0.08, 0.13, 0.13, 0.13, 0.13}
            Dim etiquetas = {"UUID", "Serie/folio", "Parc.", "Saldo anterior", "Importe pagado", "Saldo insoluto", "Obj. imp."}
            Dim derecha = {False, False, True, True, True, True, False}
            y = EncabezadoTabla(gfx, x, y, anchoUtil, fEncab, etiquetas, anchos, derecha)
            For Each dr In pago.Elements(nsPago20 + "DoctoRelacionado")
                ' Each related-document row is 9 points tall, so that is all it reserves.
                asegurar(9)
                ' After a page break the column header is repeated at the top, as in the concepts.
                If y < Margen + 20 Then y = EncabezadoTabla(gfx, x, y, anchoUtil, fEncab, etiquetas, anchos, derecha)
                ' Left-aligned cells go into a 10-point-high rectangle, and amounts are
                ' right-aligned. None of them wrap.
                y = FilaTabla(gfx, x, y, anchoUtil, fFila,
                              {Atrib(dr, "IdDocumento"), $"{Atrib(dr, "Serie")} {Atrib(dr, "Folio")}".Trim(),
                               Atrib(dr, "NumParcialidad"), "$" & MonedaCfdi(Atrib(dr, "ImpSaldoAnt"), 2),
                               "$" & MonedaCfdi(Atrib(dr, "ImpPagado"), 2), "$" & MonedaCfdi(Atrib(dr, "ImpSaldoInsoluto"), 2),
                               Atrib(dr, "ObjetoImpDR")},
                              anchos, derecha)
            Next
            ' Three points of space separate one payment from the next.
            y += 3
        Next

        ' Only the total amount and the 16% VAT pair are printed from Totales; the other totals
        ' attributes are not shown.
        If totales IsNot Nothing Then
            asegurar(20)
            y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Monto total de pagos:", "$" & MonedaCfdi(Atrib(totales, "MontoTotalPagos"), 2))
            If Atrib(totales, "TotalTrasladosBaseIVA16") <> "" Then
                y = FilaEtiqueta(gfx, x, y, anchoUtil, fEtiqueta, fValor, "Base IVA 16%:",
                                 "$" & MonedaCfdi(Atrib(totales, "TotalTrasladosBaseIVA16"), 2) & " · IVA 16% $" & MonedaCfdi(Atrib(totales, "TotalTrasladosImpuestoIVA16"), 2))
            End If
        End If

        Return y
    End Function

    ' Carta Porte en versión resumida: ubicaciones y mercancías. Regresa la Y tras el
    ' último renglón.
    Private Function DibujarResumenCartaPorte(lz As Lienzo, cartaPorte As XElement, x As Double, y As Double,
                              fTitulo As XFont, fFila As XFont) As Double
        ' This follows the same pattern as the payment detail: gfx and y are locals that the
        ' lambda updates after any page break.
        Dim gfx = lz.Gfx
        ' As in the payments: a row that does not fit above the footer zone goes to a new page.
        Dim asegurar = Sub(alto As Double)
                           lz.Y = y : lz.Asegurar(alto) : gfx = lz.Gfx : y = lz.Y
                       End Sub
        y = TituloTabla(gfx, x, y, fTitulo, "Carta Porte -- Ubicaciones")
        ' Ubicaciones and Mercancias are looked up by local name, matching how the Carta Porte
        ' node itself was found.
        Dim ubicaciones = cartaPorte.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Ubicaciones")
        If ubicaciones IsNot Nothing Then
            For Each u In ubicaciones.Elements().Where(Function(e) e.Name.LocalName = "Ubicacion")
                Dim dom = u.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Domicilio")
                ' A Ubicacion without Domicilio still prints, with blank municipality, state and
                ' postal code, because Atrib handles Nothing.
                Dim linea = $"{Atrib(u, "TipoUbicacion")}: {Atrib(u, "RFCRemitenteDestinatario")} -- " &
                    $"{Atrib(dom, "Municipio")}, {Atrib(dom, "Estado")} CP {Atrib(dom, "CodigoPostal")}"
                asegurar(8)
                gfx.DrawString(linea, fFila, XBrushes.Black, New XPoint(x, y + 6))
                y += 8
            Next
        End If

        y += 2
        ' Twenty points are reserved so the second title does not end up alone at the bottom of a
        ' page.
        asegurar(20)
        y = TituloTabla(gfx, x, y, fTitulo, "Carta Porte -- Mercancías")
        Dim mercancias = cartaPorte.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Mercancias")
        If mercancias IsNot Nothing Then
            For Each m In mercancias.Elements().Where(Function(e) e.Name.LocalName = "Mercancia")
                asegurar(8)
                gfx.DrawString($"{Atrib(m, "BienesTransp")} -- {Atrib(m, "Descripcion")} ({Atrib(m, "Cantidad")} {Atrib(m, "ClaveUnidad")})",
                               fFila, XBrushes.Black, New XPoint(x, y + 6))
                y += 8
            Next
        End If

        ' Three points of space are added below the last goods line.
        Return y + 3
    End Function

    ' Título del documento según el tipo de comprobante.
    Friend Function TituloPorTipo(tipo As String) As String
        ' Codes not listed get a generic title rather than an empty one.
        Select Case tipo
            Case "I" : Return "FACTURA"
            Case "E" : Return "NOTA DE CRÉDITO"
            Case "P" : Return "COMPLEMENTO DE PAGO"
            Case "T" : Return "CARTA PORTE"
            Case Else : Return "COMPROBANTE FISCAL"
        End Select
    End Function

    ''' <summary>
    ''' Unknown codes come back unchanged, so the "code - description" row still shows the code.
    ''' </summary>
    Friend Function DescripcionTipo(tipo As String) As String
        Select Case tipo
            Case "I" : Return "Ingreso"
            Case "E" : Return "Egreso"
            Case "P" : Return "Pago"
            Case "T" : Return "Traslado"
            Case "N" : Return "Nómina"
            Case Else : Return tipo
        End Select
    End Function

    ''' <summary>
    ''' An empty method stays empty, so FilaEtiqueta prints only the label.
    ''' </summary>
    Friend Function DescMetodoPago(clave As String) As String
        Select Case clave
            Case "PUE" : Return "PUE - Pago en una sola exhibición"
            Case "PPD" : Return "PPD - Pago en parcialidades o diferido"
            Case "" : Return ""
            Case Else : Return clave
        End Select
    End Function

    Friend Function DescExportacion(clave As String) As String
        Select Case clave
            Case "01" : Return "01 - No aplica"
            Case "02" : Return "02 - Definitiva con clave A1"
            Case "03" : Return "03 - Temporal"
            Case "04" : Return "04 - Definitiva con clave distinta a A1"
            Case Else : Return clave
        End Select
    End Function

    Friend Function DescPeriodicidad(clave As String) As String
        Select Case clave
            Case "01" : Return "01 - Diario"
            Case "02" : Return "02 - Semanal"
            Case "03" : Return "03 - Quincenal"
            Case "04" : Return "04 - Mensual"
            Case "05" : Return "05 - Bimestral"
            Case Else : Return clave
        End Select
    End Function

    ''' <summary>
    ''' Used only as the fallback when the currency catalog has no description.
    ''' </summary>
    Friend Function DescMoneda(clave As String) As String
        Select Case clave
            Case "MXN" : Return "MXN - Peso Mexicano"
            Case "USD" : Return "USD - Dólar americano"
            Case "EUR" : Return "EUR - Euro"
            Case "XXX" : Return "XXX - Sin moneda"
            Case Else : Return clave
        End Select
    End Function

    ' Tipo de relación: descripción del catálogo SAT o, si no está, la de respaldo.
    Friend Function DescTipoRelacion(cn As NpgsqlConnection, clave As String) As String
        ' The fallback text already contains the code, because CatDesc returns it as is when the
        ' catalog lookup finds nothing.
        Dim respaldo As String
        Select Case clave
            Case "01" : respaldo = "01 - Nota de crédito de los documentos relacionados"
            Case "02" : respaldo = "02 - Nota de débito de los documentos relacionados"
            Case "03" : respaldo = "03 - Devolución de mercancía sobre facturas o traslados previos"
            Case "04" : respaldo = "04 - Sustitución de los CFDI previos"
            Case "05" : respaldo = "05 - Traslados de mercancías facturados previamente"
            Case "06" : respaldo = "06 - Factura generada por los traslados previos"
            Case "07" : respaldo = "07 - CFDI por aplicación de anticipo"
            Case Else : respaldo = clave
        End Select
        ' When the catalog has the key, the result is "code - catalog description" instead of the
        ' fallback.
        Return CatDesc(cn, "cat_sat_tipo_relacion", clave, respaldo)
    End Function

    Friend Function NombreImpuesto(clave As String) As String
        Select Case clave
            Case "001" : Return "ISR"
            Case "002" : Return "IVA"
            Case "003" : Return "IEPS"
            Case Else : Return clave
        End Select
    End Function

    ' ---------- Apoyos XML / formato ----------

    Friend Function Atrib(elem As XElement, nombre As String) As String
        ' Returning "" for a Nothing element lets callers pass optional nodes (stamp, Domicilio,
        ' totals) without checking them first.
        If elem Is Nothing Then Return ""
        Dim a = elem.Attribute(nombre)
        Return If(a Is Nothing, "", a.Value)
    End Function

    ' Fecha del CFDI con el formato de fecha y hora con segundos del sistema.
    Friend Function FechaCfdi(iso As String) As String
        Dim d As DateTime
        ' The timestamp is parsed with the invariant culture and shown in the format from
        ' FormatoPos. Text that cannot be parsed is printed unchanged.
        If DateTime.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d.ToString(FormatoPos.FormatoFechaHoraSegundos)
        End If
        Return iso
    End Function

    ' Importe con separador de miles, con al menos dos decimales y como máximo los pedidos.
    Friend Function MonedaCfdi(valor As String, Optional decimales As Integer = 2) As String
        Dim d As Decimal
        If Decimal.TryParse(valor, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            ' The decimals shown are the number of digits after the dot, limited to the range from
            ' 2 to decimales. With decimales = 4: "1234.5" gives "1,234.50", "12.345678" gives
            ' "12.3457" and "100" gives "100.00".
            Dim n = Math.Max(2, Math.Min(decimales, If(valor.Contains("."), valor.Length - valor.IndexOf("."c) - 1, 0)))
            Return d.ToString("N" & n, CultureInfo.InvariantCulture)
        End If
        ' A blank value prints as "0.00". Non-numeric text is returned as it came.
        Return If(String.IsNullOrWhiteSpace(valor), "0.00", valor)
    End Function

    ' Cantidades con separador de miles y sin ceros no significativos al final.
    Friend Function Cantidad(valor As String) As String
        Dim d As Decimal
        If Decimal.TryParse(valor, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            ' "1000.500000" becomes "1,000.5". At most six decimals are kept.
            Return d.ToString("#,##0.######", CultureInfo.InvariantCulture)
        End If
        Return valor
    End Function

    Private Function ObtenerLogoEmpresa(cn As NpgsqlConnection, empresaId As Integer) As Byte()
        Try
            ' Any error, including a missing table or a failed connection, is swallowed and gives
            ' Nothing.
            Using cmd As New NpgsqlCommand("SELECT logo FROM tes_empresas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", empresaId)
                Dim v = cmd.ExecuteScalar()
                ' A NULL or absent logo gives Nothing, so no image is drawn.
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CType(v, Byte())
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    ' Clave y descripción del catálogo SAT; si no está, el respaldo o la clave sola,
    ' y si no se entrega clave, "".
    Friend Function CatDesc(cn As NpgsqlConnection, tabla As String, codigo As String, Optional respaldo As String = Nothing) As String
        ' For example, with forma de pago "03" the result is "03 - " plus the catalog description,
        ' or just "03" when the catalog has no row and no fallback is given.
        If String.IsNullOrWhiteSpace(codigo) Then Return ""
        Dim d = CatSoloDesc(cn, tabla, codigo)
        If d <> "" Then Return codigo & " - " & d
        ' The fallback wins over the bare code when it is supplied.
        Return If(respaldo, codigo)
    End Function

    Friend Function CatSoloDesc(cn As NpgsqlConnection, tabla As String, codigo As String) As String
        If String.IsNullOrWhiteSpace(codigo) Then Return ""
        Try
            ' The table is first checked with to_regclass, so a database without that catalog
            ' returns "" instead of failing the query.
            Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
                cmd.Parameters.AddWithValue("@t", tabla)
                If Not CBool(cmd.ExecuteScalar()) Then Return ""
            End Using
            ' The unit catalog keeps its text in a different column from the other catalogs.
            Dim col = If(tabla = "cat_sat_clave_unidad", "nombre", "descripcion")
            ' The key is cast to citext, so the match ignores case. LIMIT 1 makes a duplicated key
            ' return just one description.
            Using cmd As New NpgsqlCommand("SELECT " & col & " FROM " & tabla & " WHERE clave=@k::citext LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@k", codigo)
                Dim v = cmd.ExecuteScalar()
                ' Any exception is swallowed, so a catalog problem never stops the PDF; the caller
                ' falls back to the code.
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return v.ToString()
            End Using
        Catch
        End Try
        Return ""
    End Function

    ' ---------- SAT dentro del documento ----------

    ' Cadena original del complemento de certificación digital del SAT (TFD 1.1).
    Friend Function ArmarCadenaOriginalTfd(timbre As XElement) As String
        ' The fields are version, UUID, stamp date, certifier RFC, SelloCFD and SAT certificate
        ' number, joined by pipes and enclosed in double pipes. A missing stamp gives empty fields
        ' between the pipes.
        Return $"||1.1|{Atrib(timbre, "UUID")}|{Atrib(timbre, "FechaTimbrado")}|{Atrib(timbre, "RfcProvCertif")}|" &
               $"{Atrib(timbre, "SelloCFD")}|{Atrib(timbre, "NoCertificadoSAT")}||"
    End Function

    ' URL de verificación del SAT para el código bidimensional: id, re, rr, tt y fe
    ' (los ocho últimos caracteres del sello CFD).
    Friend Function ArmarUrlVerificacion(total As String, rfcEmisor As String, rfcReceptor As String,
                                          uuid As String, selloCfd As String) As String
        ' A seal shorter than eight characters is used whole.
        Dim fe = If(selloCfd.Length >= 8, selloCfd.Substring(selloCfd.Length - 8), selloCfd)
        Dim t As Decimal
        ' The total is written without trailing zeros: "1160.000000" becomes "1160". An unparsable
        ' total is passed through as received.
        Dim tt = If(Decimal.TryParse(total, NumberStyles.Any, CultureInfo.InvariantCulture, t),
                    t.ToString("0.######", CultureInfo.InvariantCulture), total)
        ' The RFCs and the seal tail are percent-escaped, so characters such as & in an RFC cannot
        ' break the query string.
        Return "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx" &
               $"?id={uuid}&re={Uri.EscapeDataString(rfcEmisor)}&rr={Uri.EscapeDataString(rfcReceptor)}" &
               $"&tt={tt}&fe={Uri.EscapeDataString(fe)}"
    End Function

    ' Importe con letra. Ej.: SETENTA Y SEIS PESOS 58/100 M.N.
    Public Function ImporteConLetra(total As String, moneda As String) As String
        Dim importe As Decimal
        If Not Decimal.TryParse(total, NumberStyles.Any, CultureInfo.InvariantCulture, importe) Then Return ""
        ' The amount is rounded to cents away from zero first, so 10.005 is read as 10.01.
        importe = Math.Round(importe, 2, MidpointRounding.AwayFromZero)

        Dim enteros = CLng(Math.Floor(importe))
        ' After rounding, the fraction times 100 is a whole number of cents from 0 to 99.
        Dim centavos = CInt(Math.Round((importe - enteros) * 100D))

        Dim unidad As String, decimales As String
        ' Only a Nothing currency defaults to MXN; a blank or any other code also falls to pesos
        ' and M.N.
        Select Case If(moneda, "MXN")
            Case "USD"
                unidad = If(enteros = 1, "DÓLAR", "DÓLARES") : decimales = "USD"
            Case "EUR"
                unidad = If(enteros = 1, "EURO", "EUROS") : decimales = "EUR"
            Case Else
                unidad = If(enteros = 1, "PESO", "PESOS") : decimales = "M.N."
        End Select

        Dim letra = NumeroALetras(enteros)
        ' Spanish puts "DE" before the currency after exact millions: 2000000 gives "DOS MILLONES
        ' DE PESOS", while 2000001 does not.
        If enteros >= 1000000 AndAlso enteros Mod 1000000 = 0 Then letra &= " DE"

        ' For 76.58 in MXN this gives "SETENTA Y SEIS PESOS 58/100 M.N.". For 1 USD it gives "UN
        ' DÓLAR 00/100 USD".
        Return $"{letra} {unidad} {centavos.ToString("00")}/100 {decimales}".Trim()
    End Function

    ' ---------- Servicios auxiliares: Números a letras y QR ----------
    Private Function NumeroALetras(n As Long) As String
        If n = 0 Then Return "CERO"
        ' Negative values are written as "MENOS" followed by the wording of the absolute value.
        If n < 0 Then Return "MENOS " & NumeroALetras(-n)

        Dim partes As New List(Of String)
        ' The number is split into groups of millions, thousands and units, and each group is
        ' worded by Centenas. 1021001 gives "UN MILLÓN", "VEINTIÚN MIL" and "UN".
        Dim millones = n \ 1000000
        Dim miles = (n Mod 1000000) \ 1000
        Dim resto = n Mod 1000

        If millones > 0 Then partes.Add(If(millones = 1, "UN MILLÓN", Centenas(millones, True) & " MILLONES"))
        ' A thousands group equal to 1 is written "MIL", never "UN MIL".
        If miles > 0 Then partes.Add(If(miles = 1, "MIL", Centenas(miles, True) & " MIL"))
        If resto > 0 Then partes.Add(Centenas(resto, True))

        Return String.Join(" ", partes)
    End Function

    Private Function Centenas(n As Long, apocopar As Boolean) As String
        ' Numbers below 30 have their own words, because Spanish writes them as single words
        ' (DIECISÉIS, VEINTIDÓS).
        Dim unidades = {"", "UNO", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE",
                        "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISÉIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE",
                        "VEINTE", "VEINTIUNO", "VEINTIDÓS", "VEINTITRÉS", "VEINTICUATRO", "VEINTICINCO", "VEINTISÉIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
        Dim decenas = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
        Dim cientos = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS",
                       "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}
        ' Exactly 100 is "CIEN". Any other number in the hundreds uses "CIENTO", so 101 becomes
        ' "CIENTO UN".
        If n = 100 Then Return "CIEN"

        Dim c = CInt(n \ 100)
        Dim r = CInt(n Mod 100)
        Dim texto As String
        ' Every call here passes apocopar = True, so UNO becomes UN and VEINTIUNO becomes VEINTIÚN
        ' before a noun.
        If r < 30 Then
            texto = unidades(r)
            If apocopar AndAlso r = 1 Then texto = "UN"
            If apocopar AndAlso r = 21 Then texto = "VEINTIÚN"
        Else
            Dim d = r \ 10
            Dim u = r Mod 10
            ' From 30 upward the tens and units are joined with "Y": 245 gives "DOSCIENTOS
            ' CUARENTA Y CINCO", and 31 gives "TREINTA Y UN".
            texto = decenas(d) & If(u > 0, " Y " & If(apocopar AndAlso u = 1, "UN", unidades(u)), "")
        End If
        ' Trim removes the gap left by an empty hundreds word or an empty remainder, so 200 gives
        ' "DOSCIENTOS".
        Return (cientos(c) & " " & texto).Trim()
    End Function

    Friend Sub DibujarQr(gfx As XGraphics, texto As String, x As Double, y As Double, lado As Double)
        Using gen As New QRCodeGenerator()
            ' Error correction level M is used. The matrix size depends on the length of the URL.
            Dim datos = gen.CreateQrCode(texto, QRCodeGenerator.ECCLevel.M)
            Dim modulos = datos.ModuleMatrix.Count
            ' Each module becomes a square of lado / modulos points. For example, 86 / 41 ≈ 2.1
            ' points.
            Dim celda = lado / modulos
            For fila = 0 To modulos - 1
                For col = 0 To modulos - 1
                    If datos.ModuleMatrix(fila)(col) Then
                        ' Only dark modules are painted; light ones are left as the page
                        ' background.
                        gfx.DrawRectangle(XBrushes.Black, x + col * celda, y + fila * celda, celda, celda)
                    End If
                Next
            Next
        End Using
    End Sub

    ' ---------- Servicios auxiliares: Dibujo ----------

    ' Dibuja una etiqueta y su valor en un renglón; el valor, si es largo, se envuelve y
    ' continúa en renglones siguientes desde el margen izquierdo. Regresa la nueva Y.
    Private Function FilaEtiqueta(gfx As XGraphics, x As Double, y As Double, ancho As Double, fEtiqueta As XFont,
                                  fValor As XFont, etiqueta As String, valor As String) As Double
        ' The baseline is 7 points below y. Rows advance 10 points, and wrapped continuation lines
        ' advance 9.
        gfx.DrawString(etiqueta, fEtiqueta, XBrushes.Black, New XPoint(x, y + 7))
        If String.IsNullOrWhiteSpace(valor) Then Return y + 10

        ' The label is measured with a trailing space, and the value starts right after it.
        Dim anchoEtiqueta = gfx.MeasureString(etiqueta & " ", fEtiqueta).Width
        Dim lineas = EnvolverPorPalabras(gfx, valor, fValor, ancho - anchoEtiqueta)
        If lineas.Count <= 1 Then
            gfx.DrawString(valor, fValor, XBrushes.Black, New XPoint(x + anchoEtiqueta, y + 7))
            Return y + 10
        End If

        ' When the value needs more than one line, only the first line sits beside the label. The
        ' rest is joined again and rewrapped to the full width from x.
        gfx.DrawString(lineas(0), fValor, XBrushes.Black, New XPoint(x + anchoEtiqueta, y + 7))
        y += 9
        Dim resto = String.Join(" ", lineas.Skip(1))
        For Each l In EnvolverPorPalabras(gfx, resto, fValor, ancho)
            gfx.DrawString(l, fValor, XBrushes.Black, New XPoint(x, y + 7))
            y += 9
        Next
        ' A value that wraps onto three lines takes 3 × 9 + 1 = 28 points.
        Return y + 1
    End Function

    ''' <summary>
    ''' Used for names drawn in a larger font, with the line spacing chosen by the caller plus 1
    ''' point at the end.
    ''' </summary>
    Private Function TextoAjustado(gfx As XGraphics, x As Double, y As Double, ancho As Double, f As XFont, texto As String, altoLinea As Double) As Double
        For Each l In EnvolverPorPalabras(gfx, texto, f, ancho)
            gfx.DrawString(l, f, XBrushes.Black, New XPoint(x, y + 8))
            y += altoLinea
        Next
        Return y + 1
    End Function

    ''' <summary>
    ''' The text is measured so it ends exactly at xDerecha.
    ''' </summary>
    Private Sub DibujarDerecha(gfx As XGraphics, texto As String, f As XFont, brocha As XBrush, xDerecha As Double, y As Double)
        Dim sz = gfx.MeasureString(texto, f)
        gfx.DrawString(texto, f, brocha, New XPoint(xDerecha - sz.Width, y))
    End Sub

    ''' <summary>
    ''' The text is centered across the whole page width, not the usable width.
    ''' </summary>
    Private Sub DibujarCentrado(gfx As XGraphics, texto As String, f As XFont, brocha As XBrush, anchoPag As Double, y As Double)
        Dim sz = gfx.MeasureString(texto, f)
        gfx.DrawString(texto, f, brocha, New XPoint((anchoPag - sz.Width) / 2, y))
    End Sub

    ''' <summary>
    ''' Draws the rule at y and returns y + 5, so content starts just below it.
    ''' </summary>
    Private Function LineaSeparadora(gfx As XGraphics, x1 As Double, x2 As Double, y As Double) As Double
        gfx.DrawLine(New XPen(XColor.FromArgb(190, 190, 190), 0.75), x1, y, x2, y)
        Return y + 5
    End Function

    Private Function TituloTabla(gfx As XGraphics, x As Double, y As Double, f As XFont, titulo As String) As Double
        gfx.DrawString(titulo, f, XBrushes.Black, New XPoint(x, y + 7))
        Return y + 10
    End Function

    Private Function EncabezadoTabla(gfx As XGraphics, x As Double, y As Double, anchoTotal As Double, f As XFont,
                                     encabezados() As String, anchosPct() As Double, Optional derecha() As Boolean = Nothing) As Double
        ' A shaded band 10 points high sits behind the labels. The function returns y + 11,
        ' leaving a 1-point gap before the first row.
        gfx.DrawRectangle(New XSolidBrush(XColor.FromArgb(232, 236, 245)), x, y, anchoTotal, 10)
        Dim xCol = x
        For i = 0 To encabezados.Length - 1
            Dim w = anchoTotal * anchosPct(i)
            If derecha IsNot Nothing AndAlso derecha(i) Then
                Dim sz = gfx.MeasureString(encabezados(i), f)
                gfx.DrawString(encabezados(i), f, XBrushes.Black, New XPoint(xCol + w - sz.Width - 2, y + 7))
            Else
                gfx.DrawString(encabezados(i), f, XBrushes.Black, New XPoint(xCol + 2, y + 7))
            End If
            xCol += w
        Next
        Return y + 11
    End Function

    Private Function FilaTabla(gfx As XGraphics, x As Double, y As Double, anchoTotal As Double, f As XFont,
                               valores() As String, anchosPct() As Double, alinearDerecha() As Boolean) As Double
        Dim xCol = x
        For i = 0 To valores.Length - 1
            Dim w = anchoTotal * anchosPct(i)
            If alinearDerecha(i) Then
                Dim sz = gfx.MeasureString(valores(i), f)
                gfx.DrawString(valores(i), f, XBrushes.Black, New XPoint(xCol + w - sz.Width - 2, y + 6))
            Else
                ' Left-aligned cells are placed with their top-left corner 2 points inside the
                ' column. Rows are one line high and advance 9 points.
                gfx.DrawString(valores(i), f, XBrushes.Black, New XRect(xCol + 2, y, w - 4, 10), XStringFormats.TopLeft)
            End If
            xCol += w
        Next
        Return y + 9
    End Function

    ' Bloque de texto largo (cadenas y sellos del CFDI) con su título encima; avanza la Y.
    Private Function BloqueTextoLargo(gfx As XGraphics, x As Double, y As Double, ancho As Double,
                                      fTitulo As XFont, fTexto As XFont, titulo As String, texto As String) As Double
        gfx.DrawString(titulo, fTitulo, XBrushes.Black, New XPoint(x, y + 6))
        y += 8
        ' Seals and the stamp's original string contain no spaces, so they are broken by
        ' characters instead of by words.
        For Each l In EnvolverPorCaracteres(gfx, texto, fTexto, ancho)
            gfx.DrawString(l, fTexto, XBrushes.Black, New XPoint(x, y + 6))
            y += 7
        Next
        Return y + 2
    End Function

    ' ---------- Servicios auxiliares: Envolvimiento de texto en líneas ----------

    ' Envuelve el texto por palabras para que quepa en el ancho dado; las palabras más
    ' anchas que la línea se parten por caracteres.
    Friend Function EnvolverPorPalabras(gfx As XGraphics, texto As String, f As XFont, anchoMax As Double) As List(Of String)
        Dim lineas As New List(Of String)
        ' Empty text returns a single blank line, so callers always draw or count at least one
        ' row.
        If String.IsNullOrEmpty(texto) Then Return New List(Of String) From {""}

        Dim actual = ""
        ' Words are split on single spaces only. Each word is tested against the current line by
        ' measuring the combined text.
        For Each p In texto.Split({" "c}, StringSplitOptions.None)
            Dim prueba = If(actual = "", p, actual & " " & p)
            If gfx.MeasureString(prueba, f).Width <= anchoMax Then
                actual = prueba
            Else
                If actual <> "" Then lineas.Add(actual)
                ' A word wider than the line is cut by characters. All fragments but the last
                ' become full lines, and the last one stays open so the next words can join it.
                If gfx.MeasureString(p, f).Width > anchoMax Then
                    Dim partido = EnvolverPorCaracteres(gfx, p, f, anchoMax)
                    lineas.AddRange(partido.Take(partido.Count - 1))
                    actual = partido.Last()
                Else
                    actual = p
                End If
            End If
        Next
        ' The last partial line is added here, because the loop adds a line only when the next
        ' word overflows.
        If actual <> "" Then lineas.Add(actual)
        Return lineas
    End Function

    Friend Function EnvolverPorCaracteres(gfx As XGraphics, texto As String, f As XFont, anchoMax As Double) As List(Of String)
        Dim lineas As New List(Of String)
        ' Empty text gives an empty list, unlike EnvolverPorPalabras.
        If String.IsNullOrEmpty(texto) Then Return lineas

        Dim buffer As New StringBuilder()
        For Each ch In texto
            buffer.Append(ch)
            ' The buffer is measured after every character. When it overflows, the extra character
            ' is removed and moved to start the next line.
            If gfx.MeasureString(buffer.ToString(), f).Width > anchoMax Then
                buffer.Length -= 1
                lineas.Add(buffer.ToString())
                buffer.Clear()
                buffer.Append(ch)
            End If
        Next
        If buffer.Length > 0 Then lineas.Add(buffer.ToString())
        Return lineas
    End Function

End Module
