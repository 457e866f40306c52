' Alta rapida de proveedor: no abre el mantenimiento entero, pide el nombre y listo.
' Plazo de credito y datos fiscales se completan despues, en Proveedores;
' para dejar al proveedor comprando ya, el nombre basta.
Public Class AltaProveedorTactilForm
    Implements IFormModoAlta

    ''' <summary>
    ''' Stays 0 until a save succeeds. The caller should read IdGuardado only after the dialog
    ''' returns OK.
    ''' </summary>
    Private campoIdGuardado As Integer

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' The body is empty on purpose, because this form has no other mode to switch from.
    ''' </summary>
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
        ' Alta rapida: el maestro completo siempre nace en modo alta; no lleva
        ' borrar ni buscadores, asi que nada que activar.
    End Sub

    Public Sub New()
        Text = "Nuevo proveedor"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir()
        TemaVisual.AplicarTema(Me)

        ' These fonts and colors are set after AplicarTema, so they are the last values assigned
        ' to these controls.
        txtNombre.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        txtRfc.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        txtCodigo.Font = New Font("Segoe UI", 18, FontStyle.Bold)

        btnGuardar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnGuardar.BackColor = Color.FromArgb(0, 150, 60)
        btnGuardar.ForeColor = Color.White
        btnGuardar.FlatStyle = FlatStyle.Flat

        ' Focus is set on Shown because a control cannot take focus before its form is visible.
        AddHandler Me.Shown, Sub() txtNombre.Focus()
    End Sub

    Private Sub Construir()
        Dim lblFuente As New Font("Segoe UI", 12, FontStyle.Bold)

        Dim lblNombre As New Label() With {.Text = "Nombre del proveedor (obligatorio)", .Left = 20, .Top = 16, .Width = 420, .Font = lblFuente}
        Controls.Add(lblNombre)
        ' All field widths and positions are derived from the keyboard control's size, so resizing
        ' the keyboard reflows the layout.
        txtNombre.SetBounds(20, 42, teclado.Width, 44)
        txtNombre.CharacterCasing = CharacterCasing.Upper
        Controls.Add(txtNombre)

        Dim lblRfc As New Label() With {.Text = "RFC (opcional)", .Left = 20, .Top = 96, .Width = 300, .Font = lblFuente}
        Controls.Add(lblRfc)
        txtRfc.SetBounds(20, 122, teclado.Width, 44)
        txtRfc.CharacterCasing = CharacterCasing.Upper
        ' Caps the RFC at 13 characters.
        txtRfc.MaxLength = 13
        Controls.Add(txtRfc)

        Dim lblCodigo As New Label() With {.Text = "Clave (sugerida, puedes cambiarla)", .Left = 20, .Top = 176, .Width = 420, .Font = lblFuente}
        Controls.Add(lblCodigo)
        txtCodigo.SetBounds(20, 202, teclado.Width, 44)
        txtCodigo.CharacterCasing = CharacterCasing.Upper
        Controls.Add(txtCodigo)
        CodigoSugerido.Prellenar(txtCodigo, "proveedores")

        teclado.SetBounds(20, 256, teclado.Width, teclado.Height)
        ' The keyboard starts on the name field. Each Enter handler below points it at the box
        ' that gains focus, so on-screen keys type into that box.
        teclado.TextoAsociado = txtNombre
        AddHandler txtNombre.Enter, Sub() teclado.TextoAsociado = txtNombre
        AddHandler txtRfc.Enter, Sub() teclado.TextoAsociado = txtRfc
        AddHandler txtCodigo.Enter, Sub() teclado.TextoAsociado = txtCodigo
        ' Enter on the keyboard moves from name to RFC to code. From the code field, or from any
        ' other target, it saves.
        AddHandler teclado.EnterPresionado, Sub()
                                                If teclado.TextoAsociado Is txtNombre Then
                                                    txtRfc.Focus()
                                                ElseIf teclado.TextoAsociado Is txtRfc Then
                                                    txtCodigo.Focus()
                                                Else
                                                    Guardar(Me, EventArgs.Empty)
                                                End If
                                            End Sub
        Controls.Add(teclado)

        Dim lblNota As New Label() With {
            .Text = "Si dejas la clave vacia, la pone el sistema. Plazo y datos fiscales se completan despues en Proveedores.",
            .ForeColor = Color.DimGray}
        ' The note's width leaves 260 px on its right, which fits the 250 px save button plus a 10
        ' px gap.
        lblNota.SetBounds(20, teclado.Bottom + 10, teclado.Width - 260, 44)
        Controls.Add(lblNota)

        btnGuardar.SetBounds(teclado.Right - 250, teclado.Bottom + 10, 250, 64)
        Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar

        ' AcceptButton makes the physical Enter key run Guardar from any field.
        AcceptButton = btnGuardar
        ' Sizes the window to the keyboard's right edge plus 20 px and the button's bottom edge
        ' plus 16 px.
        ClientSize = New Size(teclado.Right + 20, btnGuardar.Bottom + 16)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim nombre = txtNombre.Text.Trim()
        ' The length check runs after trimming. For example, "  AB " becomes "AB", which has
        ' length 2 and is rejected.
        If nombre.Length < 3 Then
            MessageBox.Show("Escribe el nombre del proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return
        End If

        Try
            ' Id 0 marks a new record. An empty Codigo is sent as is.
            Dim dto As New ProveedorGuardarDTO With {
                .Id = 0,
                .EmpresaId = Sesion.EmpresaActivaId,
                .Codigo = txtCodigo.Text.Trim(),
                .Nombre = nombre,
                .Rfc = txtRfc.Text.Trim().ToUpperInvariant(),
                .Activo = True}
            Dim res = ClienteApi.GuardarProveedor(dto)
            ' When Item2 is True the save is rejected. The form shows Item4, or a duplicate-code
            ' hint if Item4 is Nothing, and returns focus to the code field.
            If res.Item2 Then
                MessageBox.Show(If(res.Item4, "Esa clave ya existe. Deja la clave vacia y la pone el sistema."),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtCodigo.Focus()
                Return
            End If

            ' The log entry is written only after a successful save. It uses the returned id, and
            ' Item3 is joined ahead of the name.
            ClienteApi.RegistrarBitacora("CREAR", "proveedores", res.Item1.ToString(),
                                         res.Item3 & " - " & nombre & " (alta rapida en caja)")
            ' The new id is stored before Close, so IdGuardado is already set when the caller sees
            ' OK.
            campoIdGuardado = res.Item1
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el proveedor: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
