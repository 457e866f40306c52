''' <summary>
''' Soporte remoto: si esta encendido y con que modo se entra (ver o controlar), y los equipos cuya
''' pantalla se puede abrir (los que se reportan solos y los capturados aqui con su host, puerto VNC y
''' clave). Lee y guarda en /api/soporte/config y /api/soporte/equipos; "Abrir pantalla" pide un
''' boleto (/api/soporte/boleto) y da la direccion del puente para el visor VNC por websocket.
''' </summary>
Public Class SoporteRemotoForm
    Inherits Form

    Private ReadOnly chkActivo As New CheckBox With {.Text = "Soporte remoto encendido", .AutoSize = True}
    Private ReadOnly cboModo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly txtNombre As New TextBox, txtHost As New TextBox, txtClave As New TextBox With {.UseSystemPasswordChar = True}
    ''' <summary>
    ''' The range covers valid TCP ports, and 5900 is the starting value for a new device.
    ''' </summary>
    Private ReadOnly numPuerto As New NumericUpDown With {.Minimum = 1, .Maximum = 65535, .Value = 5900}
    Private ReadOnly chkEquipoActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly chkControl As New CheckBox With {.Text = "Con control (teclado y raton)", .AutoSize = True}
    Private ReadOnly txtUrl As New TextBox With {.ReadOnly = True}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Filled from the config in Mostrar. A grid row's index equals its position in this list.
    ''' </summary>
    Private equipos As New List(Of SoporteEquipoDTO)
    ''' <summary>
    ''' Id of the device in the editor. 0 means a new, unsaved device, and deleting, viewing the key
    ''' and opening the screen refuse to act on it.
    ''' </summary>
    Private equipoId As Integer

    Public Sub New()
        Text = "Soporte remoto"
        Width = 1100
        Height = 640
        StartPosition = FormStartPosition.CenterScreen

        chkActivo.SetBounds(20, 16, 240, 24)
        ' The mode list. Mostrar maps any configured mode other than "CONTROL" to "VER".
        cboModo.Items.AddRange({"VER", "CONTROL"})
        UiHelpers.AgregarCampo(Me, "Modo al entrar", 280, 18, cboModo, 120)
        Dim btnConfig As New Button With {.Text = "Guardar", .Left = 530, .Top = 12, .Width = 110, .Height = 30}
        For Each c In {("Nombre", "Equipo", 180), ("Host", "Host", 160), ("Puerto", "Puerto", 70), ("Clave", "Clave", 60), ("Activo", "Activo", 60), ("Reportado", "Se reporto solo", 110)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.SetBounds(20, 52, 660, 520)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Equipo", .Left = 700, .Top = 46, .Width = 370, .Height = 220}
        UiHelpers.AgregarCampo(datos, "Nombre", 12, 30, txtNombre, 220)
        UiHelpers.AgregarCampo(datos, "Host", 12, 64, txtHost, 220)
        UiHelpers.AgregarCampo(datos, "Puerto VNC", 12, 98, numPuerto, 90)
        UiHelpers.AgregarCampo(datos, "Clave nueva", 12, 132, txtClave, 220)
        chkEquipoActivo.SetBounds(112, 168, 100, 24)
        datos.Controls.Add(chkEquipoActivo)
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 700, .Top = 276, .Width = 85, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 792, .Top = 276, .Width = 85, .Height = 32}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Left = 884, .Top = 276, .Width = 85, .Height = 32}
        Dim btnClave As New Button With {.Text = "Ver clave", .Left = 976, .Top = 276, .Width = 94, .Height = 32}
        chkControl.SetBounds(700, 322, 260, 24)
        Dim btnAbrir As New Button With {.Text = "Abrir pantalla", .Left = 700, .Top = 352, .Width = 160, .Height = 34}
        txtUrl.SetBounds(700, 396, 370, 24)
        lblEstado.SetBounds(700, 430, 370, 110)
        Controls.AddRange({chkActivo, btnConfig, grid, datos, btnNuevo, btnGuardar, btnEliminar, btnClave, chkControl, btnAbrir, txtUrl, lblEstado})
        AddHandler btnConfig.Click, AddressOf GuardarConfig
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf GuardarEquipo
        AddHandler btnEliminar.Click, AddressOf EliminarEquipo
        AddHandler btnClave.Click, AddressOf VerClave
        AddHandler btnAbrir.Click, AddressOf AbrirPantalla
        AddHandler grid.SelectionChanged, AddressOf Elegir

        ' Loads, then clears the editor, so it starts on a new device with port 5900 and Activo
        ' checked.
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            Mostrar(ClienteApi.ObtenerSoporteConfig())
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Mostrar(cfg As SoporteConfigDTO)
        If cfg Is Nothing Then Return
        chkActivo.Checked = cfg.Activo
        cboModo.SelectedItem = If(cfg.ModoInicial = "CONTROL", "CONTROL", "VER")
        ' The control box starts from the configured entry mode, but the user can change it each
        ' time a screen is opened.
        chkControl.Checked = cfg.ModoInicial = "CONTROL"
        equipos = If(cfg.Equipos, New List(Of SoporteEquipoDTO)())
        ' The handler is detached while rows are rebuilt, so clearing and adding rows does not run
        ' Elegir against a partly filled grid. It is reattached after ClearSelection, so the
        ' reload loads no device into the editor.
        RemoveHandler grid.SelectionChanged, AddressOf Elegir
        grid.Rows.Clear()
        For Each e In equipos
            ' The Clave column shows only whether a key exists, never the key itself.
            grid.Rows.Add(e.Nombre, e.Host, e.Puerto, If(e.TieneClave, "Si", "No"), If(e.Activo, "Si", "No"), If(e.Reportado, "Si", "No"))
        Next
        grid.ClearSelection()
        AddHandler grid.SelectionChanged, AddressOf Elegir
    End Sub

    Private Function Elegido() As SoporteEquipoDTO
        If grid.SelectedRows.Count = 0 Then Return Nothing
        ' The selected row index is used directly as the position in equipos.
        Return equipos(grid.SelectedRows(0).Index)
    End Function

    Private Sub Elegir(sender As Object, e As EventArgs)
        Dim eq = Elegido()
        If eq Is Nothing Then Return
        ' Copies the device into the editor. The key box is emptied because the stored key is not
        ' loaded here.
        equipoId = eq.Id
        txtNombre.Text = eq.Nombre
        txtHost.Text = eq.Host
        ' NumericUpDown throws when Value falls outside its range, so the stored port is clamped.
        ' For example, 0 becomes 1 and 70000 becomes 65535.
        numPuerto.Value = Math.Max(1, Math.Min(65535, eq.Puerto))
        txtClave.Clear()
        chkEquipoActivo.Checked = eq.Activo
        lblEstado.Text = ""
    End Sub

    Private Sub Limpiar()
        ' Returns the editor to "new device", so the next save creates a device instead of
        ' updating one.
        equipoId = 0
        txtNombre.Clear() : txtHost.Clear() : txtClave.Clear()
        numPuerto.Value = 5900
        chkEquipoActivo.Checked = True
        lblEstado.Text = ""
    End Sub

    Private Sub GuardarConfig(sender As Object, e As EventArgs)
        Try
            ' The server returns the saved config, which is redisplayed together with its device
            ' list.
            Mostrar(ClienteApi.GuardarSoporteConfig(chkActivo.Checked, CStr(cboModo.SelectedItem)))
            Avisar("Configuracion del soporte guardada.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub GuardarEquipo(sender As Object, e As EventArgs)
        ' Name and host are required; the port always has a value.
        If txtNombre.Text.Trim() = "" OrElse txtHost.Text.Trim() = "" Then
            Avisar("El equipo necesita nombre y host.", False)
            Return
        End If
        Try
            ' Sends Id 0 for a new device. Keeping the returned id means a second Guardar updates
            ' the same device. An empty key box sends Nothing instead of an empty key.
            equipoId = ClienteApi.GuardarSoporteEquipo(New GuardarSoporteEquipoDTO With {
                .Id = equipoId, .Nombre = txtNombre.Text.Trim(), .Host = txtHost.Text.Trim(), .Puerto = CInt(numPuerto.Value),
                .Clave = If(txtClave.Text = "", Nothing, txtClave.Text), .Activo = chkEquipoActivo.Checked})
            ' The reload clears the grid selection, but the editor and equipoId keep the saved
            ' device.
            Cargar()
            Avisar("Equipo guardado.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub EliminarEquipo(sender As Object, e As EventArgs)
        If equipoId = 0 Then
            Avisar("Elige el equipo que quieres eliminar.", False)
            Return
        End If
        Try
            ClienteApi.EliminarSoporteEquipo(equipoId)
            ' Limpiar runs first, so the removed id is not left in equipoId for later actions.
            Limpiar()
            Cargar()
            Avisar("Equipo eliminado.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub VerClave(sender As Object, e As EventArgs)
        If equipoId = 0 Then
            Avisar("Elige el equipo cuya clave quieres ver.", False)
            Return
        End If
        Try
            ' The reply names the device and its key. An empty or missing key is shown as "(sin
            ' clave)".
            Dim c = ClienteApi.ObtenerClaveSoporte(equipoId)
            Avisar($"{c?.Equipo}: {If(String.IsNullOrEmpty(c?.Clave), "(sin clave)", c.Clave)}", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub AbrirPantalla(sender As Object, e As EventArgs)
        If equipoId = 0 Then
            Avisar("Elige el equipo cuya pantalla quieres abrir.", False)
            Return
        End If
        Try
            ' The ticket is requested in control mode when the box is checked. The message reports
            ' the mode the server returns.
            Dim b = ClienteApi.PedirBoletoSoporte(equipoId, chkControl.Checked)
            txtUrl.Text = ClienteApi.UrlPantallaSoporte(b.Boleto)
            ' Copying to the clipboard may fail; the address stays visible in txtUrl either way.
            Try : Clipboard.SetText(txtUrl.Text) : Catch : End Try
            Avisar($"Boleto para {b.Equipo} en modo {If(b.Control, "CONTROL", "VER")}: abre la direccion (ya copiada) en el visor VNC por websocket.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
