''' <summary>
''' Descarga masiva de CFDI del SAT: con la e.firma registrada de la empresa (o el .cer, .key y
''' contrasena que se den aqui) se pide al SAT el periodo de emitidos o recibidos, se verifica la
''' solicitud hasta que trae paquetes, y Descargar baja cada paquete y lo guarda en el archivo de
''' CFDI de la empresa (/api/sat/descarga/*, /api/sat/archivo/guardar). La rejilla muestra lo guardado.
''' </summary>
Public Class DescargaSatForm
    Inherits Form

    Private ReadOnly lblFirma As New Label With {.AutoSize = False}
    Private ReadOnly txtCer As New TextBox
    Private ReadOnly txtKey As New TextBox
    Private ReadOnly txtContrasena As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtSolicitud As New TextBox
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Set by LeerFirma from the registered e.firma. It stays empty when the company has none, and
    ''' is sent with the packages in Descargar.
    ''' </summary>
    Private rfcPropio As String = ""
    ''' <summary>
    ''' Package ids from the last Verificar. Solicitar empties the list, and Descargar refuses to
    ''' run while it is empty.
    ''' </summary>
    Private paquetes As New List(Of String)

    Public Sub New()
        Text = "Descarga masiva del SAT"
        Width = 1100
        Height = 720
        StartPosition = FormStartPosition.CenterScreen

        Dim firma As New GroupBox With {.Text = "e.firma", .Left = 16, .Top = 8, .Width = 1050, .Height = 100}
        lblFirma.SetBounds(14, 22, 1020, 22)
        UiHelpers.AgregarCampo(firma, ".cer", 14, 52, txtCer, 260, 24, 40)
        UiHelpers.AgregarCampo(firma, ".key", 330, 52, txtKey, 260, 24, 40)
        UiHelpers.AgregarCampo(firma, "Contrasena", 650, 52, txtContrasena, 180, 24, 80)
        firma.Controls.Add(lblFirma)
        Dim sol As New GroupBox With {.Text = "Solicitud", .Left = 16, .Top = 116, .Width = 1050, .Height = 100}
        ' Desde starts on the first day of the current month. Hasta keeps the picker default,
        ' which is today.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        UiHelpers.AgregarCampo(sol, "Desde", 14, 26, dtpDesde, 120, 24, 50)
        UiHelpers.AgregarCampo(sol, "Hasta", 200, 26, dtpHasta, 120, 24, 50)
        cboTipo.Items.AddRange({"Recibidos", "Emitidos"})
        cboTipo.SelectedIndex = 0
        UiHelpers.AgregarCampo(sol, "Tipo", 390, 26, cboTipo, 130, 24, 40)
        UiHelpers.AgregarCampo(sol, "Solicitud", 14, 62, txtSolicitud, 330, 24, UiHelpers.AnchoLabelCompacto)
        Dim btnSolicitar As New Button With {.Text = "Solicitar", .Left = 570, .Top = 22, .Width = 130, .Height = 30}
        Dim btnVerificar As New Button With {.Text = "Verificar", .Left = 710, .Top = 22, .Width = 130, .Height = 30}
        Dim btnDescargar As New Button With {.Text = "Descargar y guardar", .Left = 850, .Top = 22, .Width = 180, .Height = 30}
        Dim btnArchivo As New Button With {.Text = "Ver archivo", .Left = 850, .Top = 58, .Width = 180, .Height = 30}
        sol.Controls.AddRange({btnSolicitar, btnVerificar, btnDescargar, btnArchivo})
        ' Sized from ClientSize after Width and Height were set, leaving 60 px for the status
        ' label. The anchors then let both grow with the window.
        grid.SetBounds(16, 224, ClientSize.Width - 32, ClientSize.Height - 224 - 60)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblEstado.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 44)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({firma, sol, grid, lblEstado})

        AddHandler btnSolicitar.Click, AddressOf Solicitar
        AddHandler btnVerificar.Click, AddressOf Verificar
        AddHandler btnDescargar.Click, AddressOf Descargar
        AddHandler btnArchivo.Click, Sub() VerArchivo()
        TemaVisual.AplicarTema(Me)
        ' The registered e.firma is read once the form is shown. Any error goes to the status
        ' label.
        AddHandler Shown, Sub() LeerFirma()
    End Sub

    Private Sub LeerFirma()
        Try
            Dim f = ClienteApi.ObtenerEfirmaRegistrada()
            If f Is Nothing Then
                lblFirma.Text = "La empresa no tiene e.firma registrada: da aqui el .cer, el .key y su contrasena."
            Else
                rfcPropio = f.Rfc
                ' The line reads RFC · titular, then the expiry date when there is one, then
                ' whether the key is stored.
                lblFirma.Text = f.Rfc & " · " & f.Titular & If(f.VigenciaHasta.HasValue, " · vence " & f.VigenciaHasta.Value.ToString("dd/MM/yyyy"), "") &
                    If(f.LlaveGuardada, " · llave guardada", " · da el .key y su contrasena")
            End If
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>Pone en la peticion los archivos de la e.firma que se dieron aqui; si no, usa la registrada.</summary>
    Private Function ConFirma(Of T As FirmaSatRequestDTO)(req As T) As T
        ' Only fields the user filled overwrite the request, so empty boxes leave it to the
        ' registered e.firma. File.ReadAllBytes throws on a bad path, which lands in the caller's
        ' Try. The password is not trimmed.
        If txtCer.Text.Trim() <> "" Then req.CerBase64 = Convert.ToBase64String(File.ReadAllBytes(txtCer.Text.Trim()))
        If txtKey.Text.Trim() <> "" Then req.KeyBase64 = Convert.ToBase64String(File.ReadAllBytes(txtKey.Text.Trim()))
        If txtContrasena.Text <> "" Then req.Contrasena = txtContrasena.Text
        Return req
    End Function

    Private Sub Solicitar(sender As Object, e As EventArgs)
        ' Only the dates are compared, so the time part of the pickers does not matter.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Avisar("La fecha final no puede ser antes de la inicial.", True)
            Return
        End If
        Try
            Dim r = ClienteApi.SolicitarDescargaSat(ConFirma(New SolicitarDescargaSatRequestDTO With {
                .Desde = dtpDesde.Value.Date, .Hasta = dtpHasta.Value.Date.AddDays(1).AddSeconds(-1), .Emitidos = cboTipo.SelectedIndex = 1}))
            txtSolicitud.Text = r.IdSolicitud
            ' A new request makes any earlier package list stale, so Descargar must wait for a new
            ' Verificar.
            paquetes.Clear()
            ' The second argument is true when the SAT refuses, so only a refusal shows in red.
            Avisar(If(r.Aceptada, "El SAT acepto la solicitud " & r.IdSolicitud & ". Verificala hasta que tenga paquetes.",
                                  "El SAT no acepto la solicitud: " & r.CodEstatus & " " & r.Mensaje), Not r.Aceptada)
        Catch ex As Exception
            Avisar("No se pudo solicitar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Verificar(sender As Object, e As EventArgs)
        ' The id can be typed by hand, which lets the user check a request made earlier.
        If txtSolicitud.Text.Trim() = "" Then
            Avisar("Primero solicita la descarga (o escribe el id de la solicitud).", True)
            Return
        End If
        Try
            Dim r = ClienteApi.VerificarDescargaSat(ConFirma(New VerificarDescargaSatRequestDTO With {.IdSolicitud = txtSolicitud.Text.Trim()}))
            ' The list from this answer replaces the previous one. It is what Descargar will
            ' fetch.
            paquetes = r.Paquetes
            Avisar("Estado " & r.EstadoSolicitud & " (" & r.CodigoEstadoSolicitud & "): " & r.NumeroCFDIs & " CFDI en " & r.Paquetes.Count & " paquete(s). " & r.Mensaje, False)
        Catch ex As Exception
            Avisar("No se pudo verificar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Descargar(sender As Object, e As EventArgs)
        If paquetes.Count = 0 Then
            Avisar("La solicitud aun no tiene paquetes: verificala.", True)
            Return
        End If
        Try
            Dim contenidos As New List(Of String)
            ' Packages are fetched one by one, and those with empty content are skipped. Any
            ' exception stops the loop before the save call, so a partial set is never stored.
            For Each id In paquetes
                Dim p = ClienteApi.DescargarPaqueteSat(ConFirma(New PaqueteDescargaSatRequestDTO With {.IdPaquete = id}))
                If p.ContenidoBase64 <> "" Then contenidos.Add(p.ContenidoBase64)
            Next
            ' All package contents go to the server in one save, together with the request id and
            ' the company's RFC.
            Dim r = ClienteApi.GuardarPaquetesSat(txtSolicitud.Text.Trim(), contenidos, rfcPropio)
            Avisar($"Guardados {r.Comprobantes} CFDI ({r.Nuevos} nuevos, {r.Actualizados} actualizados; {r.Emitidos} emitidos, {r.Recibidos} recibidos).", False)
            ' The grid is refreshed so the saved CFDI appear at once.
            VerArchivo()
        Catch ex As Exception
            Avisar("No se pudo descargar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub VerArchivo()
        Try
            ' Uses the same dates and type as the request form. Here Hasta is passed as a plain
            ' date.
            grid.DataSource = ClienteApi.ListarArchivoCfdi(dtpDesde.Value.Date, dtpHasta.Value.Date, If(cboTipo.SelectedIndex = 1, "EMITIDO", "RECIBIDO"))
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        ' Errors are red; other messages use the normal text color.
        lblEstado.ForeColor = If(esError, Color.Firebrick, SystemColors.ControlText)
        lblEstado.Text = texto
    End Sub

End Class
