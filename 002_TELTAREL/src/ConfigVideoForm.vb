''' <summary>
''' Dialog for editing the video and photo settings held by the server. The constructor lays out the
''' controls, makes Guardar the button's handler and defers Cargar to the Shown event. Cargar reads
''' the settings through ClienteApi and fills the controls. Guardar builds a ConfigVideoDTO from the
''' controls and sends it back, closing the dialog only when the call succeeds.
''' </summary>
Public Class ConfigVideoForm
    Public Sub New()
        Text = "Configuración de video"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(640, 400)
        ShowInTaskbar = False

        chkFoto.SetBounds(20, 18, 600, 26)
        Controls.Add(chkFoto)
        UiHelpers.AgregarCampo(Me, "Guardar fotos (días)", 20, 58, nudRetencion, 90, 24, 220, Nothing)
        UiHelpers.AgregarCampo(Me, "Video: segundos antes del ticket", 20, 94, nudAntes, 90, 24, 220, Nothing)
        UiHelpers.AgregarCampo(Me, "Video: segundos después", 20, 130, nudDespues, 90, 24, 220, Nothing)
        UiHelpers.AgregarCampo(Me, "Avisar si no graba (min)", 20, 166, nudSinGrabar, 90, 24, 220, Nothing)
        UiHelpers.AgregarCampo(Me, "Zona horaria del grabador", 20, 202, txtZona, 200, 24, 220, Nothing)
        Controls.Add(New Label With {.Text = "México centro: CST+6:00:00", .Left = 450, .Top = 205, .Width = 180, .ForeColor = Color.Gray})
        UiHelpers.AgregarCampo(Me, "Servidor de hora (NTP)", 20, 238, txtNtp, 200, 24, 220, Nothing)
        Controls.Add(New Label With {.Text = "Vacío = la hora del servidor TELTAREL", .Left = 450, .Top = 241, .Width = 180, .Height = 36, .ForeColor = Color.Gray})

        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 460, .Top = 336, .Width = 160, .Height = 44}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)
        ' Being the AcceptButton, pressing Enter anywhere in the dialog runs Guardar.
        AcceptButton = btnGuardar

        TemaVisual.AplicarTema(Me)
        ' Loading on Shown rather than in the constructor means a read-failure MessageBox has the
        ' visible form as its owner.
        AddHandler Shown, AddressOf Cargar
    End Sub

    Private Sub Cargar(sender As Object, e As EventArgs)
        Try
            Dim conf = ClienteApi.ObtenerConfigVideo()
            chkFoto.Checked = conf.FotoTicket
            ' Server values are forced into 1..3650 before display, so 0 days shows as 1 and 5000
            ' shows as 3650.
            nudRetencion.Value = Math.Max(1, Math.Min(3650, conf.RetencionDias))
            ' Only an upper cap of 3600 seconds is applied here.
            nudAntes.Value = Math.Min(3600, conf.VideoAntesSegundos)
            nudDespues.Value = Math.Min(3600, conf.VideoDespuesSegundos)
            nudSinGrabar.Value = Math.Max(1, Math.Min(1440, conf.AvisarSinGrabarMinutos))
            txtZona.Text = conf.ZonaHoraria
            txtNtp.Text = conf.ServidorNtp
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer la configuración: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            ' NumericUpDown values are Decimal, so each is converted with CInt. The text fields
            ' are sent as typed, including empty.
            ClienteApi.GuardarConfigVideo(New VideoPos.ConfigVideoDTO With {
                .FotoTicket = chkFoto.Checked,
                .RetencionDias = CInt(nudRetencion.Value),
                .VideoAntesSegundos = CInt(nudAntes.Value),
                .VideoDespuesSegundos = CInt(nudDespues.Value),
                .AvisarSinGrabarMinutos = CInt(nudSinGrabar.Value),
                .ZonaHoraria = txtZona.Text,
                .ServidorNtp = txtNtp.Text
            })
            ' Assigning DialogResult closes the modal dialog; on an exception it stays open so the
            ' user can retry.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show(Me, "No se guardó: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
