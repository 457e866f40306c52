''' <summary>
''' Alta rapida de proveedor desde la caja. El alta es MINIMA: solo el nombre
''' es obligatorio; el RFC, el limite de credito y los dias de credito se ponen
''' si los hay, y los datos fiscales completos se capturan despues en Proveedores.
''' </summary>
Partial Public Class AltaProveedorTactilForm
    Implements IFormModoAlta

#Region "Estado"

    ''' <summary>
    ''' Holds the id that the server returns. It stays 0 until a save succeeds, so a caller that
    ''' reads IdGuardado after a cancel gets 0.
    ''' </summary>
    Private campoIdGuardado As Integer
    ''' <summary>Id del proveedor recien guardado (0 si se cancelo).</summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>Implementa IFormModoAlta: el formulario ya abre en modo alta.</summary>
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
    End Sub

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The controls are built first, then the theme is applied. After that the larger fonts and the
    ''' green flat save button are set, so these are the last assignments made to those properties.
    ''' </summary>
    Public Sub New()
        Me.Text = "Nuevo proveedor"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Construir()

        TemaVisual.AplicarTema(Me)
        txtNombre.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        txtRfc.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        txtCodigo.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        txtLimite.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        txtPlazo.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        btnGuardar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnGuardar.BackColor = Color.FromArgb(0, 150, 60)
        btnGuardar.ForeColor = Color.White
        btnGuardar.FlatStyle = FlatStyle.Flat

        ' Focusing the name box when the dialog appears fires its Enter handler, which points the
        ' on-screen keyboard at it.
        AddHandler Me.Shown, Sub() txtNombre.Focus()
    End Sub

    Private Sub Construir()
        Dim fLab As New Font("Segoe UI", 12, FontStyle.Bold)

        ' Nombre (obligatorio), arriba del teclado.
        Me.Controls.Add(New Label() With {.Text = "Nombre del proveedor (obligatorio)", .Left = 20, .Top = 16,
                                          .Width = 420, .Font = fLab})
        ' The name box is as wide as the keyboard, so the keyboard must already have its size
        ' here. Its later SetBounds keeps that same width and height.
        txtNombre.SetBounds(20, 42, teclado.Width, 44)
        txtNombre.CharacterCasing = CharacterCasing.Upper
        Me.Controls.Add(txtNombre)

        ' RFC y clave, opcionales, en dos columnas bajo el nombre.
        Dim mitad As Integer = (teclado.Width - 10) \ 2
        Me.Controls.Add(New Label() With {.Text = "RFC (opcional)", .Left = 20, .Top = 96,
                                          .Width = mitad, .Font = fLab})
        ' The two columns split the keyboard width with a 10 px gap. For example, a width of 900
        ' gives mitad = 890 \ 2 = 445, so the right column starts at 475 and ends at 920, the same
        ' right edge as the name box.
        txtRfc.SetBounds(20, 122, mitad, 44)
        txtRfc.CharacterCasing = CharacterCasing.Upper
        ' The RFC box accepts at most 13 characters. It is uppercased as typed and again when
        ' saved.
        txtRfc.MaxLength = 13
        Me.Controls.Add(txtRfc)
        Me.Controls.Add(New Label() With {.Text = "Clave (sugerida)", .Left = 30 + mitad, .Top = 96,
                                          .Width = mitad, .Font = fLab})
        txtCodigo.SetBounds(30 + mitad, 122, mitad, 44)
        txtCodigo.CharacterCasing = CharacterCasing.Upper
        Me.Controls.Add(txtCodigo)
        ' CodigoSugerido.Prellenar receives the clave box and the "proveedores" catalog before the
        ' user types. The user can overwrite or clear what it puts there.
        CodigoSugerido.Prellenar(txtCodigo, "proveedores")

        ' Limite de credito y dias de credito. Vacios =
        ' el proveedor queda como solo contado (sin limite ni dias).
        Me.Controls.Add(New Label() With {.Text = "Limite de credito $ (vacio = solo contado)", .Left = 20, .Top = 176,
                                          .Width = mitad, .Font = fLab})
        txtLimite.SetBounds(20, 202, mitad, 44)
        txtLimite.TextAlign = HorizontalAlignment.Right
        Me.Controls.Add(txtLimite)
        Me.Controls.Add(New Label() With {.Text = "Dias de credito", .Left = 30 + mitad, .Top = 176,
                                          .Width = mitad, .Font = fLab})
        txtPlazo.SetBounds(30 + mitad, 202, mitad, 44)
        txtPlazo.TextAlign = HorizontalAlignment.Right
        Me.Controls.Add(txtPlazo)

        ' Teclado de letras (arranca en el nombre).
        teclado.SetBounds(20, 256, teclado.Width, teclado.Height)
        ' The keyboard types into whichever box it is associated with. Each box's Enter handler
        ' below re-associates it on focus.
        teclado.TextoAsociado = txtNombre
        AddHandler txtNombre.Enter, Sub() teclado.TextoAsociado = txtNombre
        AddHandler txtRfc.Enter, Sub() teclado.TextoAsociado = txtRfc
        AddHandler txtCodigo.Enter, Sub() teclado.TextoAsociado = txtCodigo
        AddHandler txtLimite.Enter, Sub() teclado.TextoAsociado = txtLimite
        AddHandler txtPlazo.Enter, Sub() teclado.TextoAsociado = txtPlazo
        ' The keyboard's Enter key walks the order nombre, RFC, clave, limite, plazo. Each Focus
        ' call fires that box's Enter handler and retargets the keyboard. Pressing it on plazo,
        ' the Else case, saves.
        AddHandler teclado.EnterPresionado, Sub()
                                                If ReferenceEquals(teclado.TextoAsociado, txtNombre) Then
                                                    txtRfc.Focus()
                                                ElseIf ReferenceEquals(teclado.TextoAsociado, txtRfc) Then
                                                    txtCodigo.Focus()
                                                ElseIf ReferenceEquals(teclado.TextoAsociado, txtCodigo) Then
                                                    txtLimite.Focus()
                                                ElseIf ReferenceEquals(teclado.TextoAsociado, txtLimite) Then
                                                    txtPlazo.Focus()
                                                Else
                                                    Guardar(Me, EventArgs.Empty)
                                                End If
                                            End Sub
        Me.Controls.Add(teclado)

        ' Ayuda.
        Dim lblAyuda As New Label() With {
            .Text = "Si dejas la clave vacia, la pone el sistema. Datos fiscales y lo demas se completan " &
                    "despues en Proveedores.",
            .ForeColor = Color.DimGray}
        ' The help label stops 260 px short of the keyboard's right edge, which leaves room for
        ' the 250 px save button plus a 10 px gap.
        lblAyuda.SetBounds(20, teclado.Bottom + 10, teclado.Width - 260, 44)
        Me.Controls.Add(lblAyuda)

        btnGuardar.SetBounds(teclado.Right - 250, teclado.Bottom + 10, 250, 64)
        Me.Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar

        ' With AcceptButton set, the physical Enter key also triggers Guardar through the button.
        Me.AcceptButton = btnGuardar
        ' The window is sized to the keyboard's right edge plus a 20 px margin and to the button's
        ' bottom plus 16 px.
        Me.ClientSize = New Size(teclado.Right + 20, btnGuardar.Bottom + 16)
    End Sub

