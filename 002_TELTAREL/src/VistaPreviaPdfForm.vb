' Shows a PDF, given as bytes, as a scrollable column of page images and lets the user print those
' images or save the original bytes. The constructor first renders every page into a white-backed
' bitmap kept in paginas, with a matching PictureBox in cajas at the same index, and only then
' lays them out. Acomodar, the print handlers and OnFormClosed all rely on that shared,
' index-aligned list. Printing walks the pages through the indiceImpresion cursor.
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Docnet.Core
Imports Docnet.Core.Models
Imports Docnet.Core.Readers

Partial Public Class VistaPreviaPdfForm

    ''' <summary>
    ''' Kept untouched so that Guardar writes the exact bytes received, not the rendered images.
    ''' </summary>
    Private ReadOnly pdf As Byte()
    Private ReadOnly nombreArchivo As String
    Private ReadOnly paginas As New List(Of Bitmap)()
    Private cajas As New List(Of PictureBox)()
    ''' <summary>
    ''' Cursor shared by the QueryPageSettings and PrintPage handlers. It is reset before each print
    ''' job.
    ''' </summary>
    Private indiceImpresion As Integer

    Public Sub New(titulo As String, pdf As Byte(), nombreArchivo As String)
        Me.pdf = pdf
        Me.nombreArchivo = nombreArchivo
        Text = titulo
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' Caps the preferred size to the working area, leaving room for borders on small screens.
        ClientSize = New Size(Math.Min(1100, area.Width - 20), Math.Min(780, area.Height - 60))
        MinimumSize = New Size(Math.Min(640, area.Width), Math.Min(420, area.Height))
        StartPosition = FormStartPosition.CenterParent
        barra.Controls.AddRange({btnImprimir, btnGuardar, lblInfo})
        Controls.Add(panel)
        Controls.Add(barra)
        AddHandler btnImprimir.Click, AddressOf Imprimir
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler panel.Resize, Sub() Acomodar()
        TemaVisual.AplicarTema(Me)
        ' Must run before Acomodar, which does nothing while cajas is empty.
        Rasterizar()
        Acomodar()
    End Sub

    Public Shared Sub Mostrar(duenio As Form, titulo As String, pdf As Byte(), nombreArchivo As String)
        ' Using disposes the form after the modal dialog closes.
        Using vista As New VistaPreviaPdfForm(titulo, pdf, nombreArchivo)
            vista.ShowDialog(duenio)
        End Using
    End Sub

    Private Sub Rasterizar()
        ' The 2.0 scaling factor renders pages at twice their base size so they stay sharp when
        ' zoomed or printed.
        Using lector = DocLib.Instance.GetDocReader(pdf, New PageDimensions(2.0))
            For n = 0 To lector.GetPageCount() - 1
                Using pag = lector.GetPageReader(n)
                    Dim w = pag.GetPageWidth(), h = pag.GetPageHeight()
                    Dim crudo = pag.GetImage(RenderFlags.RenderAnnotations)
                    Using bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
                        Dim datos = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.[WriteOnly], PixelFormat.Format32bppArgb)
                        Try
                            ' Copies no more than the locked buffer holds, so a raw image longer
                            ' than Stride*h cannot overrun it.
                            Marshal.Copy(crudo, 0, datos.Scan0, Math.Min(crudo.Length, datos.Stride * h))
                        Finally
                            bmp.UnlockBits(datos)
                        End Try
                        ' Drawing the ARGB image over a white 24bpp canvas makes transparent areas
                        ' white instead of leaving them transparent.
                        Dim aplanado As New Bitmap(w, h, PixelFormat.Format24bppRgb)
                        Using g = Graphics.FromImage(aplanado)
                            g.Clear(Color.White)
                            g.DrawImage(bmp, 0, 0, w, h)
                        End Using
                        paginas.Add(aplanado)
                    End Using
                End Using
            Next
        End Using
        For Each p In paginas
            Dim caja As New PictureBox With {.Image = p, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.White}
            cajas.Add(caja)
            panel.Controls.Add(caja)
        Next
        lblInfo.Text = $"{paginas.Count} pagina(s)"
        ' A PDF with no pages leaves printing disabled, so PintarPagina never indexes an empty
        ' list.
        btnImprimir.Enabled = paginas.Count > 0
    End Sub

    Private Sub Acomodar()
        If cajas.Count = 0 Then Return
        ' Content width is the panel width minus the scrollbar and 12px margins on both sides,
        ' never below 300.
        Dim ancho = Math.Max(300, panel.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 24)
        Dim y = 12
        For i = 0 To cajas.Count - 1
            Dim pag = paginas(i)
            ' Keeps the page's aspect ratio. For example, width 800 and a 1700x2200 page give
            ' CInt(800*2200/1700) = 1035.
            Dim alto As Integer = CInt(ancho * pag.Height / pag.Width)
            ' AutoScrollPosition is negative while scrolled, so adding it places each box by
            ' content position rather than by visible position.
            cajas(i).SetBounds(12 + panel.AutoScrollPosition.X, y + panel.AutoScrollPosition.Y, ancho, alto)
            y += alto + 12
        Next
        ' Total stacked height sets the vertical scroll range; a width of 0 avoids horizontal
        ' scrolling.
        panel.AutoScrollMinSize = New Size(0, y)
    End Sub

    Private Sub Imprimir(sender As Object, e As EventArgs)
        Try
            Using dialogo As New PrintDialog With {.AllowSomePages = False, .UseEXDialog = True}
                Using doc As New PrintDocument With {.DocumentName = Text}
                    dialogo.Document = doc
                    If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return
                    indiceImpresion = 0
                    ' Raised before each page, so every page gets landscape when its bitmap is
                    ' wider than tall.
                    AddHandler doc.QueryPageSettings, Sub(o, q) q.PageSettings.Landscape = paginas(indiceImpresion).Width > paginas(indiceImpresion).Height
                    AddHandler doc.PrintPage, AddressOf PintarPagina
                    doc.Print()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PintarPagina(sender As Object, e As PrintPageEventArgs)
        Dim pag = paginas(indiceImpresion)
        Dim area As RectangleF = e.Graphics.VisibleClipBounds
        ' Fits the whole page in the printable area, which ignores the document margins. For
        ' example, a 1700x2200 page on an 850x1100 area uses a factor of 0.5.
        Dim factor As Single = Math.Min(area.Width / pag.Width, area.Height / pag.Height)
        Dim w = pag.Width * factor, h = pag.Height * factor
        e.Graphics.DrawImage(pag, area.X + (area.Width - w) / 2, area.Y + (area.Height - h) / 2, w, h)
        indiceImpresion += 1
        e.HasMorePages = indiceImpresion < paginas.Count
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Using guardar As New SaveFileDialog With {.Filter = "PDF|*.pdf", .FileName = nombreArchivo}
            If guardar.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                IO.File.WriteAllBytes(guardar.FileName, pdf)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Frees every rendered bitmap, which the PictureBoxes were only displaying.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        For Each p In paginas
            p.Dispose()
        Next
        MyBase.OnFormClosed(e)
    End Sub

End Class
