''' <summary>
''' Credenciales de los adquirentes del cobro integrado con terminal: por cada uno, su token (se guarda
''' cifrado en el servidor y no se muestra; en blanco conserva el guardado), la url de aviso (webhook) y si
''' esta activo. Lee y guarda en /api/terminal/credenciales.
''' </summary>
Public Class CredencialesTerminalForm
    Inherits Form

    Private ReadOnly cboProveedor As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The token is masked and never filled from the server. Mostrar clears it on every change of
    ''' adquirente, so a blank box on save is how the user leaves the stored token alone.
    ''' </summary>
    Private ReadOnly txtToken As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtWebhook As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo"}
    Private ReadOnly lblToken As New Label
    Private ReadOnly lblEstado As New Label

    ''' <summary>
    ''' Holds the list from the last Cargar. Mostrar and Guardar look up entries in it by the
    ''' Proveedor text shown in the combo, and each Cargar replaces it.
    ''' </summary>
    Private credenciales As New List(Of CredencialTerminalDTO)

    Public Sub New()
        Text = "Credenciales del adquirente"
        Width = 520
        Height = 300
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False

        UiHelpers.AgregarCampo(Me, "Adquirente", 20, 20, cboProveedor, 220, 24, 90)
        UiHelpers.AgregarCampo(Me, "Token", 20, 54, txtToken, 360, 24, 90)
        lblToken.SetBounds(110, 80, 380, 20)
        UiHelpers.AgregarCampo(Me, "Webhook", 20, 104, txtWebhook, 360, 24, 90)
        chkActivo.SetBounds(110, 136, 100, 24)
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 260, .Top = 170, .Width = 110, .Height = 32}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 380, .Top = 170, .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel}
        lblEstado.SetBounds(20, 210, 470, 40)
        Controls.AddRange({lblToken, chkActivo, btnGuardar, btnCerrar, lblEstado})
        CancelButton = btnCerrar
        ' Each selection change, including the one Cargar makes by setting SelectedIndex, refills
        ' the token, webhook and activo fields from that adquirente's entry.
        AddHandler cboProveedor.SelectedIndexChanged, Sub() Mostrar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' The current name is kept so that the same adquirente stays selected when Guardar
            ' reloads. On the first load the text is empty, IndexOf gives -1, and Math.Max turns
            ' that into 0, the first adquirente.
            Dim elegido = cboProveedor.Text
            credenciales = ClienteApi.ObtenerCredencialesTerminal()
            cboProveedor.Items.Clear()
            For Each c In credenciales
                cboProveedor.Items.Add(c.Proveedor)
            Next
            ' With no adquirentes nothing is selected, so Mostrar never runs and the fields stay
            ' empty.
            If cboProveedor.Items.Count = 0 Then Avisar("No hay adquirentes de cobro integrado.", False) : Return
            cboProveedor.SelectedIndex = Math.Max(0, cboProveedor.Items.IndexOf(elegido))
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Mostrar()
        ' The match is by provider name. With duplicate names, the first one in the server's list
        ' wins.
        Dim c = credenciales.FirstOrDefault(Function(x) x.Proveedor = cboProveedor.Text)
        If c Is Nothing Then Return
        txtToken.Clear()
        txtWebhook.Text = c.WebhookUrl
        chkActivo.Checked = c.Activo
        lblToken.Text = If(c.TieneToken, "Tiene token guardado (en blanco se conserva).", "Sin token guardado.")
    End Sub

    Private Sub Guardar()
        If cboProveedor.SelectedIndex < 0 Then Avisar("Elige el adquirente.", False) : Return
        Dim c = credenciales.FirstOrDefault(Function(x) x.Proveedor = cboProveedor.Text)
        ' To be active, a token must be typed now or already stored. For example, a new adquirente
        ' with TieneToken false, Activo checked and a blank token gets this warning and nothing is
        ' sent.
        If chkActivo.Checked AndAlso txtToken.Text.Trim() = "" AndAlso (c Is Nothing OrElse Not c.TieneToken) Then
            Avisar("Para activarlo escribe el token del adquirente.", False) : Return
        End If
        Try
            ' A blank token is sent as an empty string after Trim. The webhook is trimmed too.
            ClienteApi.GuardarCredencialTerminal(cboProveedor.Text, txtToken.Text.Trim(), txtWebhook.Text.Trim(), chkActivo.Checked)
            ' Reloading refreshes TieneToken, so lblToken shows the stored state after the save.
            Cargar()
            Avisar("Credencial guardada.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green for success, red for errors and warnings.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