#End Region

#Region "Guardar"

    ''' <summary>
    ''' Guardar runs from the button click, from AcceptButton and from the keyboard Enter on plazo.
    ''' It validates the fields in order, stopping at the first failure and focusing that box. It
    ''' then sends the DTO, handles a duplicate clave, writes the log entry and closes with OK.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim nombre As String = txtNombre.Text.Trim()
        ' Names shorter than 3 characters after trimming are rejected. For example, "AB" shows the
        ' warning.
        If nombre.Length < 3 Then
            MessageBox.Show("Escribe el nombre del proveedor.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Exit Sub
        End If

        ' Limite de credito (vacio = 0 = solo contado, sin error).
        Dim limite As Decimal = 0D
        ' Commas and the dollar sign are stripped before parsing with the invariant culture. For
        ' example, "$50,000.50" becomes "50000.50", which parses to 50000.50. Negative amounts are
        ' refused.
        Dim txtLim As String = txtLimite.Text.Trim().Replace(",", "").Replace("$", "")
        If txtLim <> "" Then
            If Not Decimal.TryParse(txtLim, Globalization.NumberStyles.Number,
                                    Globalization.CultureInfo.InvariantCulture, limite) OrElse limite < 0D Then
                MessageBox.Show("El limite de credito debe ser un importe (por ejemplo 50000).", Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtLimite.Focus()
                Exit Sub
            End If
        End If
        ' Dias de credito (vacio = 0).
        Dim plazo As Integer = 0
        If txtPlazo.Text.Trim() <> "" Then
            ' Blank means 0 days. Otherwise the text must parse as an Integer that is not
            ' negative; "15" gives 15 and "-3" shows the warning.
            If Not Integer.TryParse(txtPlazo.Text.Trim(), plazo) OrElse plazo < 0 Then
                MessageBox.Show("Los dias de credito deben ser un numero entero (por ejemplo 15).", Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtPlazo.Focus()
                Exit Sub
            End If
        End If

        Try
            ' An Id of 0 together with Activo = True is what this form sends for a new, active
            ' supplier. Codigo is sent as typed, and it may be blank.
            Dim reg As New ProveedorGuardarDTO With {
                .Id = 0,
                .EmpresaId = Sesion.EmpresaActivaId,
                .Codigo = txtCodigo.Text.Trim(),
                .Nombre = nombre,
                .Rfc = txtRfc.Text.Trim().ToUpperInvariant(),
                .LimiteCredito = limite,
                .PlazoCreditoDias = plazo,
                .Activo = True
            }
            Dim res = ClienteApi.GuardarProveedor(reg)
            ' When the clave is taken, the server's message is shown if it is not Nothing,
            ' otherwise the default text. Focus returns to the clave box and the form stays open.
            If res.Duplicado Then
                MessageBox.Show(If(res.mensaje, "Esa clave ya existe. Deja la clave vacia y la pone el sistema."),
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtCodigo.Focus()
                Exit Sub
            End If
            ' The log entry uses the code returned by the server, not the typed one, so a clave
            ' that was left blank still appears.
            ClienteApi.RegistrarBitacora("CREAR", "proveedores", res.id.ToString(),
                            res.codigo & " - " & nombre & " limite " & FormatoPos.Moneda(limite) & " a " & plazo & " dias (alta rapida en caja)")
            ' The id is stored before the dialog closes with OK, so the caller can read IdGuardado
            ' right after ShowDialog returns.
            campoIdGuardado = res.id
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el proveedor: " & ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
