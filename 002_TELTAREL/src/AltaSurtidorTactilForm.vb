' A fixed dialog that creates a new pump record from a name typed on an on-screen letter keyboard.
' The constructor builds the layout, applies the theme, and then sets its own fonts and colors on
' the name box and save button. Both the keyboard's Enter key and the save button lead to one save
' routine. That routine checks the name, creates the record through the API with the user's open
' session for the branch, logs the creation and closes with OK. Callers can then read the new id
' from IdGuardado.
Partial Public Class AltaSurtidorTactilForm
    Inherits Form
    Implements IFormModoAlta

    Private ReadOnly sucursalId As Integer
    ''' <summary>
    ''' Stays 0 until the API returns an id, so Guardar treats 0 as "not saved yet".
    ''' </summary>
    Private campoIdGuardado As Integer

    Public ReadOnly Property IdGuardado As Integer
        Get
            Return campoIdGuardado
        End Get
    End Property

    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
    End Sub

    Public Sub New()
        ' Uses the session's main branch when the caller gives no branch.
        Me.New(Sesion.SucursalPrincipalID)
    End Sub

    Public Sub New(sucursalId As Integer)
        Me.sucursalId = sucursalId
        Text = "Nuevo surtidor"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir()
        ' The font and color settings below come after the theme, so they are the values that
        ' remain.
        TemaVisual.AplicarTema(Me)
        txtNombre.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        btnGuardar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnGuardar.BackColor = Color.FromArgb(0, 150, 60)
        btnGuardar.ForeColor = Color.White
        btnGuardar.FlatStyle = FlatStyle.Flat
        ' Focus is set on Shown because a control on a form that is not yet visible cannot take
        ' focus.
        AddHandler Shown, Sub() txtNombre.Focus()
    End Sub

    Private Sub Construir()
        Dim fEtq As New Font("Segoe UI", 12, FontStyle.Bold)
        Dim teclado As New TecladoTactil(ModoTeclado.Letras) With {
            .Left = 20, .Top = 96, .TextoAsociado = txtNombre}

        Controls.Add(New Label With {.Text = "Nombre del surtidor", .Left = 20, .Top = 16, .Width = 400, .Font = fEtq})
        ' The name box, notice and button all take the keyboard's width, so the keyboard must be
        ' created before them.
        txtNombre.SetBounds(20, 42, teclado.Width, 44)
        txtNombre.CharacterCasing = CharacterCasing.Upper
        Controls.Add(txtNombre)

        Controls.Add(teclado)
        AddHandler teclado.EnterPresionado, AddressOf GuardarDesdeTeclado

        lblAviso.SetBounds(20, teclado.Bottom + 14, teclado.Width, 44)
        lblAviso.Text = "La clave la pone el sistema. Se da de alta para esta sucursal y visible en todas;" & Environment.NewLine &
            "eso se ajusta despues en Punto de venta > Surtidores."
        lblAviso.ForeColor = Color.DimGray
        Controls.Add(lblAviso)

        btnGuardar.SetBounds(20, lblAviso.Bottom + 10, teclado.Width, 70)
        Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar
        AcceptButton = btnGuardar
        ' The added 20 matches the left margin of 20, so the content sits centered between equal
        ' side margins.
        ClientSize = New Size(teclado.Right + 20, btnGuardar.Bottom + 16)
    End Sub

    Private Sub GuardarDesdeTeclado()
        ' Called with no sender, since nothing in Guardar reads it.
        Guardar(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim nombre = txtNombre.Text.Trim()
        ' Rejects trimmed names under three characters, such as "AB", and keeps the dialog open.
        If nombre.Length < 3 Then
            MessageBox.Show("Escribe el nombre del surtidor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return
        End If
        Try
            If campoIdGuardado = 0 Then
                ' The ?. passes Nothing when the user has no open session in this branch, and
                ' every pump saved here is active and visible in all branches.
                campoIdGuardado = ClienteApi.GuardarSurtidor(New SurtidorDTO With {
                    .Nombre = nombre,
                    .SucursalId = sucursalId,
                    .AccesoTodasSucursales = True,
                    .Activo = True}, ClienteApi.ObtenerSesionAbiertaDelUsuario(sucursalId, Sesion.UsuarioActualID)?.Id)
            End If
            ' Runs only after a successful save. If it throws, the Catch reports the error and the
            ' form stays open, though campoIdGuardado already holds the new id, so a retry skips the save.
            ClienteApi.RegistrarBitacora("CREAR", "surtidores", campoIdGuardado.ToString,
                nombre & " (alta rapida en caja)")
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el surtidor: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
