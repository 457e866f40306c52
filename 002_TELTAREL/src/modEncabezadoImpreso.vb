''' <summary>
''' El encabezado de las hojas impresas (reportes por empleado, tickets): titulo, subtitulo,
''' fecha de impresion y numero de hoja.
''' </summary>
Public Module modEncabezadoImpreso

    ''' <summary>
    ''' El logotipo de la empresa para los tickets, o Nothing. El servidor guarda el logo
    ''' (/api/empresas/guardar-logo) pero no tiene una ruta que lo entregue, asi que el ticket sale sin logo.
    ''' </summary>
    Public Function LogoEmpresa() As Image
        Return Nothing
    End Function

    ''' <summary>
    ''' Dibuja el encabezado arriba del area y devuelve la altura donde sigue el cuerpo.
    ''' totalPaginas 0 = aun no se sabe (solo "Hoja n").
    ''' </summary>
    Public Function Dibujar(g As Graphics, area As Rectangle, titulo As String, subtitulo As String, numeroPagina As Integer, totalPaginas As Integer) As Single
        Dim y As Single = area.Top
        Using fTitulo As New Font("Arial", 12, FontStyle.Bold),
              fSub As New Font("Arial", 8)
            Dim alineaDer As New StringFormat With {.Alignment = StringAlignment.Far}
            Dim hoja = "Hoja " & numeroPagina & If(totalPaginas > 0, " de " & totalPaginas, "")
            g.DrawString(If(titulo, ""), fTitulo, Brushes.Black, area.Left, y)
            g.DrawString(hoja, fSub, Brushes.Black, New RectangleF(area.Left, y, area.Width, fSub.GetHeight(g)), alineaDer)
            y += fTitulo.GetHeight(g) + 2
            If Not String.IsNullOrEmpty(subtitulo) Then
                Dim alto = g.MeasureString(subtitulo, fSub, area.Width).Height
                g.DrawString(subtitulo, fSub, Brushes.Black, New RectangleF(area.Left, y, area.Width, alto))
                y += alto
            End If
            g.DrawString("Impreso " & Date.Now.ToString(FormatoPos.FormatoFechaHora), fSub, Brushes.Gray, area.Left, y)
            y += fSub.GetHeight(g) + 6
        End Using
        Return y
    End Function

End Module
