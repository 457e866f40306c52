''' <summary>
''' Alta rapida de cliente desde la caja, con teclado tactil. Solo el nombre es obligatorio; el
''' RFC, el telefono y la clave van si los hay, y la lista de precios se escoge con botones cuando
''' el usuario tiene posClienteListaPrecio. Lo fiscal se completa despues en Clientes.
''' POST /api/clientes/guardar.
''' </summary>
Public Class AltaClienteTactilForm
    Inherits Form
    Implements IFormModoAlta

    ''' <summary>
    ''' Upper-case casing only changes what is typed; Guardar still trims the name and requires at
    ''' least 3 characters.
    ''' </summary>
    Private ReadOnly txtNombre As New TextBox With {.CharacterCasing = CharacterCasing.Upper}
    ''' <summary>
    ''' MaxLength stops typing past 13 characters, and Guardar rejects a non-empty value shorter
    ''' than 12, so an RFC is either empty, 12 or 13 characters.
    ''' </summary>
    Private ReadOnly txtRfc As New TextBox With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 13}
    Private ReadOnly txtTelefono As New TextBox()
    Private ReadOnly txtCodigo As New TextBox With {.CharacterCasing = CharacterCasing.Upper}
    ''' <summary>
    ''' The panel only gets children when the user has posClienteListaPrecio. Otherwise it stays
    ''' empty and Guardar finds no checked list.
    ''' </summary>
    Private ReadOnly panelListas As New FlowLayoutPanel With {.WrapContents = True}
    ''' <summary>
    ''' The touch keyboard sets the layout: its width sizes the name box, the list panel and the two
    ''' half-width columns, and its bounds place the save button and the client size.
    ''' </summary>
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar cliente"}
    ''' <summary>
    ''' Stays 0 until a save succeeds. IdGuardado exposes it so the caller can pick up the new
    ''' client.
    ''' </summary>
    Private campoIdGuardado As Integer

    ''' <summary>Id del cliente recien guardado (0 si se cancelo).</summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>El formulario ya abre en modo alta.</summary>
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
    End Sub

    Public Sub New()
        Text = "Nuevo cliente"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Dim fLab As New Font("Segoe UI", 12, FontStyle.Bold)
        ' The width left for two side-by-side boxes with a 10 px gap. For a keyboard 810 wide this
        ' is 400: RFC runs from 20 to 420, Telefono from 430 to 830, matching the name box's right
        ' edge (20 + 810).
        Dim mitad As Integer = (teclado.Width - 10) \ 2
        Controls.Add(New Label With {.Text = "Nombre del cliente (obligatorio)", .Left = 20, .Top = 16, .Width = 420, .Font = fLab})
        txtNombre.SetBounds(20, 42, teclado.Width, 44)
        Controls.Add(New Label With {.Text = "RFC (opcional)", .Left = 20, .Top = 96, .Width = mitad, .Font = fLab})
        txtRfc.SetBounds(20, 122, mitad, 44)
        Controls.Add(New Label With {.Text = "Telefono (opcional)", .Left = 30 + mitad, .Top = 96, .Width = mitad, .Font = fLab})
        txtTelefono.SetBounds(30 + mitad, 122, mitad, 44)
        Controls.Add(New Label With {.Text = "Clave (sugerida)", .Left = 20, .Top = 176, .Width = mitad, .Font = fLab})
        txtCodigo.SetBounds(20, 202, mitad, 44)
        Controls.AddRange({txtNombre, txtRfc, txtTelefono, txtCodigo})
        ' The code box is prefilled with a suggestion for the "clientes" catalogue. If the server
        ' reports it as a duplicate, Guardar sends the user back here.
        CodigoSugerido.Prellenar(txtCodigo, "clientes")

        ' Running top coordinate. The keyboard goes at 256 without the price-list block, or at 342
        ' (256 + 86) with it.
        Dim y = 256
        If Sesion.TienePermiso("posClienteListaPrecio") Then
            Controls.Add(New Label With {.Text = "Lista de precios", .Left = 20, .Top = y, .Width = 420, .Font = fLab})
            panelListas.SetBounds(20, y + 26, teclado.Width, 50)
            Try
                For Each r As DataRow In ClienteApi.ObtenerListasPrecio().Rows
                    ' Each list becomes a button-style radio with its id in Tag. A null es_default
                    ' leaves the button unchecked rather than failing in Convert.ToBoolean.
                    panelListas.Controls.Add(New RadioButton With {.Text = Convert.ToString(r("nombre")), .Tag = Convert.ToInt32(r("id")), .Appearance = Appearance.Button,
                                                                   .AutoSize = False, .Width = 150, .Height = 40, .TextAlign = ContentAlignment.MiddleCenter, .UseMnemonic = False,
                                                                   .Checked = Not IsDBNull(r("es_default")) AndAlso Convert.ToBoolean(r("es_default"))})
                Next
            Catch ex As Exception
                ' A failed read still opens the form: the panel shows the error and no list can be
                ' chosen, so the client is saved without one.
                panelListas.Controls.Add(New Label With {.Text = "No se pudieron leer las listas: " & ex.Message, .AutoSize = True})
            End Try
            Controls.Add(panelListas)
            y += 86
        End If

        teclado.SetBounds(20, y, teclado.Width, teclado.Height)
        teclado.TextoAsociado = txtNombre
        For Each t In {txtNombre, txtRfc, txtTelefono, txtCodigo}
            ' Local copy so each Enter handler keeps the box it was attached to, not whatever the
            ' loop variable holds later.
            Dim caja = t
            caja.Font = New Font("Segoe UI", 18, FontStyle.Bold)
            ' Focus decides which box the on-screen keyboard types into, so tapping or tabbing
            ' into a box redirects the keys.
            AddHandler caja.Enter, Sub() teclado.TextoAsociado = caja
        Next
        ' El Enter del teclado avanza nombre, RFC, telefono, clave y luego guarda.
        AddHandler teclado.EnterPresionado, Sub()
                                                ' Chained with the Enter handlers above: focusing
                                                ' the next box also moves the keyboard's target. Any
                                                ' other target, including the code box, saves.
                                                If ReferenceEquals(teclado.TextoAsociado, txtNombre) Then
                                                    txtRfc.Focus()
                                                ElseIf ReferenceEquals(teclado.TextoAsociado, txtRfc) Then
                                                    txtTelefono.Focus()
                                                ElseIf ReferenceEquals(teclado.TextoAsociado, txtTelefono) Then
                                                    txtCodigo.Focus()
                                                Else
                                                    Guardar(Me, EventArgs.Empty)
                                                End If
                                            End Sub
        Controls.Add(teclado)
        ' Right-aligned under the keyboard, so it must be placed after the keyboard's bounds are
        ' set.
        btnGuardar.SetBounds(teclado.Right - 250, teclado.Bottom + 10, 250, 64)
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)
        ' A physical Enter key runs Guardar as well.
        AcceptButton = btnGuardar
        ClientSize = New Size(teclado.Right + 20, btnGuardar.Bottom + 16)
        TemaVisual.AplicarTema(Me)
        ' Set after AplicarTema so these colours and font replace whatever the theme gave the
        ' button.
        btnGuardar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnGuardar.BackColor = Color.FromArgb(0, 150, 60)
        btnGuardar.ForeColor = Color.White
        ' Focus on Shown, once the window is visible, so the keyboard starts on the name.
        AddHandler Shown, Sub() txtNombre.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim nombre = txtNombre.Text.Trim()
        ' Example: "  AB " trims to "AB", length 2, so it is refused and focus returns to the
        ' name.
        If nombre.Length < 3 Then
            MessageBox.Show("Escribe el nombre del cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return
        End If
        Dim rfc = txtRfc.Text.Trim().ToUpperInvariant()
        If rfc <> "" AndAlso (rfc.Length < 12 OrElse rfc.Length > 13) Then
            MessageBox.Show("El RFC lleva 12 o 13 caracteres (o dejalo vacio).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtRfc.Focus()
            Return
        End If
        ' The first checked list button, or Nothing when there is no panel content or nothing
        ' checked. Nothing becomes a null ListaPrecioId.
        Dim lista = panelListas.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        Try
            ' Id 0 requests a new record; the client is always created active for the session's
            ' current company.
            Dim res = ClienteApi.GuardarCliente(New ClienteGuardarDTO With {
                .Id = 0, .EmpresaId = Sesion.EmpresaActivaId, .Codigo = txtCodigo.Text.Trim(), .Nombre = nombre, .Rfc = rfc,
                .Telefono = txtTelefono.Text.Trim(), .ListaPrecioId = If(lista Is Nothing, CType(Nothing, Integer?), CInt(lista.Tag)), .Activo = True})
            ' On a duplicate code the form stays open. The server's message is shown when present,
            ' otherwise a hint to leave the code blank.
            If res.Duplicado Then
                MessageBox.Show(If(res.Mensaje, "Esa clave ya existe. Deja la clave vacia y la pone el sistema."), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtCodigo.Focus()
                Return
            End If
            ' The log entry uses the code the server returned, which may differ from what was
            ' typed.
            ClienteApi.RegistrarBitacora("CREAR", "clientes", res.Id.ToString(), res.Codigo & " - " & nombre & " (alta rapida en caja)")
            campoIdGuardado = res.Id
            ' Setting DialogResult and closing only happens after a successful save, so a caller
            ' seeing OK can rely on IdGuardado.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el cliente: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
