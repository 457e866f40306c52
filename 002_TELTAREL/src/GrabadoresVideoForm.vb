' Manages video recorders and IP cameras on the server through ClienteApi, along with the
' module-wide video settings. Cargar fills the grid with the recorders. Picking a row copies that
' recorder into the edit fields through Mostrar, makes it the shared actual and loads its
' channels, and picking a channel fetches a live snapshot. The test, clock and time-sync buttons
' go through ConElegido, which only acts once actual has a server Id. Every outcome lands in
' lblEstado through Avisar, and the settings box is loaded once at startup and saved on its own by
' GuardarConfig.
Imports VideoPos

''' <summary>
''' Grabadores de video (DVR/NVR) y camaras IP: cada uno con su marca, host, puertos, usuario y clave;
''' probar la conexion, ver sus canales con la foto en vivo de uno, su reloj y ponerlo a la hora del
''' servidor. Abajo, la configuracion del modulo (foto del ticket, dias que se guardan, segundos de
''' video antes y despues). Todo sobre /api/video/grabadores y /api/video/config.
''' </summary>
Public Class GrabadoresVideoForm
    Inherits Form

    ''' <summary>
    ''' Read-only with single full-row selection. The selected row's index is used directly as an
    ''' index into grabadores, which Cargar fills in the same order.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly txtNombre As New TextBox, txtHost As New TextBox, txtUsuario As New TextBox
    Private ReadOnly txtClave As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly cboMarca As New ComboBox, cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Ports are bounded to 1–65535. Assigning a Value outside Minimum..Maximum throws, which is
    ''' why Mostrar clamps before assigning.
    ''' </summary>
    Private ReadOnly numHttp As New NumericUpDown With {.Minimum = 1, .Maximum = 65535, .Value = 80}
    Private ReadOnly numRtsp As New NumericUpDown With {.Minimum = 1, .Maximum = 65535, .Value = 554}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly lstCanales As New ListBox
    Private ReadOnly foto As New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly chkFotoTicket As New CheckBox With {.Text = "Foto en cada ticket", .AutoSize = True}
    ''' <summary>
    ''' These ranges match the clamps in CargarConfig, so server values outside them are brought in
    ''' range instead of throwing when assigned.
    ''' </summary>
    Private ReadOnly numRetencion As New NumericUpDown With {.Minimum = 1, .Maximum = 3650}
    Private ReadOnly numAntes As New NumericUpDown With {.Minimum = 0, .Maximum = 3600}
    Private ReadOnly numDespues As New NumericUpDown With {.Minimum = 0, .Maximum = 3600}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' grabadores is the last list read from the server, and actual is the recorder being edited
    ''' (an unsaved one has Id 0). config is the settings object that GuardarConfig sends back.
    ''' </summary>
    Private grabadores As New List(Of GrabadorDTO)
    Private actual As New GrabadorDTO
    Private config As ConfigVideoDTO

    Public Sub New()
        Text = "Grabadores de video"
        Width = 1280
        Height = 760
        StartPosition = FormStartPosition.CenterScreen

        ' Each tuple is (column name, header text, width), and the values added in Cargar follow
        ' the same column order.
        For Each c In {("Nombre", "Grabador", 160), ("Marca", "Marca", 90), ("Host", "Host", 130), ("Activo", "Activo", 55), ("Modelo", "Modelo", 110)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.SetBounds(20, 20, 560, 460)
        Dim datos As New GroupBox With {.Text = "Grabador", .Left = 600, .Top = 14, .Width = 650, .Height = 200}
        UiHelpers.AgregarCampo(datos, "Nombre", 12, 30, txtNombre, 180)
        UiHelpers.AgregarCampo(datos, "Marca", 12, 64, cboMarca, 180)
        UiHelpers.AgregarCampo(datos, "Tipo", 12, 98, cboTipo, 180)
        UiHelpers.AgregarCampo(datos, "Host", 12, 132, txtHost, 180)
        UiHelpers.AgregarCampo(datos, "Puerto HTTP", 330, 30, numHttp, 90)
        UiHelpers.AgregarCampo(datos, "Puerto RTSP", 330, 64, numRtsp, 90)
        UiHelpers.AgregarCampo(datos, "Usuario", 330, 98, txtUsuario, 180)
        UiHelpers.AgregarCampo(datos, "Clave nueva", 330, 132, txtClave, 180)
        chkActivo.SetBounds(112, 166, 100, 24)
        datos.Controls.Add(chkActivo)
        cboMarca.Items.AddRange({"HIKVISION", "DAHUA", "ONVIF"})
        cboTipo.Items.AddRange({"GRABADOR", "CAMARA"})
        ' Order matters because the handlers below attach by index, from 0 (Nuevo) to 5 (Poner en
        ' hora).
        Dim botones = {New Button With {.Text = "Nuevo"}, New Button With {.Text = "Guardar"}, New Button With {.Text = "Eliminar"},
                       New Button With {.Text = "Probar"}, New Button With {.Text = "Reloj"}, New Button With {.Text = "Poner en hora"}}
        For i = 0 To botones.Length - 1
            ' Buttons sit 108 px apart, so button 5 starts at 600 + 5*108 = 1140 and ends at 1242.
            botones(i).SetBounds(600 + i * 108, 222, 102, 32)
        Next
        lstCanales.SetBounds(600, 264, 200, 216)
        foto.SetBounds(810, 264, 440, 216)
        Dim modulo As New GroupBox With {.Text = "Configuracion del video", .Left = 20, .Top = 492, .Width = 560, .Height = 150}
        chkFotoTicket.SetBounds(12, 26, 220, 24)
        UiHelpers.AgregarCampo(modulo, "Dias que se guardan", 12, 60, numRetencion, 80)
        UiHelpers.AgregarCampo(modulo, "Segundos antes", 12, 94, numAntes, 80)
        UiHelpers.AgregarCampo(modulo, "Segundos despues", 290, 94, numDespues, 80)
        Dim btnConfig As New Button With {.Text = "Guardar configuracion", .Left = 330, .Top = 20, .Width = 200, .Height = 32}
        modulo.Controls.AddRange({chkFotoTicket, btnConfig})
        lblEstado.SetBounds(600, 492, 650, 150)
        Controls.AddRange({grid, datos, lstCanales, foto, modulo, lblEstado})
        Controls.AddRange(botones)
        ' Nuevo only shows a blank DTO. With Id 0 the channel list is cleared, and the action
        ' buttons refuse to act until the recorder is saved.
        AddHandler botones(0).Click, Sub() Mostrar(New GrabadorDTO())
        AddHandler botones(1).Click, AddressOf Guardar
        AddHandler botones(2).Click, AddressOf Eliminar
        ' Probar shows the server's reply text in green; any exception is caught by ConElegido and
        ' shown in red.
        AddHandler botones(3).Click, Sub() ConElegido(Sub(id) Avisar(ClienteApi.ProbarGrabadorVideo(id), True))
        AddHandler botones(4).Click, Sub() ConElegido(Sub(id) MostrarReloj(ClienteApi.ObtenerRelojGrabador(id)))
        AddHandler botones(5).Click, Sub() ConElegido(Sub(id) MostrarReloj(ClienteApi.SincronizarRelojGrabador(id)))
        AddHandler btnConfig.Click, AddressOf GuardarConfig
        AddHandler grid.SelectionChanged, AddressOf Elegir
        AddHandler lstCanales.SelectedIndexChanged, AddressOf VerFoto

        ' Startup order is: load the list, show a blank editor, then read the module settings.
        Cargar()
        Mostrar(New GrabadorDTO())
        CargarConfig()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Reloads the list. SelectionChanged is detached while rows are rebuilt, so clearing and
    ''' adding rows does not run Elegir against a half-filled grid, and ClearSelection leaves
    ''' nothing selected before the handler is reattached.
    ''' </summary>
    Private Sub Cargar()
        Try
            grabadores = ClienteApi.ObtenerGrabadoresVideo()
            RemoveHandler grid.SelectionChanged, AddressOf Elegir
            grid.Rows.Clear()
            For Each g In grabadores
                grid.Rows.Add(g.Nombre, g.Marca, g.Host, If(g.Activo, "Si", "No"), g.Modelo)
            Next
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf Elegir
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub CargarConfig()
        Try
            ' A null response falls back to a default ConfigVideoDTO. Each value is then clamped
            ' into its control's range; for example, RetencionDias 0 shows as 1 and 5000 shows as
            ' 3650.
            config = If(ClienteApi.ObtenerConfigVideo(), New ConfigVideoDTO())
            chkFotoTicket.Checked = config.FotoTicket
            numRetencion.Value = Math.Max(1, Math.Min(3650, config.RetencionDias))
            numAntes.Value = Math.Max(0, Math.Min(3600, config.VideoAntesSegundos))
            numDespues.Value = Math.Max(0, Math.Min(3600, config.VideoDespuesSegundos))
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the picked recorder first, so actual is set before its Id is used to fetch the
    ''' channels. Each channel is wrapped in ElementoCanal for display.
    ''' </summary>
    Private Sub Elegir(sender As Object, e As EventArgs)
        If grid.SelectedRows.Count = 0 Then Return
        Mostrar(grabadores(grid.SelectedRows(0).Index))
        Try
            lstCanales.Items.Clear()
            For Each c In ClienteApi.ObtenerCanalesGrabador(actual.Id)
                lstCanales.Items.Add(New ElementoCanal(c))
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Mostrar(g As GrabadorDTO)
        actual = g
        ' Any Tipo other than "CAMARA", including an empty one, is shown as GRABADOR. cboMarca is
        ' editable, so a brand outside the three listed stays as typed text.
        txtNombre.Text = g.Nombre : cboMarca.Text = g.Marca : cboTipo.SelectedItem = If(g.Tipo = "CAMARA", "CAMARA", "GRABADOR")
        ' Ports below 1, such as 0, are shown as 1 because the controls reject smaller values.
        txtHost.Text = g.Host : numHttp.Value = Math.Max(1, g.PuertoHttp) : numRtsp.Value = Math.Max(1, g.PuertoRtsp)
        ' The stored password is never shown; the field only takes a new one, and the status line
        ' says whether one is already saved.
        txtUsuario.Text = g.Usuario : txtClave.Clear() : chkActivo.Checked = g.Activo
        ' For a saved recorder the channel list is left for Elegir to refill.
        If g.Id = 0 Then lstCanales.Items.Clear()
        foto.Image = Nothing
        lblEstado.Text = If(g.Id = 0, "", $"{g.Modelo} {g.Serie}  Clave guardada: {If(g.TieneClave, "si", "no")}")
        lblEstado.ForeColor = SystemColors.ControlText
    End Sub

    ''' <summary>
    ''' Runs an action on the current recorder only when it has a server Id. Anything the action
    ''' throws is shown in the status label instead of propagating.
    ''' </summary>
    Private Sub ConElegido(accion As Action(Of Integer))
        If actual.Id = 0 Then
            Avisar("Elige un grabador guardado.", False)
            Return
        End If
        Try
            accion(actual.Id)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub MostrarReloj(r As RelojGrabadorDTO)
        ' Shows the recorder's time, zone and mode, then the server time with the offset, then the
        ' message; the text is green when r.Ok and red otherwise.
        Avisar($"Grabador: {r.HoraGrabador} ({r.ZonaHoraria}, {r.Modo}){Environment.NewLine}Servidor: {r.HoraServidor:G}   Desfase: {r.DesfaseSegundos} s{Environment.NewLine}{r.Mensaje}", r.Ok)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Name and host are required, and blank or whitespace-only values stop the save.
        If txtNombre.Text.Trim() = "" OrElse txtHost.Text.Trim() = "" Then
            Avisar("El grabador necesita nombre y host.", False)
            Return
        End If
        ' The edits are written into actual itself, which for an existing recorder is the element
        ' held in grabadores. The brand is trimmed and uppercased, so " dahua" becomes "DAHUA".
        actual.Nombre = txtNombre.Text.Trim() : actual.Marca = cboMarca.Text.Trim().ToUpperInvariant() : actual.Tipo = CStr(cboTipo.SelectedItem)
        actual.Host = txtHost.Text.Trim() : actual.PuertoHttp = CInt(numHttp.Value) : actual.PuertoRtsp = CInt(numRtsp.Value)
        ' Clave carries whatever was typed in Clave nueva, and is empty when nothing was entered.
        actual.Usuario = txtUsuario.Text.Trim() : actual.Clave = txtClave.Text : actual.Activo = chkActivo.Checked
        Try
            ' The server returns the recorder's Id. After reloading, the fresh copy with that Id
            ' is shown, so the editor holds the stored values and the new Id.
            Dim id = ClienteApi.GuardarGrabadorVideo(actual)
            Cargar()
            Dim guardado = grabadores.FirstOrDefault(Function(g) g.Id = id)
            If guardado IsNot Nothing Then Mostrar(guardado)
            Avisar("Grabador guardado.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' After deleting, the list is reloaded and the editor is reset to a blank recorder, so
        ' actual no longer holds the removed Id.
        ConElegido(Sub(id)
                       ClienteApi.EliminarGrabadorVideo(id)
                       Cargar()
                       Mostrar(New GrabadorDTO())
                       Avisar("Grabador eliminado.", True)
                   End Sub)
    End Sub

    Private Sub VerFoto(sender As Object, e As EventArgs)
        Dim c = TryCast(lstCanales.SelectedItem, ElementoCanal)
        If c Is Nothing Then Return
        ConElegido(Sub(id)
                       ' c.Canal.Canal is the channel number sent to the server. Image.FromStream
                       ' needs its stream open while the image lives, so the decoded image is
                       ' copied into a new Bitmap that outlives both Using blocks.
                       Using ms As New MemoryStream(ClienteApi.FotoCanalGrabador(id, c.Canal.Canal))
                           Using decodificada = Image.FromStream(ms)
                               foto.Image = New Bitmap(decodificada)
                           End Using
                       End Using
                   End Sub)
    End Sub

    Private Sub GuardarConfig(sender As Object, e As EventArgs)
        ' config is still Nothing if CargarConfig failed, so a fresh object is created and the
        ' save still goes through.
        If config Is Nothing Then config = New ConfigVideoDTO()
        config.FotoTicket = chkFotoTicket.Checked
        ' The control values are already within their ranges, so these Decimal-to-Integer
        ' conversions cannot overflow.
        config.RetencionDias = CInt(numRetencion.Value)
        config.VideoAntesSegundos = CInt(numAntes.Value)
        config.VideoDespuesSegundos = CInt(numDespues.Value)
        Try
            ClienteApi.GuardarConfigVideo(config)
            Avisar("Configuracion del video guardada.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Shared status line that is green for success and red for failure; Mostrar resets the
        ' colour to normal text.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Wraps a channel so the ListBox shows it through ToString while VerFoto still has the DTO.
    ''' </summary>
    Private NotInheritable Class ElementoCanal
        Public ReadOnly Canal As VideoPos.CanalDTO
        Public Sub New(c As VideoPos.CanalDTO)
            Canal = c
        End Sub
        Public Overrides Function ToString() As String
            ' For example, channel 3 named Entrada and disabled shows as "3. Entrada (apagado)".
            Return $"{Canal.Canal}. {Canal.Nombre}{If(Canal.Habilitado, "", " (apagado)")}"
        End Function
    End Class
End Class
