''' <summary>
''' Validacion del cliente en el SAT con captcha. Captura el codigo de 5 letras, muestra
''' la imagen y, al consultar, manda el texto al servidor para que haga la busqueda.
''' </summary>
Public Class ValidarSatCaptchaForm

    Private ReadOnly clienteId As Integer
    ''' <summary>
    ''' Empty means there is no open captcha session; every failed server call clears it, and
    ''' Consultar and btnOtra check it to decide whether to start over.
    ''' </summary>
    Private token As String = ""

    ''' <summary>Se vuelve True cuando el SAT respondio algo al cliente, sin importar si el resultado fue valido o no.</summary>
    Public Property Consultado As Boolean

    ''' <summary>
    ''' PedirCodigo is hooked to Shown, so the first server request happens only once the dialog is
    ''' visible, and any error appears inside it.
    ''' </summary>
    Public Sub New(clienteId As Integer)
        Me.clienteId = clienteId
        Me.Text = "Validar cliente en el SAT"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Drawing.Size(640, 440)

        Construir()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
        AddHandler Me.Shown, Sub() PedirCodigo()
    End Sub

    Private Sub Construir()
        lblDatos.SetBounds(15, 12, 610, 76)
        Me.Controls.Add(lblDatos)

        pnlCodigo.SetBounds(15, 96, 610, 156)
        Me.Controls.Add(pnlCodigo)

        pic.SetBounds(0, 0, 320, 96)
        pnlCodigo.Controls.Add(pic)

        btnOtra.SetBounds(335, 0, 150, 36)
        ' The same button has two jobs: with no token it starts a new session through PedirCodigo;
        ' with a token it asks for another image in the current session.
        AddHandler btnOtra.Click, Sub() If token = "" Then PedirCodigo() Else OtraImagen()
        pnlCodigo.Controls.Add(btnOtra)
        pnlCodigo.Controls.Add(New Label() With {
            .Text = "El SAT distingue mayusculas y minusculas.", .AutoSize = False,
            .Left = 335, .Top = 44, .Width = 275, .Height = 40,
            .Font = New Drawing.Font("Segoe UI", 9.0F), .ForeColor = Color.DimGray})

        UiHelpers.AgregarCampo(pnlCodigo, "Texto de la imagen", 0, 112, txtCodigo, 160, 24, 130, Nothing)

        btnConsultar.SetBounds(15, 262, 610, 46)
        AddHandler btnConsultar.Click, Sub() Consultar()
        Me.Controls.Add(btnConsultar)
        ' Pressing Enter runs Consultar, which also handles the "Cerrar" and no-token states.
        Me.AcceptButton = btnConsultar

        lblResultado.SetBounds(15, 320, 610, 110)
        Me.Controls.Add(lblResultado)
    End Sub

    ''' <summary>
    ''' Starts a session for clienteId. The server returns the token, the stored RFC, CP and name,
    ''' and the first image.
    ''' </summary>
    Private Sub PedirCodigo()
        Resultado("Pidiendo el codigo al SAT...", Color.DimGray)
        btnConsultar.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim captcha = ClienteApi.IniciarCaptchaSat(clienteId)
            token = captcha.Token
            lblDatos.Text = "Se consulta con los datos guardados del cliente:" & Environment.NewLine &
                "RFC: " & captcha.Rfc & "     CP: " & captcha.Cp & If(captcha.CpDelDomicilio, "  (del domicilio: si el SAT lo confirma, queda como CP fiscal)", "") & Environment.NewLine &
                "Nombre: " & captcha.Nombre
            PonerImagen(captcha.ImagenBase64)
            pnlCodigo.Visible = True
            btnOtra.Text = "Otra imagen"
            Resultado("", Color.DimGray)
            btnConsultar.Enabled = True : btnConsultar.Text = "Consultar al SAT"
            txtCodigo.Clear() : txtCodigo.Focus()
        Catch ex As Exception
            token = ""
            Resultado(ex.Message, Color.FromArgb(192, 57, 43))
            ' Missing-data errors will not go away on retry, so the panel is hidden and the main
            ' button becomes "Cerrar". Other errors leave "Reintentar", which calls PedirCodigo
            ' again because the token was just cleared.
            If EsFaltaDeDatos(ex.Message) Then
                ' No hay nada que el operador pueda contestar en el captcha con eso. Se
                ' deja solo el boton para cerrar, con la razon clara arriba.
                pnlCodigo.Visible = False
                lblDatos.Text = "No se puede consultar al SAT con los datos guardados de este cliente."
                btnConsultar.Text = "Cerrar" : btnConsultar.Enabled = True
            Else
                btnOtra.Text = "Reintentar"
            End If
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>Mensajes del servidor que indican que faltan datos para consultar. No se arreglan con reintentar.</summary>
    Private Shared Function EsFaltaDeDatos(mensaje As String) As Boolean
        ' A null message is treated as empty so StartsWith cannot throw. Each prefix must match
        ' the start of the server text exactly.
        Dim msg = If(mensaje, "")
        Return msg.StartsWith("Para validar en el SAT falta") OrElse
               msg.StartsWith("RFC generico") OrElse
               msg.StartsWith("Cliente extranjero") OrElse
               msg.StartsWith("Cliente no encontrado")
    End Function

    ''' <summary>
    ''' Keeps the current token. On failure the token is cleared, so the next click on btnOtra
    ''' starts a full new session instead.
    ''' </summary>
    Private Sub OtraImagen()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim captcha = ClienteApi.OtroCaptchaSat(token)
            PonerImagen(captcha.ImagenBase64)
            Resultado("", Color.DimGray)
            txtCodigo.Clear() : txtCodigo.Focus()
        Catch ex As Exception
            token = ""
            Resultado(ex.Message, Color.FromArgb(192, 57, 43))
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Consultar()
        ' The button text holds the state: "Cerrar" means nothing is left to ask. Setting
        ' DialogResult closes the modal dialog.
        If btnConsultar.Text = "Cerrar" Then
            Me.DialogResult = DialogResult.OK
            Return
        End If
        ' Without a token there is nothing to answer, so a new code is requested instead of
        ' sending text.
        If token = "" Then
            PedirCodigo()
            Return
        End If
        If txtCodigo.Text.Trim = "" Then
            Resultado("Escribe el texto de la imagen.", Color.FromArgb(192, 57, 43))
            txtCodigo.Focus()
            Return
        End If

        Resultado("Consultando al SAT...", Color.DimGray)
        btnConsultar.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Only surrounding spaces are removed. Letter case is kept because the SAT treats it
            ' as significant.
            Dim respuesta = ClienteApi.ResponderCaptchaSat(token, txtCodigo.Text.Trim())
            ' A wrong answer keeps the session open. The server sends a new image for the same
            ' token, so only the picture and text box change.
            If respuesta.CaptchaIncorrecto Then
                PonerImagen(respuesta.ImagenBase64)
                Resultado(respuesta.Mensaje & " Escribe el de la imagen nueva.", Color.FromArgb(192, 57, 43))
                txtCodigo.Clear() : txtCodigo.Focus()
                Return
            End If

            ' True whether the SAT validated the client or not. Clearing the token makes "Volver a
            ' validar" start a fresh session.
            Consultado = True
            token = ""
            Resultado((If(respuesta.Validado, "Validado. ", "No paso. ")) & "El SAT contesto: " & respuesta.Mensaje,
                      If(respuesta.Validado, Color.FromArgb(0, 128, 64), Color.FromArgb(192, 57, 43)))
            btnConsultar.Text = "Cerrar"
            btnOtra.Text = "Volver a validar"
        Catch ex As Exception
            token = ""
            Resultado(ex.Message, Color.FromArgb(192, 57, 43))
            btnOtra.Text = "Pedir otro codigo"
        Finally
            ' This also runs after the Return in the wrong-captcha branch, so the button is always
            ' enabled again.
            btnConsultar.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The decoded image is copied into a new Bitmap so the stream can be disposed right away. The
    ''' old image is disposed only after replacement, so the PictureBox never shows a disposed
    ''' image. Invalid base64 throws, and the caller's Catch handles it.
    ''' </summary>
    Private Sub PonerImagen(base64 As String)
        Dim anterior = pic.Image
        Using ms As New System.IO.MemoryStream(Convert.FromBase64String(base64))
            Using decodificada = Drawing.Image.FromStream(ms)
                pic.Image = New Drawing.Bitmap(decodificada)
            End Using
        End Using
        anterior?.Dispose()
    End Sub

    ''' <summary>
    ''' A single status area carries both the text and its colour: grey for progress, red for
    ''' errors, green for a validated client.
    ''' </summary>
    Private Sub Resultado(texto As String, color As Color)
        lblResultado.Text = texto
        lblResultado.ForeColor = color
    End Sub

End Class
