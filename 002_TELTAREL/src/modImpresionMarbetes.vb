Option Strict On
Option Explicit On
Imports System.Drawing.Printing
Imports QRCoder

''' <summary>
''' Genera e imprime los marbetes de un inventario físico: una etiqueta por renglón, cada
''' una con su QR de conteo, su número de marbete y el espacio para anotar la cantidad contada.
''' Se acomodan 2 columnas x 5 renglones por hoja.
''' </summary>
Public Module modImpresionMarbetes

    Private Const Columnas As Integer = 2
    Private Const Renglones As Integer = 5

    ''' <summary>Abre la vista previa de impresión con uno o varios marbetes.</summary>
    Public Sub ImprimirEtiquetas(marbetes As DataTable, tituloInventario As String)
        If marbetes Is Nothing OrElse marbetes.Rows.Count = 0 Then
            MessageBox.Show("No hay marbetes que imprimir con ese filtro.", "Etiquetas",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Each PrintPage call picks up at this row, so labels continue across sheets in row order.
        Dim indice As Integer = 0   ' fila por imprimir, compartido entre páginas
        Dim documento As New PrintDocument() With {.DocumentName = tituloInventario}

        ImpresionHojas.PrepararCarta(documento)

        Try
            documento.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
        Catch ex As Exception
        End Try

        ' Reset so that printing from the preview starts again at the first label.
        AddHandler documento.BeginPrint, Sub() indice = 0
        AddHandler documento.PrintPage, Sub(remitente As Object, e As PrintPageEventArgs)
                                            Dim area As Rectangle = e.MarginBounds
                                            ' Integer division sizes the cells. For example, a
                                            ' letter page with 40 margins is 770x1020, which gives
                                            ' cells of 385x204 and ten labels per sheet.
                                            Dim columnaAncho As Integer = area.Width \ Columnas
                                            Dim renglonAlto As Integer = area.Height \ Renglones

                                            For r As Integer = 0 To Renglones - 1
                                                For c As Integer = 0 To Columnas - 1
                                                    ' When the rows run out mid-sheet, the remaining
                                                    ' cells are left blank.
                                                    If indice >= marbetes.Rows.Count Then
                                                        e.HasMorePages = False
                                                        Return
                                                    End If
                                                    Dim celda As New Rectangle(area.Left + c * columnaAncho,
                                                                               area.Top + r * renglonAlto,
                                                                               columnaAncho, renglonAlto)
                                                    DibujarEtiqueta(e.Graphics, celda, marbetes.Rows(indice))
                                                    indice += 1
                                                Next
                                            Next
                                            ' If the row count is an exact multiple of ten,
                                            ' printing ends without an extra blank sheet.
                                            e.HasMorePages = indice < marbetes.Rows.Count
                                        End Sub

        Using vista As New PrintPreviewDialog()
            vista.Document = documento
            vista.Width = 1000
            vista.Height = 800
            vista.StartPosition = FormStartPosition.CenterScreen
            vista.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Dibuja una celda: QR a la izquierda, y a la derecha el número de marbete, código,
    ''' descripción y espacio de conteo.
    ''' </summary>
    Private Sub DibujarEtiqueta(g As Graphics, celda As Rectangle, fila As DataRow)
        ' Marco tenue para guiar el corte de las etiquetas.
        Using borde As New Pen(Color.LightGray)
            g.DrawRectangle(borde, celda)
        End Using

        Dim margen = 10
        Dim area As New Rectangle(celda.X + margen, celda.Y + margen,
                                  celda.Width - margen * 2, celda.Height - margen * 2)

        ' The QR is square and takes at most half the width. For a 204-high cell, the inner area
        ' is 184 high and 365 wide, so the QR side is 182.
        Dim qrLado = Math.Min(area.Height, area.Width \ 2)
        ' If the qr value is empty, nothing is drawn here, but the text still starts after the
        ' QR's space.
        DibujarQr(g, Convert.ToString(fila("qr")), area.X, area.Y, qrLado)

        Dim textoX = area.X + qrLado + 12
        Dim textoAncho = area.Right - textoX
        ' A cell too narrow for text keeps only the QR.
        If textoAncho <= 20 Then Return

        Using fNumero As New Font("Segoe UI", 26, FontStyle.Bold),
              fCodigo As New Font("Segoe UI", 11, FontStyle.Bold),
              fDescripcion As New Font("Segoe UI", 8),
              fPie As New Font("Segoe UI", 7)

            Dim y = area.Y
            g.DrawString("No. " & Convert.ToString(fila("numero_marbete")), fNumero, Brushes.Black, textoX, y)
            y += CInt(fNumero.GetHeight(g)) + 2
            g.DrawString(Convert.ToString(fila("codigo")), fCodigo, Brushes.Black, textoX, y)
            y += CInt(fCodigo.GetHeight(g)) + 2

            ' Descripción recortada a dos renglones.
            Dim descripcion As RectangleF = New RectangleF(textoX, y, textoAncho, fDescripcion.GetHeight(g) * 2 + 2)
            Using sf As New StringFormat() With {
                .Trimming = StringTrimming.EllipsisCharacter,
                .FormatFlags = StringFormatFlags.LineLimit}
                g.DrawString(Convert.ToString(fila("descripcion")), fDescripcion, Brushes.Black, descripcion, sf)
            End Using
            y += CInt(descripcion.Height) + 2

            ' Pie: datos de apoyo (inventario / almacén / unidad / ubicación) y el espacio para anotar a mano la cantidad contada.
            Dim unidad = Convert.ToString(fila("unidad"))
            Dim ubicacion = Convert.ToString(fila("ubicacion"))
            Dim datos = "Inv #" & Convert.ToString(fila("inventario_id")) & "   " & Convert.ToString(fila("almacen"))
            If unidad <> "" Then datos &= "   Unidad: " & unidad
            If ubicacion <> "" Then datos &= "   Ubic: " & ubicacion
            ' The footer is anchored to the bottom of the cell, so its position does not depend on
            ' how long the description is.
            g.DrawString(datos, fPie, Brushes.DimGray, textoX, area.Bottom - fPie.GetHeight(g) - 2)

            ' The counting line sits just above the footer, and its label is drawn right above the
            ' line.
            Dim lineaY = area.Bottom - CInt(fPie.GetHeight(g)) - 14
            Using linea As New Pen(Color.Gray)
                g.DrawLine(linea, textoX, lineaY, area.Right, lineaY)
            End Using
            g.DrawString("Cantidad contada", fPie, Brushes.DimGray, textoX, lineaY - fPie.GetHeight(g) - 1)
        End Using
    End Sub

    ''' <summary>Dibuja un código QR (matriz de módulos) en el área indicada.</summary>
    Private Sub DibujarQr(g As Graphics, texto As String, x As Integer, y As Integer, lado As Integer)
        If String.IsNullOrEmpty(texto) OrElse lado <= 0 Then Return

        Using generador As New QRCodeGenerator()
            ' Level Q error correction keeps the code readable if part of the printed tag is
            ' damaged.
            Dim datos = generador.CreateQrCode(texto, QRCodeGenerator.ECCLevel.Q)
            Dim tamano = datos.ModuleMatrix.Count
            If tamano = 0 Then Return
            ' The module size is fractional so the code fills exactly the given side. For example,
            ' a side of 182 with 33 modules gives about 5.52 per module.
            Dim modulo As Single = CSng(lado) / tamano

            For fila As Integer = 0 To tamano - 1
                For columna As Integer = 0 To tamano - 1
                    If datos.ModuleMatrix(fila)(columna) Then
                        ' +0.5 evita rendijas blancas por redondeo al unir los cuadritos.
                        g.FillRectangle(Brushes.Black, x + columna * modulo, y + fila * modulo, modulo + 0.5F, modulo + 0.5F)
                    End If
                Next
            Next
        End Using
    End Sub

End Module
