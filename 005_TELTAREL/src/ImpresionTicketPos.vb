Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Serilog

Partial Public Module ImpresionTicketPos

    ''' <summary>
    ''' Ancho de referencia del ticket.
    ''' </summary>
    Public Const AnchoTicket As Int32 = 40

    ''' <summary>
    ''' Holgura con la que se ajusta el texto a la anchura imprimible real de la página.
    ''' </summary>
    Private Const MargenSeguridadTicket As Single = 0.96F

    ''' <summary>
    ''' Alto, en centésimas de pulgada, de las barras del código de barras.
    ''' </summary>
    Private Const AltoBarras As Int32 = 60


    Private _familiaTicket As FontFamily


    ''' <summary>
    ''' Lado, en centésimas de pulgada, que se reserva para el código QR.
    ''' </summary>
    Private Const LadoQr As Int32 = 110


    ''' <summary>
    ''' Lado máximo, en centésimas de pulgada, reservado para el logo.
    ''' </summary>
    Private Const LadoLogo As Int32 = 130

    ''' <summary>
    ''' Capacidad de dispositivo que devuelve el tamaño máximo de papel admitido (DC_MAXEXTENT).
    ''' </summary>
    Private Const DC_MAXEXTENT As Int32 = 5

    ''' <summary>
    ''' Alto, en centésimas de pulgada, a partir del cual se considera que el tamaño de página es una tira
    ''' continua de rollo y no un formato de página normal (11 pulgadas).
    ''' </summary>
    Private Const AltoSeguroDeTira As Int32 = 11 * 100


    ''' <summary>
    ''' Cerradura para serializar el acceso a la caché de familias de fuente.
    ''' </summary>
    Private ReadOnly _candadoFuente As New Object()

    ''' <summary>
    ''' Caché de familias de fuente resueltas, indexada por el nombre del tipo de letra.
    ''' </summary>
    Private ReadOnly _familias As New Dictionary(Of String, FontFamily)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Marca que se imprime al final de una página cuando el ticket continúa en la siguiente.
    ''' </summary>
    Private ReadOnly MarcaContinuacion As String = New String(" "c, Math.Max(0, 10)) & "- - - CONTINUA - - -"

    ''' <summary>
    ''' Fuente monoespaciada del ticket. Una única familia compartida evita crear una nueva en cada ticket.
    ''' </summary>
    Private Function FamiliaTicket() As FontFamily
        ' This fast path reads without the lock. The second check inside the lock keeps two
        ' threads from each creating a family.
        If _familiaTicket IsNot Nothing Then Return _familiaTicket

        SyncLock _candadoFuente
            If _familiaTicket IsNot Nothing Then
                Return _familiaTicket
            End If

            _familiaTicket = New FontFamily("Consolas")
            Return _familiaTicket
        End SyncLock
    End Function

    ''' <summary>
    ''' Familia de fuente a utilizar para un nombre y estilo especificados, con la fuente de ticket
    ''' como respaldo si no existe o no soporta el estilo. Es segura para múltiples hilos.
    ''' </summary>
    Public Function FamiliaDe(nombre As String, estilo As FontStyle) As FontFamily
        Dim nombreSeguro As String = PlantillaTicketPos.FuenteSegura(nombre)

        ' Consolas always resolves to the single shared family, never a cached entry.
        If String.Equals(nombreSeguro, "Consolas", StringComparison.OrdinalIgnoreCase) Then
            Return FamiliaTicket()
        End If

        SyncLock _candadoFuente
            Dim familia As FontFamily = Nothing

            If Not _familias.TryGetValue(nombreSeguro, familia) Then
                Try
                    familia = New FontFamily(nombreSeguro)
                Catch
                    familia = Nothing
                End Try

                ' A name that fails to resolve is cached as Nothing, so later calls skip the
                ' exception and go straight to the fallback.
                _familias(nombreSeguro) = familia
            End If

            ' A missing family or unsupported style always returns the ticket font, never Nothing.
            If familia Is Nothing OrElse Not familia.IsStyleAvailable(estilo) Then
                Return FamiliaTicket()
            End If

            Return familia
        End SyncLock
    End Function

    ''' <summary>
    ''' Unicode strings to match the W entry points of winspool.drv below.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DOC_INFO_1
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pDataType As String
    End Structure

    <DllImport("winspool.drv", EntryPoint:="OpenPrinterW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function OpenPrinter(nombre As String, ByRef h As IntPtr, pd As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="StartDocPrinterW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function StartDocPrinter(h As IntPtr, nivel As Int32, ByRef info As DOC_INFO_1) As Int32
    End Function
    <DllImport("winspool.drv", EntryPoint:="StartPagePrinter", SetLastError:=True)>
    Private Function StartPagePrinter(h As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="WritePrinter", SetLastError:=True)>
    Private Function WritePrinter(h As IntPtr, datos As IntPtr, cuenta As Int32, ByRef escritos As Int32) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="EndPagePrinter", SetLastError:=True)>
    Private Function EndPagePrinter(h As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="EndDocPrinter", SetLastError:=True)>
    Private Function EndDocPrinter(h As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="ClosePrinter", SetLastError:=True)>
    Private Function ClosePrinter(h As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Consulta las capacidades de una impresora. Devuelve los datos indicados por
    ''' el parámetro <paramref name="capacidad"/>. Se utiliza para leer el tamaño máximo de papel
    ''' que admite la impresora (capacidad DC_MAXEXTENT).
    ''' </summary>
    <DllImport("winspool.drv", EntryPoint:="DeviceCapabilitiesW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function DeviceCapabilities(dispositivo As String, puerto As String, capacidad As Int32,
                                        salida As IntPtr, devMode As IntPtr) As Int32
    End Function


    ''' <summary>
    ''' Comprueba si existe una impresora con el nombre indicado.
    ''' </summary>
    Public Function ImpresoraValida(nombreImpresora As String) As Boolean
        If String.IsNullOrWhiteSpace(nombreImpresora) Then Return False

        Dim ps As New PrinterSettings() With {.PrinterName = nombreImpresora}
        ' An unknown name gives IsValid False rather than an exception.
        Return ps.IsValid
    End Function

    ''' <summary>
    ''' Envía el ticket a la impresora indicada. El texto se ajusta a la anchura imprimible de la página
    ''' según la directiva del ticket. El código de barras y el QR se dibujan una sola vez, al terminar las líneas;
    ''' si el ticket no cabe en una página, continúa en las siguientes con una marca de continuación.
    ''' Si se indica <paramref name="controlador"/> (por ejemplo, al previsualizar), no se corta el papel.
    ''' </summary>
    Public Sub Imprimir(texto As String, nombreImpresora As String, Optional codigoBarras As String = Nothing,
                        Optional qrTexto As String = Nothing, Optional logoEmpresa As Image = Nothing,
                        Optional controlador As PrintController = Nothing, Optional cortar As Boolean = False)
        ' Blank text or printer name throws before any printer work starts.
        If String.IsNullOrWhiteSpace(texto) Then
            Throw New InvalidOperationException("El ticket no tiene contenido que imprimir.")
        End If
        If String.IsNullOrWhiteSpace(nombreImpresora) Then
            Throw New InvalidOperationException("No hay impresora de tickets configurada.")
        End If

        Dim doc As New PrintDocument()
        doc.DocumentName = "Ticket TELTAREL"
        doc.PrinterSettings.PrinterName = nombreImpresora
        ' The printer is checked before any measuring, because measurement graphics need a valid
        ' printer.
        If Not doc.PrinterSettings.IsValid Then
            Throw New InvalidOperationException("No se encuentra la impresora '" & nombreImpresora & "'.")
        End If
        ' Hundredths of an inch. margenesRenglones adds 20 more to Top + Bottom, so it is 40.
        doc.DefaultPageSettings.Margins = New Margins(2, 2, 10, 10)


        Dim directiva As (Cuerpo As String, AnchoCaracteres As Int32, Negritas As Boolean, AlturaLinea As Single, Fuente As String, TamanioFuente As Single, Condensada As Boolean) = PlantillaTicketPos.LeerDirectiva(texto)
        Dim anchoCaracteres As Int32 = directiva.AnchoCaracteres
        ' CRLF is normalized before splitting on LF. A lone CR stays inside its line.
        Dim lineas As String() = directiva.Cuerpo.Replace(vbCrLf, vbLf).Split(vbLf)
        Dim imprimirCodigoBarras As Boolean = Not String.IsNullOrEmpty(codigoBarras)
        Dim imprimirQr As Boolean = Not String.IsNullOrEmpty(qrTexto)
        Dim anchoImpresionTicket As Int32 = doc.DefaultPageSettings.PaperSize.Width


        Dim rolloAjustado As Boolean = False
        Try
            If doc.DefaultPageSettings.PaperSize.Height >= AltoSeguroDeTira AndAlso
               doc.DefaultPageSettings.PrintableArea.Width >= anchoImpresionTicket * 0.9 Then
                Dim pruebaAjuste As PageSettings = CType(doc.DefaultPageSettings.Clone(), PageSettings)
                pruebaAjuste.PaperSize = New PaperSize("Ticket TELTAREL", anchoImpresionTicket, 500)
                ' A 500-hundredths (5-inch) page is tried on a copy. If the printable width then
                ' drops below 80% of the paper width, the page size is left as the driver reports
                ' it, and no custom roll height is set below.
                rolloAjustado = pruebaAjuste.PrintableArea.Width < anchoImpresionTicket * 0.8
            End If
        Catch
            rolloAjustado = False
        End Try


        ' Condensada maps to Italic. FamiliaDe falls back to Consolas when the family lacks the
        ' combined style.
        Dim estiloFuente As FontStyle = If(directiva.Negritas, FontStyle.Bold, FontStyle.Regular) Or
                                        If(directiva.Condensada, FontStyle.Italic, FontStyle.Regular)

        Dim fuenteTicket As New Font(FamiliaDe(directiva.Fuente, estiloFuente),
                                     directiva.TamanioFuente, estiloFuente, GraphicsUnit.Point)

        Dim fuentePaginar As Font = fuenteTicket
        Dim altoLinea As Single
        Using g As Graphics = doc.PrinterSettings.CreateMeasurementGraphics(doc.DefaultPageSettings)

            ' Uses the narrower of paper and printable width. A zero or negative printable width
            ' falls back to the paper width.
            Dim anchoPapelTicket As Int32 = CInt(Math.Min(anchoImpresionTicket, doc.DefaultPageSettings.PrintableArea.Width))
            If anchoPapelTicket <= 0 Then anchoPapelTicket = anchoImpresionTicket
            ' Example: 280 wide minus margins of 2 and 2, times 0.96, gives 264.96.
            Dim anchoUtil As Single = (anchoPapelTicket - doc.DefaultPageSettings.Margins.Left - doc.DefaultPageSettings.Margins.Right) * MargenSeguridadTicket

            ' Example: a measured row of 300 against 264.96 usable scales the font to about 88% of
            ' its size.
            Dim anchoRenglon As Single = g.MeasureString(New String("0"c, anchoCaracteres), fuenteTicket).Width
            If anchoRenglon > anchoUtil Then
                fuentePaginar = New Font(fuenteTicket.FontFamily, fuenteTicket.Size * (anchoUtil / anchoRenglon), fuenteTicket.Style)
            End If


            ' AlturaLinea scales the font size after the width fit, so the line height grows with it.
            ' The glyphs are fitted to anchoUtil again below, so a full row never passes the paper.
            If directiva.AlturaLinea <> 1.0F Then
                Dim fuenteAjustada As Font = fuentePaginar
                fuentePaginar = New Font(fuenteAjustada.FontFamily, fuenteAjustada.Size * directiva.AlturaLinea, fuenteAjustada.Style)
                If fuenteAjustada IsNot fuenteTicket Then fuenteAjustada.Dispose()
            End If

            altoLinea = fuentePaginar.GetHeight(g)
            ' altoLinea keeps the scaled height, which PrintPage and the page height both use.
            anchoRenglon = g.MeasureString(New String("0"c, anchoCaracteres), fuentePaginar).Width
            If anchoRenglon > anchoUtil Then
                Dim fuenteEscalada As Font = fuentePaginar
                fuentePaginar = New Font(fuenteEscalada.FontFamily, fuenteEscalada.Size * (anchoUtil / anchoRenglon), fuenteEscalada.Style)
                If fuenteEscalada IsNot fuenteTicket Then fuenteEscalada.Dispose()
            End If

        End Using

        ' This must equal what PrintPage advances: 10 gap + 64 bars + one text row. altoQr is 12
        ' gap + LadoQr 110 = 122.
        Dim altoCodigoBarras As Int32 = If(imprimirCodigoBarras, 74 + CInt(Math.Ceiling(altoLinea)), 0)
        Dim altoQr As Int32 = If(imprimirQr, 122, 0)


        ' The logo is used only if some line is exactly "[[LOGO]]", with no trimming or prefix
        ' match.
        Dim imagenLogo As Image = If(Array.IndexOf(lineas, "[[LOGO]]") >= 0, logoEmpresa, Nothing)
        Dim anchoLogo As Int32 = LadoLogo
        Dim altoVisibleLogo As Int32 = LadoLogo
        If imagenLogo IsNot Nothing AndAlso imagenLogo.Width > 0 AndAlso imagenLogo.Height > 0 Then
            If imagenLogo.Width >= imagenLogo.Height Then
                altoVisibleLogo = Math.Max(1, CInt(LadoLogo * imagenLogo.Height / imagenLogo.Width))
            Else
                anchoLogo = Math.Max(1, CInt(LadoLogo * imagenLogo.Width / imagenLogo.Height))
            End If
        End If
        Dim separacionLogo As Int32 = If(imagenLogo Is Nothing, 0, altoVisibleLogo + 6)


        Dim altoCie As Int32 = altoCodigoBarras + altoQr
        Dim renglonesCie As Int32 = If(altoCie > 0, CInt(Math.Ceiling(altoCie / altoLinea)), 0)
        ' Example: logo 400x200 scales to 130x65, so separacionLogo is 71. With altoLinea 20 that
        ' is ceil(71/20) - 1 = 3 extra rows.
        Dim renglonesExtraLogo As Int32 = If(imagenLogo Is Nothing,
                                             0,
                                             Math.Max(0, CInt(Math.Ceiling(separacionLogo / altoLinea)) - 1))

        Dim margenesRenglones As Int32 = doc.DefaultPageSettings.Margins.Top + doc.DefaultPageSettings.Margins.Bottom + 20
        Dim altoMaximoImpresora As Int32 = AltoMaximoDePagina(nombreImpresora)
        ' The roll page is never taller than 11 inches, even if the printer reports a larger
        ' maximum, unless the driver keeps its own roll size.
        Dim altoRolloPosible As Int32 = If(altoMaximoImpresora > 0, Math.Min(altoMaximoImpresora, AltoSeguroDeTira), AltoSeguroDeTira)
        If rolloAjustado Then
            altoRolloPosible = Math.Max(AltoSeguroDeTira, doc.DefaultPageSettings.PaperSize.Height)
        End If
        Dim renglonesMaximosPorPagina As Int32 = RenglonesPorPagina(altoRolloPosible, altoLinea, margenesRenglones)
        Dim indiceLinea As Int32 = 0


        Dim pendienteCodigo As Boolean = imprimirCodigoBarras OrElse imprimirQr


        ' Renglones adicionales que ocupan las líneas grandes a partir de la línea indicada
        Dim renglonesDeLinea = Function(desde As Int32) As Int32
                                   Dim renglones As Int32 = 0
                                   For i As Int32 = desde To lineas.Length - 1
                                       If lineas(i).StartsWith("[[G]]", StringComparison.Ordinal) OrElse
                                          lineas(i).StartsWith("[[M]]", StringComparison.Ordinal) OrElse
                                          lineas(i).StartsWith("[[A]]", StringComparison.Ordinal) Then
                                           renglones += 1
                                       End If
                                   Next
                                   Return renglones
                               End Function

        ' Renglones que faltan por imprimir del ticket
        Dim renglonesPendientes = Function() As Int32
                                      ' Each [[G]], [[M]] or [[A]] line counts as two rows: the
                                      ' line itself plus one from renglonesDeLinea. This matches
                                      ' the += 2 in the print loop, including [[M]], which is
                                      ' drawn only 1.5 rows tall.
                                      Return lineas.Length - indiceLinea + renglonesDeLinea(indiceLinea) + renglonesExtraLogo + If(pendienteCodigo, renglonesCie, 0)
                                  End Function

        ' Altura de página que se usa para cada página del ticket
        Dim altoPaginaImprimir = Function() As Int32
                                     Dim renglonesTotales As Int32 = renglonesPendientes()
                                     Dim visibles As Int32 = Math.Min(renglonesTotales, renglonesMaximosPorPagina)
                                     Dim haySiguientePagina As Boolean = (visibles < renglonesTotales)
                                     ' The extra row is room for the continuation mark when
                                     ' another page follows.
                                     Return CInt(Math.Ceiling((visibles + If(haySiguientePagina, 1, 0)) * altoLinea)) + margenesRenglones
                                 End Function

        If Not rolloAjustado Then
            doc.DefaultPageSettings.PaperSize = New PaperSize("Ticket TELTAREL", anchoImpresionTicket, altoPaginaImprimir.Invoke())
            ' QueryPageSettings is raised before each page, so every page gets a height computed
            ' from the rows still pending.
            AddHandler doc.QueryPageSettings,
                Sub(sender As Object, e As QueryPageSettingsEventArgs)
                    e.PageSettings.PaperSize = New PaperSize("Ticket TELTAREL", anchoImpresionTicket, altoPaginaImprimir.Invoke())
                End Sub
        End If


        ' NoWrap keeps every line on one row. A wrapped line would break the row counts used for
        ' paging.
        Dim strFormat As New StringFormat(StringFormatFlags.NoWrap) With {.Trimming = StringTrimming.None}

        AddHandler doc.PrintPage,
            Sub(sender As Object, e As PrintPageEventArgs)
                Dim grafico As Graphics = e.Graphics

                ' Área imprimible de la página. En rollo continuo, e.MarginBounds.Bottom puede quedar más allá
                ' del fin real del papel, por eso se limita con el área visible.
                Dim areaImprimibleTicket As Rectangle = e.MarginBounds
                Dim limiteTicket As Single = areaImprimibleTicket.Bottom

                ' Reserva el margen del borde para la última línea impresa
                Try
                    Dim clip As RectangleF = grafico.VisibleClipBounds
                    ' The clip is trusted only when it is taller than four rows. The bottom then
                    ' keeps one row plus 2 free for the last line.
                    If clip.Height > 0 AndAlso clip.Bottom - areaImprimibleTicket.Top > 4 * altoLinea Then
                        limiteTicket = Math.Min(limiteTicket, clip.Bottom - altoLinea - 2)
                    End If
                Catch
                End Try
                areaImprimibleTicket = New Rectangle(areaImprimibleTicket.Left, areaImprimibleTicket.Top, areaImprimibleTicket.Width,
                                        CInt(Math.Floor(limiteTicket)) - areaImprimibleTicket.Top)


                ' Renglón desde donde se comienza a imprimir la línea
                Dim yRenglon As Single = areaImprimibleTicket.Top
                ' Cantidad de renglones en la página
                Dim renglonesPagina As Int32 = 0

                ' Imprime líneas mientras no se pase de los renglones máximos que la impresora permite
                Do While indiceLinea < lineas.Length AndAlso renglonesPagina < renglonesMaximosPorPagina

                    ' Si la línea ya no cabe en la página actual, pasa a la siguiente
                    If renglonesPagina > 0 AndAlso yRenglon + altoLinea > areaImprimibleTicket.Bottom Then Exit Do


                    ' Imprime el logo, sólo cuando la directiva incluye [[LOGO]], centrado en la zona útil
                    If imagenLogo IsNot Nothing AndAlso lineas(indiceLinea) = "[[LOGO]]" Then
                        Dim xlogo As Int32 = areaImprimibleTicket.Left + Math.Max(0, (areaImprimibleTicket.Width - anchoLogo) \ 2)
                        grafico.DrawImage(imagenLogo,
                                    xlogo, CInt(yRenglon),
                                    anchoLogo, altoVisibleLogo)
                        yRenglon += separacionLogo
                        indiceLinea += 1
                        ' The logo's extra rows are counted once, then cleared so
                        ' renglonesPendientes no longer includes them.
                        renglonesPagina += 1 + renglonesExtraLogo
                        renglonesExtraLogo = 0
                        Continue Do
                    End If

                    ' Sin logo, la línea [[LOGO]] no se imprime
                    If imagenLogo Is Nothing AndAlso lineas(indiceLinea) = "[[LOGO]]" Then
                        indiceLinea += 1
                        Continue Do
                    End If

                    ' Línea grande: doble de tamaño y en negritas
                    If lineas(indiceLinea).StartsWith("[[G]]", StringComparison.Ordinal) Then

                        If renglonesPagina > 0 AndAlso yRenglon + 2 * altoLinea > areaImprimibleTicket.Bottom Then Exit Do

                        ' [[G]] is always bold at double size, whatever the directive's style.
                        Using fuenteGrande As New Font(fuentePaginar.FontFamily, fuentePaginar.Size * 2, FontStyle.Bold)

                            grafico.DrawString(lineas(indiceLinea).Substring("[[G]]".Length),
                                         fuenteGrande, Brushes.Black,
                                         New PointF(areaImprimibleTicket.Left, yRenglon), strFormat)
                        End Using
                        yRenglon += 2 * altoLinea
                        indiceLinea += 1
                        renglonesPagina += 2
                        Continue Do

                    End If

                    ' Línea mediana: renglón y medio
                    If lineas(indiceLinea).StartsWith("[[M]]", StringComparison.Ordinal) Then
                        If renglonesPagina > 0 AndAlso yRenglon + 1.5F * altoLinea > areaImprimibleTicket.Bottom Then Exit Do

                        Using fondoMedio As New Font(fuentePaginar.FontFamily, fuentePaginar.Size * 1.5F, fuentePaginar.Style)
                            grafico.DrawString(lineas(indiceLinea).Substring("[[M]]".Length), fondoMedio, Brushes.Black, New PointF(areaImprimibleTicket.Left, yRenglon), strFormat)
                        End Using
                        yRenglon += 1.5F * altoLinea
                        indiceLinea += 1
                        renglonesPagina += 2
                        Continue Do
                    End If

                    ' Línea alta: se estira al doble en vertical
                    If lineas(indiceLinea).StartsWith("[[A]]", StringComparison.Ordinal) Then
                        If renglonesPagina > 0 AndAlso yRenglon + 2 * altoLinea > areaImprimibleTicket.Bottom Then Exit Do
                        ' The transform is restored so the vertical stretch does not affect the
                        ' lines drawn after it.
                        Dim estado As Drawing2D.GraphicsState = grafico.Save()
                        grafico.TranslateTransform(areaImprimibleTicket.Left, yRenglon)
                        grafico.ScaleTransform(1.0F, 2.0F)
                        grafico.DrawString(lineas(indiceLinea).Substring("[[A]]".Length), fuentePaginar, Brushes.Black,
                                 New PointF(0, 0), strFormat)
                        grafico.Restore(estado)
                        yRenglon += 2 * altoLinea
                        indiceLinea += 1
                        renglonesPagina += 2
                        Continue Do
                    End If


                    ' Renglón normal. La fuente ya se ajustó a la anchura imprimible de la página.
                    grafico.DrawString(lineas(indiceLinea), fuentePaginar, Brushes.Black, New PointF(areaImprimibleTicket.Left, yRenglon), strFormat)
                    yRenglon += altoLinea
                    indiceLinea += 1
                    renglonesPagina += 1
                Loop

                ' El código de barras y el QR se imprimen al terminar las líneas, si caben en la página
                If indiceLinea >= lineas.Length AndAlso pendienteCodigo Then
                    ' On an empty page the codes are drawn even if they do not fit, for the same
                    ' reason.
                    If renglonesPagina = 0 OrElse
                       (renglonesPagina + renglonesCie <= renglonesMaximosPorPagina AndAlso
                        yRenglon + altoCie <= areaImprimibleTicket.Bottom) Then

                        If imprimirCodigoBarras Then
                            yRenglon += 10
                            CodigoBarrasPos.Dibujar(grafico, codigoBarras,
                                                    New Rectangle(areaImprimibleTicket.Left, CInt(yRenglon), areaImprimibleTicket.Width, AltoBarras))
                            yRenglon += 64
                            grafico.DrawString(codigoBarras, fuentePaginar, Brushes.Black, New PointF(areaImprimibleTicket.Left, yRenglon), strFormat)
                            yRenglon += altoLinea
                        End If

                        If imprimirQr Then
                            yRenglon += 12
                            Dim xqr As Int32 = areaImprimibleTicket.Left + Math.Max(0, (areaImprimibleTicket.Width - LadoQr) \ 2)
                            DibujarQr(grafico, qrTexto, xqr, CInt(yRenglon), LadoQr)
                            yRenglon += LadoQr
                        End If

                        ' Cleared so the codes are drawn once and stop counting toward the pending
                        ' rows.
                        pendienteCodigo = False
                    End If
                End If

                ' Si quedó algo pendiente, se marca la continuación y se pasa a la página siguiente
                If renglonesPendientes() > 0 Then
                    ' Drawn right after the last printed row, in the row reserved for it by the
                    ' page height.
                    grafico.DrawString(MarcaContinuacion, fuentePaginar, Brushes.Black,
                                 New PointF(areaImprimibleTicket.Left, yRenglon), strFormat)
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
            End Sub

        ' Comienza el proceso de impresión
        Try
            If controlador Is Nothing Then
                doc.Print()
                ' Se corta el rollo
                EnviarCorteCrudo(nombreImpresora, cortar)
            Else
                doc.PrintController = controlador
                doc.Print()
            End If
        Finally
            If fuentePaginar IsNot fuenteTicket Then fuentePaginar.Dispose()
            fuenteTicket.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Manda a la impresora, en crudo (RAW), la orden ESC/POS de corte parcial (GS V 66 0) después
    ''' del ticket. Sin <paramref name="cortar"/> o fuera de Windows (no hay winspool) no hace nada.
    ''' </summary>
    Private Sub EnviarCorteCrudo(nombreImpresora As String, cortar As Boolean)
        If Not cortar OrElse Not Net48Compat.IsWindows() Then Return
        Dim h As IntPtr = IntPtr.Zero
        If Not OpenPrinter(nombreImpresora, h, IntPtr.Zero) Then Return
        Dim datos As IntPtr = IntPtr.Zero
        Try
            Dim info As New DOC_INFO_1 With {.pDocName = "Corte TELTAREL", .pDataType = "RAW"}
            If StartDocPrinter(h, 1, info) = 0 Then Return
            StartPagePrinter(h)
            Dim orden As Byte() = {29, 86, 66, 0}
            datos = Marshal.AllocCoTaskMem(orden.Length)
            Marshal.Copy(orden, 0, datos, orden.Length)
            Dim escritos As Int32
            WritePrinter(h, datos, orden.Length, escritos)
            EndPagePrinter(h)
            EndDocPrinter(h)
        Catch ex As Exception
            Log.Warning(ex, "No se pudo cortar el papel en {Impresora}", nombreImpresora)
        Finally
            If datos <> IntPtr.Zero Then Marshal.FreeCoTaskMem(datos)
            ClosePrinter(h)
        End Try
    End Sub

    ''' <summary>
    ''' Alto máximo de página, en centésimas de pulgada, que admite la impresora indicada, leído de sus
    ''' capacidades de dispositivo (capacidad DC_MAXEXTENT, en décimas de milímetro). Devuelve 0 si
    ''' no se puede determinar (controlador que no lo informe o plataforma no Windows).
    ''' </summary>
    Private Function AltoMaximoDePagina(nombreImpresora As String) As Int32
        ' DeviceCapabilities exists only on Windows. Zero means no printer limit.
        If Not Net48Compat.IsWindows() Then Return 0

        Try
            Dim tamaño As Int32 = DeviceCapabilities(nombreImpresora, Nothing, DC_MAXEXTENT,
                                                     IntPtr.Zero, IntPtr.Zero)

            ' Si la función falló (devuelve -1) o no se conoce el tamaño máximo (devuelve 0), no hay límite.
            If tamaño <= 0 Then Return 0

            ' The high word of the DC_MAXEXTENT result is the paper length in tenths of a
            ' millimetre. Example: 2794 / 2.54 = 1100 hundredths, which is 11 inches.
            Dim altoDecimasMilimetro As Int32 = (tamaño >> 16) And &HFFFF
            If altoDecimasMilimetro <= 0 Then Return 0

            ' Convierte de décimas de milímetro a centésimas de pulgada.
            Return CInt(Math.Floor(altoDecimasMilimetro / 2.54))
        Catch
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Renglones imprimibles por página, considerando el alto máximo admitido por la impresora.
    ''' </summary>
    Private Function RenglonesPorPagina(altoMaximo As Int32, alturaRenglon As Single, margenes As Int32) As Int32
        ' Integer.MaxValue means pages are limited only by their drawn height, not by a row count.
        If altoMaximo <= 0 OrElse alturaRenglon <= 0 Then Return Integer.MaxValue
        ' One row is held back for the continuation mark. Example: (1100 - 40) / 20 = 53 rows, so
        ' 52 are used. The result is never below 1.
        Return Math.Max(1, CInt(Math.Floor((altoMaximo - margenes) / alturaRenglon)) - 1)
    End Function

    ''' <summary>
    ''' Dibuja un código QR, generado en el momento a partir de su texto, con módulos cuadrados
    ''' cuyo tamaño se calcula a partir de <paramref name="ladoDeseado"/>.
    ''' Usa corrección de errores de nivel M.
    ''' </summary>
    Private Sub DibujarQr(g As Graphics, texto As String, x As Int32, y As Int32, ladoDeseado As Int32)
        Try
            Using generador As New QRCoder.QRCodeGenerator()
                Dim datos As QRCoder.QRCodeData = generador.CreateQrCode(texto, QRCoder.QRCodeGenerator.ECCLevel.M)
                Dim matriz As List(Of System.Collections.BitArray) = datos.ModuleMatrix

                ' Cada BitArray es una fila de la matriz del QR, en orden de lectura.
                Dim lado As Int32 = matriz.Count
                ' An empty matrix draws nothing.
                If lado = 0 Then Return

                ' The module size is ladoDeseado / lado, so the drawn side is ladoDeseado.
                ' Example: 25 modules at 110/25 = 4.4 each give 110.
                Dim modulo As Single = CSng(ladoDeseado / lado)

                For fila As Int32 = 0 To lado - 1
                    For columna As Int32 = 0 To lado - 1
                        If matriz(fila)(columna) Then
                            g.FillRectangle(Brushes.Black, x + columna * modulo, y + fila * modulo, modulo, modulo)
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception

            ' A QR failure is only logged. The rest of the ticket still prints.
            Log.Warning(ex, "No se pudo dibujar el QR del ticket")
        End Try
    End Sub

End Module
