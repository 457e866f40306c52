Imports System.IO

''' <summary>
''' Las fotos del ticket en grande: muestra en un mosaico las fotos de las cámaras ligadas a la
''' venta, con cámara, canal y hora de cada una. Cada foto trae un botón "Ver grabación" que baja
''' el clip del servidor y lo abre en el reproductor del sistema.
''' </summary>
Partial Public Class FotosTicketForm
    Inherits Form

    Private ReadOnly documentoId As Long

    Public Sub New(Optional documentoId As Long = 0, Optional titulo As String = "")
        Me.documentoId = documentoId
        Text = "Fotos del ticket"
        StartPosition = FormStartPosition.CenterParent
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The window is at most 1300 by 760, and 40 px smaller than the primary screen's working
        ' area when that area is smaller.
        Size = New Size(Math.Min(1300, area.Width - 40), Math.Min(760, area.Height - 40))
        MinimumSize = New Size(700, 450)
        ShowInTaskbar = False
        lbl.Text = If(String.IsNullOrWhiteSpace(titulo), "Ticket " & documentoId, titulo)
        Controls.Add(mosaico)
        Controls.Add(lbl)
        ConteoGrid.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
        ' Loading on Shown lets the window appear before the photos are fetched, though the fetch
        ' still runs on the UI thread.
        AddHandler Shown, Sub()
                              Cargar()
                          End Sub
    End Sub

    Private Sub Cargar()
        Dim fotos As List(Of VideoPos.FotoDocumentoDTO)
        Try
            fotos = ClienteApi.ObtenerFotosDocumento(documentoId)
        Catch ex As Exception
            lbl.Text = "No se pudieron leer las fotos: " & ex.Message
            Exit Sub
        End Try
        If fotos.Count = 0 Then
            ' The message is appended so the ticket title stays visible.
            lbl.Text &= "   —   sin fotos (la caja no tenía cámaras, o la foto del ticket estaba apagada)"
            Exit Sub
        End If
        ' 16:9: con una cámara, una foto grande; con varias, dos columnas. El alto sale del ancho.
        Dim ancho As Integer
        ' Available width is split over one or two columns and kept between 400 and 620. For
        ' example, a client width of 1250 with three photos gives 1200 \ 2 = 600.
        ancho = Math.Max(400, Math.Min(620, (ClientSize.Width - 50) \ Math.Min(2, fotos.Count)))
        For Each f In fotos
            ' The extra 104 px covers the 42 px caption, the 44 px button and the gaps below the
            ' 16:9 picture.
            Dim panel As New Panel With {.Width = ancho, .Height = CInt(ancho * 9 / 16) + 104, .Margin = New Padding(6),
                .BackColor = TemaVisual.Borde}
            ' SizeMode Zoom: la imagen se ve entera, ajustada al cuadro y sin deformarse
            Dim pic As New PictureBox With {.Left = 3, .Top = 3, .Width = ancho - 6, .Height = CInt(ancho * 9 / 16),
                .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Drawing.Color.FromArgb(30, 30, 30)}
            Dim pie As New Label With {.Left = 6, .Top = pic.Bottom + 4, .Width = ancho - 12, .Height = 42,
                .BackColor = TemaVisual.Superficie,
                .Text = f.Camara & "  ·  canal " & f.Canal & "  ·  " & f.TomadaEn.ToString(FormatoPos.FormatoFechaHoraSegundos) &
                    If(f.Estado = "OK", "", vbCrLf & "Sin imagen: " & f.Detalle),
                .ForeColor = If(f.Estado = "OK", TemaVisual.TextoPrincipal, Drawing.Color.Firebrick)}
            If f.Estado = "OK" Then
                Try
                    ' Only photos with Estado "OK" are downloaded. A failed download leaves the
                    ' box empty and adds the error to the caption.
                    Dim jpg = ClienteApi.JpgFotoDocumento(f.Id)
                    If jpg IsNot Nothing Then
                        Using ms As New MemoryStream(jpg)
                            ' Copying into a new Bitmap frees the image from the stream; an image
                            ' read from a stream needs that stream open, and this one is disposed
                            ' right after.
                            Using img = Drawing.Image.FromStream(ms)
                                pic.Image = New Bitmap(img)
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    pie.Text &= vbCrLf & "No se pudo bajar: " & ex.Message
                End Try
            End If
            ' Cada foto lleva su botón "Ver grabación" para bajar y abrir el clip.
            Dim fotoId = f.Id
            Dim btn As New Button With {.Text = "Ver grabación", .Left = 6, .Top = pie.Bottom + 4, .Width = 200, .Height = 44}
            AddHandler btn.Click, Sub() VerGrabacion(fotoId, btn)
            panel.Controls.AddRange(New Control() {pic, pie, btn})
            mosaico.Controls.Add(panel)
        Next
    End Sub

    Private Async Sub VerGrabacion(fotoId As Long, boton As Button)
        boton.Enabled = False
        Dim textoAnterior = boton.Text
        ' 150 s is used only when the video settings can't be read; it feeds just the wait
        ' estimate shown on the button.
        Dim segundosClip As Integer = 150
        Try
            Dim cfg = ClienteApi.ObtenerConfigVideo()
            segundosClip = cfg.VideoAntesSegundos + cfg.VideoDespuesSegundos
        Catch
        End Try
        boton.Text = "Trayendo (≈ " & segundosClip & " s)..."
        Try
            ' The download runs off the UI thread, and the disabled button blocks a second
            ' download of the same clip meanwhile.
            Dim bytes = Await Task.Run(Function() ClienteApi.VideoDeFotoTicket(fotoId))
            ' The file name is fixed per ticket and photo, so viewing the same clip again
            ' overwrites the earlier file.
            Dim ruta = Path.Combine(Path.GetTempPath(), "TELTAREL_ticket_" & documentoId & "_" & fotoId & ".mp4")
            File.WriteAllBytes(ruta, bytes)
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo traer la grabación: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' The form may have closed during the download, so the button is restored only if it
            ' still exists.
            If Not boton.IsDisposed Then
                boton.Text = textoAnterior
                boton.Enabled = True
            End If
        End Try
    End Sub
End Class
