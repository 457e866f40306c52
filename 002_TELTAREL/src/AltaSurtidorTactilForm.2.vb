''' <summary>
''' Alta mínima de surtidor para el tactil: solo el NOMBRE. La clave la pone el sistema
''' y el alta queda registrada en la bitacora, asi que en caja no se le pregunta al usuario.
''' Se da de alta para la sucursal elegida y con acceso a todas las sucursales; lo que cada
''' sucursal realmente activa se ajusta despues en Punto de venta > Surtidores.
''' </summary>
Public Class AltaSurtidorTactilForm
    Implements IFormModoAlta

    Private ReadOnly sucursalId As Integer
    Private campoIdGuardado As Integer

    ''' <summary>Id del surtidor creado; 0 si no se ha guardado.</summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormModoAlta.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta 'No aplica en este formulario
    End Sub

    Public Sub New()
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
        ' The fonts and colors below come after the theme so they override it.
        TemaVisual.AplicarTema(Me)

        txtNombre.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        btnGuardar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnGuardar.BackColor = Color.FromArgb(0, 150, 60)
        btnGuardar.ForeColor = Color.White
        btnGuardar.FlatStyle = FlatStyle.Flat

        ' Foco en el nombre al abrir (el tactil esta anclado a txtNombre).
        AddHandler Shown, Sub() txtNombre.Focus()
    End Sub

    Private Sub Construir()
        Dim etiquetaFont As New Font("Segoe UI", 12, FontStyle.Bold)

        ' Teclado TACTIL de letras, anclado al nombre.
        Dim teclado As New TecladoTactil(ModoTeclado.Letras) With {
            .Left = 20, .Top = 96, .TextoAsociado = txtNombre
        }

        Controls.Add(New Label() With {
            .Text = "Nombre del surtidor",
            .Left = 20, .Top = 16, .Width = 400, .Font = etiquetaFont
        })

        ' Width follows the keyboard, so it is created first; each later control is placed below
        ' the previous one's Bottom.
        txtNombre.SetBounds(20, 42, teclado.Width, 44)
        txtNombre.CharacterCasing = CharacterCasing.Upper
        Controls.Add(txtNombre)
        Controls.Add(teclado)
        AddHandler teclado.EnterPresionado, AddressOf GuardarDesdeTeclado

        lblAviso.SetBounds(20, teclado.Bottom + 14, teclado.Width, 44)
        lblAviso.Text = "La clave la pone el sistema. Se da de alta para esta sucursal y visible en todas;" &
                        Environment.NewLine & "eso se ajusta despues en Punto de venta > Surtidores."
        lblAviso.ForeColor = Color.DimGray
        Controls.Add(lblAviso)

        btnGuardar.SetBounds(20, lblAviso.Bottom + 10, teclado.Width, 70)
        Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar

        ' Enter fisico (teclado de PC) = Guardar.
        AcceptButton = btnGuardar
        ClientSize = New Size(teclado.Right + 20, btnGuardar.Bottom + 16)
    End Sub

    Private Sub GuardarDesdeTeclado()
        Guardar(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim nombre = txtNombre.Text.Trim()
        ' Names under 3 characters after trimming are rejected, including blank ones.
        If nombre.Length < 3 Then
            MessageBox.Show("Escribe el nombre del surtidor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return
        End If

        Try
            ' Activo + accesible en esta sucursal y en todas.
            Dim surtidor As New SurtidorDTO With {
                .Nombre = nombre,
                .SucursalId = sucursalId,
                .AccesoTodasSucursales = True,
                .Activo = True
            }
            ' With no open session for this user and branch, idSesion is Nothing and the pump is
            ' saved without a session id.
            Dim idSesion = ClienteApi.ObtenerSesionAbiertaDelUsuario(sucursalId, Sesion.UsuarioActualID)?.Id
            ' The pump is saved before the log entry so the entry carries the new id. If this call
            ' throws, nothing is logged, IdGuardado keeps its old value and the form stays open.
            If campoIdGuardado = 0 Then campoIdGuardado = ClienteApi.GuardarSurtidor(surtidor, idSesion)
            ' If only this call throws, the pump is already saved and IdGuardado holds its id, yet
            ' the form stays open showing the error; a retry then skips the save.
            ClienteApi.RegistrarBitacora("CREAR", "surtidores", campoIdGuardado.ToString(), nombre & " (alta rapida en caja)")
            ' OK tells the caller that IdGuardado holds the new id.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el surtidor: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
