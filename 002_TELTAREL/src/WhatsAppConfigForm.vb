' Edits the active company's WhatsApp settings through ClienteApi and shows the outcome of each
' action in one status label. The constructor builds a fixed layout, wires the three buttons and
' then calls Cargar, which fills the controls from the server's configuration object and the list
' of templates. Guardar checks the form, copies the controls into that same object, sends it back
' and then reloads. Probar and EnviarPrueba call the server and pass its reply to Avisar. The
' secret text boxes start empty after every load, so they only hold what the user typed since
' then.
Imports WhatsAppPos

''' <summary>
''' Configuracion de WhatsApp de la empresa activa: el numero de Meta (phone number id, WABA,
''' token), el relevo del webhook, el horario y el tope diario de envios. Lee y guarda en
''' /api/whatsapp/config; "Probar conexion" y "Enviar prueba" usan /api/whatsapp/probar y
''' /api/whatsapp/enviar-prueba. El token, el app secret y la clave del relevo en blanco se conservan.
''' </summary>
Public Class WhatsAppConfigForm
    Inherits Form

    Private ReadOnly chkHabilitado As New CheckBox With {.Text = "WhatsApp habilitado para esta empresa", .AutoSize = True}
    Private ReadOnly txtPhoneNumberId As New TextBox
    Private ReadOnly txtWabaId As New TextBox
    Private ReadOnly txtToken As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtAppSecret As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtNumeroVisible As New TextBox
    Private ReadOnly txtLada As New TextBox
    Private ReadOnly txtVersionApi As New TextBox
    Private ReadOnly txtVerifyToken As New TextBox
    Private ReadOnly txtRelevoUrl As New TextBox
    Private ReadOnly txtRelevoClave As New TextBox With {.UseSystemPasswordChar = True}
    ''' <summary>
    ''' The start hour runs from 0 to 23 and the end hour from 1 to 24, so the widest window is 0 to
    ''' 24.
    ''' </summary>
    Private ReadOnly numHoraInicio As New NumericUpDown With {.Minimum = 0, .Maximum = 23}
    Private ReadOnly numHoraFin As New NumericUpDown With {.Minimum = 1, .Maximum = 24}
    Private ReadOnly chkDomingos As New CheckBox With {.Text = "Enviar en domingo", .AutoSize = True}
    Private ReadOnly numLimite As New NumericUpDown With {.Minimum = 1, .Maximum = 1000000}
    Private ReadOnly txtTelefonoPrueba As New TextBox
    Private ReadOnly cboPlantillaPrueba As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblResumen As New Label With {.AutoSize = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Holds the object from the last Cargar. Guardar overwrites the edited fields on this same
    ''' instance and sends it, so fields the form never edits keep the values that were loaded.
    ''' </summary>
    Private config As WhatsAppConfigDTO

    Public Sub New()
        Text = "TELTAREL - Configuracion de WhatsApp"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(820, 700)

        chkHabilitado.SetBounds(20, 14, 400, 24)
        Dim meta As New GroupBox With {.Text = "Cuenta de Meta", .Left = 20, .Top = 44, .Width = 380, .Height = 270}
        UiHelpers.AgregarCampo(meta, "Phone number id", 12, 30, txtPhoneNumberId, 200)
        UiHelpers.AgregarCampo(meta, "WABA id", 12, 64, txtWabaId, 200)
        UiHelpers.AgregarCampo(meta, "Token nuevo", 12, 98, txtToken, 200)
        UiHelpers.AgregarCampo(meta, "App secret nuevo", 12, 132, txtAppSecret, 200)
        UiHelpers.AgregarCampo(meta, "Numero visible", 12, 166, txtNumeroVisible, 200)
        UiHelpers.AgregarCampo(meta, "Lada pais", 12, 200, txtLada, 60)
        UiHelpers.AgregarCampo(meta, "Version API", 12, 234, txtVersionApi, 100)
        Dim relevo As New GroupBox With {.Text = "Webhook y relevo", .Left = 410, .Top = 44, .Width = 380, .Height = 130}
        UiHelpers.AgregarCampo(relevo, "Verify token", 12, 30, txtVerifyToken, 200)
        UiHelpers.AgregarCampo(relevo, "URL del relevo", 12, 64, txtRelevoUrl, 200)
        UiHelpers.AgregarCampo(relevo, "Clave nueva", 12, 98, txtRelevoClave, 200)
        Dim envio As New GroupBox With {.Text = "Horario de envio", .Left = 410, .Top = 180, .Width = 380, .Height = 134}
        UiHelpers.AgregarCampo(envio, "Desde la hora", 12, 30, numHoraInicio, 70)
        UiHelpers.AgregarCampo(envio, "Hasta la hora", 12, 64, numHoraFin, 70)
        UiHelpers.AgregarCampo(envio, "Tope diario", 12, 98, numLimite, 100)
        chkDomingos.SetBounds(230, 28, 140, 24)
        envio.Controls.Add(chkDomingos)
        lblResumen.SetBounds(20, 322, 770, 44)
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 20, .Top = 372, .Width = 140, .Height = 34}
        Dim btnProbar As New Button With {.Text = "Probar conexion", .Left = 170, .Top = 372, .Width = 160, .Height = 34}
        Dim prueba As New GroupBox With {.Text = "Mensaje de prueba", .Left = 20, .Top = 420, .Width = 770, .Height = 100}
        UiHelpers.AgregarCampo(prueba, "Telefono", 12, 30, txtTelefonoPrueba, 180)
        UiHelpers.AgregarCampo(prueba, "Plantilla", 12, 64, cboPlantillaPrueba, 320)
        Dim btnEnviar As New Button With {.Text = "Enviar prueba", .Left = 560, .Top = 24, .Width = 180, .Height = 34}
        prueba.Controls.Add(btnEnviar)
        lblEstado.SetBounds(20, 530, 770, 100)
        ' Every control has absolute coordinates, and the group boxes hold their own fields. The
        ' week's Sunday check box is added to the schedule box, to the right of the hour fields.
        Controls.AddRange({chkHabilitado, meta, relevo, envio, lblResumen, btnGuardar, btnProbar, prueba, lblEstado})
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnProbar.Click, AddressOf Probar
        AddHandler btnEnviar.Click, AddressOf EnviarPrueba

        ' Handlers are attached before loading, and the theme is applied after the controls exist
        ' and have their loaded values.
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            ' A null reply is replaced with an empty object so that the lines below and a later
            ' Guardar still have an object to use.
            config = If(ClienteApi.ObtenerConfigWhatsApp(), New WhatsAppConfigDTO())
            chkHabilitado.Checked = config.Habilitado
            txtPhoneNumberId.Text = config.PhoneNumberId
            txtWabaId.Text = config.WabaId
            txtNumeroVisible.Text = config.NumeroVisible
            txtLada.Text = config.LadaPais
            txtVersionApi.Text = config.VersionApi
            txtVerifyToken.Text = config.VerifyToken
            txtRelevoUrl.Text = config.RelevoUrl
            ' A NumericUpDown throws if Value falls outside its Minimum and Maximum, so server
            ' values are clamped first. For example, HoraInicio 30 becomes 23 and HoraFin 0
            ' becomes 1.
            numHoraInicio.Value = Math.Max(0, Math.Min(23, config.HoraInicio))
            numHoraFin.Value = Math.Max(1, Math.Min(24, config.HoraFin))
            ' Only the lower bound is applied here: a limit of 0 or a negative limit is shown as
            ' 1.
            numLimite.Value = Math.Max(1, config.LimiteDiario)
            chkDomingos.Checked = config.EnviarDomingos
            ' The stored secrets are never shown. The summary line below only reports whether each
            ' one exists.
            txtToken.Clear() : txtAppSecret.Clear() : txtRelevoClave.Clear()
            lblResumen.Text = $"Empresa: {config.EmpresaNombre}   Token: {If(config.TokenConfigurado, "guardado", "sin token")}   " &
                $"Clave del relevo: {If(config.RelevoClaveConfigurada, "guardada", "sin clave")}{Environment.NewLine}" &
                $"Enviados hoy: {config.EnviadosHoy}   En cola: {config.PendientesEnCola}   Bloqueados: {config.BloqueadosEnCola}"
            cboPlantillaPrueba.Items.Clear()
            ' Only active templates are offered, each wrapped so the list shows the name and keeps
            ' the id. The first one is preselected when any exist.
            For Each p In If(ClienteApi.ObtenerPlantillasWhatsApp(), New List(Of WhatsAppPlantillasPos.PlantillaDTO)())
                If p.Activa Then cboPlantillaPrueba.Items.Add(New OpcionPlantilla(p.Id, p.Nombre))
            Next
            If cboPlantillaPrueba.Items.Count > 0 Then cboPlantillaPrueba.SelectedIndex = 0
        Catch ex As Exception
            ' Any failure while loading, including one from the template request, is shown as a
            ' red status. The controls keep whatever values were set before the error.
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The end hour must be strictly later. For example, 9 to 9 is rejected, while 23 to 24 is
        ' accepted.
        If numHoraFin.Value <= numHoraInicio.Value Then
            Avisar("La hora final del horario de envio debe ser mayor que la inicial.", False)
            Return
        End If
        ' The id is only required when the service is being enabled. A disabled configuration can
        ' be saved without it.
        If chkHabilitado.Checked AndAlso txtPhoneNumberId.Text.Trim() = "" Then
            Avisar("Para habilitar WhatsApp captura el phone number id de Meta.", False)
            Return
        End If
        config.Habilitado = chkHabilitado.Checked
        config.PhoneNumberId = txtPhoneNumberId.Text.Trim()
        config.WabaId = txtWabaId.Text.Trim()
        config.NuevoToken = txtToken.Text.Trim()
        config.NumeroVisible = txtNumeroVisible.Text.Trim()
        config.LadaPais = txtLada.Text.Trim()
        config.VersionApi = txtVersionApi.Text.Trim()
        config.VerifyToken = txtVerifyToken.Text.Trim()
        config.RelevoUrl = txtRelevoUrl.Text.Trim()
        config.NuevaRelevoClave = txtRelevoClave.Text.Trim()
        config.HoraInicio = CInt(numHoraInicio.Value)
        config.HoraFin = CInt(numHoraFin.Value)
        config.EnviarDomingos = chkDomingos.Checked
        config.LimiteDiario = CInt(numLimite.Value)
        Try
            ' The app secret is passed as its own argument and not through the object.
            ClienteApi.GuardarConfigWhatsApp(config, txtAppSecret.Text.Trim())
            ' Reloading clears the secret boxes and refreshes the counters and "guardado" flags in
            ' the summary. The success message is set after the reload, so it replaces any message
            ' the reload itself wrote.
            Cargar()
            Avisar("Configuracion de WhatsApp guardada.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Probar(sender As Object, e As EventArgs)
        Try
            ' The token typed in the box, which is empty unless the user just entered one, is sent
            ' along with the test.
            Dim r = ClienteApi.ProbarWhatsApp(txtToken.Text.Trim())
            ' A null reply counts as a failure and shows an empty red message.
            Avisar(If(r?.Mensaje, ""), r IsNot Nothing AndAlso r.Exito)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub EnviarPrueba(sender As Object, e As EventArgs)
        Dim plantilla = TryCast(cboPlantillaPrueba.SelectedItem, OpcionPlantilla)
        ' Both a phone number and a selected template are required before the server is called.
        ' SelectedItem is null when the list had no active templates.
        If txtTelefonoPrueba.Text.Trim() = "" OrElse plantilla Is Nothing Then
            Avisar("Para la prueba captura un telefono y elige una plantilla.", False)
            Return
        End If
        Try
            Dim r = ClienteApi.EnviarPruebaWhatsApp(txtTelefonoPrueba.Text.Trim(), plantilla.Id)
            Avisar(If(r?.Mensaje, ""), r IsNot Nothing AndAlso r.Exito)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Every action reports through this one label: green when bien is true, red otherwise. Each
    ''' call replaces the previous text.
    ''' </summary>
    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' The ComboBox shows an item by calling its ToString, so the user sees the name, while
    ''' EnviarPrueba reads Id from the selected item.
    ''' </summary>
    Private NotInheritable Class OpcionPlantilla
        Public ReadOnly Id As Integer
        Private ReadOnly nombre As String
        Public Sub New(id As Integer, nombre As String)
            Me.Id = id
            Me.nombre = nombre
        End Sub
        Public Overrides Function ToString() As String
            Return nombre
        End Function
    End Class
End Class
