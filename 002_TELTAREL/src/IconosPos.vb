''' <summary>
''' Builds small bitmap icons for the interface: a coloured square showing initials derived from a
''' text, and a green chat bubble with an optional red badge for a pending count. CrearIconoTexto
''' gets its background from ColorDesdeTexto and its letters from ObtenerIniciales, so the same text
''' always yields the same colour and initials within a run. Each icon is a new Bitmap that is
''' returned without being disposed here.
''' </summary>
Public Module IconosPos

    ''' <summary>
    ''' Eight fixed background colours; index 0 is also used for null or empty text.
    ''' </summary>
    Private ReadOnly PaletaColores() As Color = {
        Color.FromArgb(74, 111, 165),
        Color.FromArgb(79, 121, 66),
        Color.FromArgb(122, 92, 153),
        Color.FromArgb(169, 104, 60),
        Color.FromArgb(156, 74, 74),
        Color.FromArgb(63, 124, 116),
        Color.FromArgb(90, 100, 114),
        Color.FromArgb(125, 107, 79)
    }

    Public Function ColorDesdeTexto(texto As String) As Color
        If String.IsNullOrEmpty(texto) Then Return PaletaColores(0)
        ' Mod keeps the index within 0..7, so equal strings map to the same palette entry.
        Dim indice = Math.Abs(texto.GetHashCode()) Mod PaletaColores.Length
        Return PaletaColores(indice)
    End Function

    Public Function ObtenerIniciales(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return "?"

        Dim limpio As New Text.StringBuilder()
        ' Depth counter: anything inside parentheses is dropped even when nested, and an unmatched
        ' ")" is simply ignored.
        Dim nivelParentesis As Integer = 0
        Dim puntoTexto = texto.Trim()

        For Each caracter In puntoTexto
            If caracter = "("c Then
                nivelParentesis += 1
            ElseIf caracter = ")"c Then
                If nivelParentesis > 0 Then nivelParentesis -= 1
            ElseIf nivelParentesis = 0 Then
                limpio.Append(caracter)
            End If
        Next

        ' Example: "Tarjeta (credito) debito" is reduced to "Tarjeta  debito", which splits into
        ' Tarjeta and debito and yields "TD".
        Dim palabras = limpio.ToString().Trim().Split({" "c, "-"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)

        ' If everything was inside parentheses, as in "(Efectivo)", the untouched text is split on
        ' spaces instead.
        If palabras.Length = 0 Then
            palabras = texto.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        End If

        Dim utiles As New List(Of String)()
        For Each palabra In palabras
            ' Surrounding dots, commas and colons are stripped, and only words that start with a
            ' letter count toward the initials.
            Dim w = palabra.Trim({"."c, ","c, ":"c})
            If w.Length > 0 AndAlso Char.IsLetter(w(0)) Then
                utiles.Add(w)
            End If
        Next

        ' Two or more useful words give the first letter of each of the first two words. One word
        ' gives its first two characters. Otherwise the first two characters of the raw first word
        ' are used, so "(Efectivo)" gives "(E".
        If utiles.Count >= 2 Then
            Return (utiles(0).Substring(0, 1) & utiles(1).Substring(0, 1)).ToUpperInvariant()
        ElseIf utiles.Count = 1 Then
            Return utiles(0).Substring(0, Math.Min(2, utiles(0).Length)).ToUpperInvariant()
        Else
            Return palabras(0).Substring(0, Math.Min(2, palabras(0).Length)).ToUpperInvariant()
        End If
    End Function

    Public Function CrearIconoTexto(texto As String, Optional tamano As Integer = 56) As Image
        Dim bmp As New Bitmap(tamano, tamano)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using fondo As New SolidBrush(ColorDesdeTexto(texto))
                g.FillRectangle(fondo, 0, 0, bmp.Width, bmp.Height)
            End Using
            Dim iniciales = ObtenerIniciales(texto)
            ' Font size scales with the icon: 16 at the default 56 px, and 8 at 28 px.
            Using fuente As New Font("Segoe UI", tamano * 16.0F / 56, FontStyle.Bold)
                Using pincel As New SolidBrush(Color.White)
                    Dim medidas = g.MeasureString(iniciales, fuente)
                    ' Measuring the string first lets the initials be centred in both directions.
                    g.DrawString(iniciales, fuente, pincel, (bmp.Width - medidas.Width) / 2, (bmp.Height - medidas.Height) / 2)
                End Using
            End Using
        End Using
        Return bmp
    End Function

    Public Function IconoWhatsApp(Optional tamano As Integer = 28, Optional pendientes As Integer = 0) As Image
        Dim bmp As New Bitmap(tamano, tamano)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            Dim verdeWhatsApp = Color.FromArgb(37, 211, 102)
            ' Margin is 8% per side; at 28 px it is 2.24, leaving a body of 23.52.
            Dim margen = tamano * 0.08F
            Dim cuerpo = tamano - margen * 2

            Using relleno As New SolidBrush(verdeWhatsApp)
                ' The ellipse is 92% as tall as it is wide, leaving room for the tail triangle
                ' that reaches the bottom edge at lower left.
                g.FillEllipse(relleno, margen, margen, cuerpo, cuerpo * 0.92F)
                Dim cola() As PointF = {
                    New PointF(margen + cuerpo * 0.18F, margen + cuerpo * 0.72F),
                    New PointF(margen + cuerpo * 0.05F, tamano - margen),
                    New PointF(margen + cuerpo * 0.42F, margen + cuerpo * 0.86F)
                }
                g.FillPolygon(relleno, cola)
            End Using

            ' Stroke width is 10% of the size, but never thinner than 1.6.
            Using telefono As New Pen(Color.White, Math.Max(1.6F, tamano * 0.1F))
                telefono.StartCap = Drawing2D.LineCap.Round
                telefono.EndCap = Drawing2D.LineCap.Round
                Dim cx = margen + cuerpo / 2
                Dim cy = margen + cuerpo * 0.46F
                Dim r = cuerpo * 0.2F
                ' The arc starts at 200 degrees and sweeps 160 degrees, forming the upper curve of
                ' the handset.
                g.DrawArc(telefono, cx - r, cy - r, r * 2, r * 2, 200, 160)
                g.DrawLine(telefono, cx - r * 0.9F, cy - r * 0.35F, cx - r * 0.35F, cy - r * 0.9F)
            End Using

            If pendientes > 0 Then
                ' Counts above 99 show "99+", and the three characters enlarge the badge from 52%
                ' to 62% of the icon.
                Dim etiqueta = If(pendientes > 99, "99+", pendientes.ToString())
                Dim tamCirculo = tamano * If(etiqueta.Length > 2, 0.62F, 0.52F)
                ' Badge sits in the top-right corner, touching the right and top edges.
                Dim cxBadge = tamano - tamCirculo
                Dim cyBadge = 0F
                Using rojo As New SolidBrush(Color.FromArgb(220, 53, 69))
                    g.FillEllipse(rojo, cxBadge, cyBadge, tamCirculo, tamCirculo)
                End Using
                Using borde As New Pen(Color.White, Math.Max(1.0F, tamano * 0.05F))
                    g.DrawEllipse(borde, cxBadge, cyBadge, tamCirculo, tamCirculo)
                End Using
                ' Pixel units tie the text height to the badge diameter rather than to point size.
                Using fuente As New Font("Segoe UI", tamCirculo * 0.52F, FontStyle.Bold, GraphicsUnit.Pixel)
                    Using pincel As New SolidBrush(Color.White)
                        Dim medidas = g.MeasureString(etiqueta, fuente)
                        g.DrawString(etiqueta, fuente, pincel,
                                     cxBadge + (tamCirculo - medidas.Width) / 2,
                                     cyBadge + (tamCirculo - medidas.Height) / 2)
                    End Using
                End Using
            End If
        End Using
        Return bmp
    End Function

End Module
