Option Strict On

''' <summary>
''' Validador de autorizaciones de supervisor: clave rapida, usuario y contrasena, o solicitud remota.
''' </summary>
Public Class AutorizacionSupervisorForm

    ' Solicitud remota en curso.
    Private _tipoOperacionCodigo As String
    Private _sucursalId As Integer?
    Private _solicitudId As Long?
    Private _inicioEspera As DateTime

    ' Entidad que el supervisor autoriza.
    Private _entidad As String
    Private _entidadId As String
    Private _valorOriginal As String
    Private _valorNuevo As String

    ' Resultado del proceso.
    Public Property Autorizado As Boolean = False
    Public Property UsuarioAutorizoId As Integer = 0
    Public Property UsuarioAutorizoNombre As String = ""

    Public Property Ficha As String = ""

    ''' <summary>
    ''' This is the key under which the last supervisor's username is stored in the client
    ''' configuration.
    ''' </summary>
    Private Const ClaveUltimoSupervisor As String = "UltimoSupervisor"

    Public Sub New(contexto As String,
                   Optional tipoOperacionCodigo As String = Nothing,
                   Optional sucursalId As Integer? = Nothing,
                   Optional entidad As String = Nothing,
                   Optional entidadId As String = Nothing,
                   Optional valorOriginal As String = Nothing,
                   Optional valorNuevo As String = Nothing)
        _tipoOperacionCodigo = tipoOperacionCodigo
        _sucursalId = sucursalId
        _entidad = entidad
        _entidadId = entidadId
        _valorOriginal = valorOriginal
        _valorNuevo = valorNuevo

        ' The remote request is offered only when both an operation type and a branch are given.
        ' Because the send button is wired only in that case, the CInt(_sucursalId) in
        ' EnviarSolicitud never sees Nothing.
        Dim permitirSolicitudRemota = Not String.IsNullOrWhiteSpace(tipoOperacionCodigo) AndAlso sucursalId.HasValue

        Me.Text = "Autorizacion de supervisor requerida"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = 730
        ' This height must stay in step with busquedaSiguiente, 458 with the remote section and
        ' 330 without.
        Me.Height = If(permitirSolicitudRemota, 570, 430)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lblContexto.SetBounds(20, 18, 400, 80)
        lblContexto.Text = contexto
        lblContexto.ForeColor = Color.FromArgb(23, 42, 74)
        Me.Controls.Add(lblContexto)

        Me.Controls.Add(New Label() With {.Text = "Clave rapida (4 digitos)", .Left = 20, .Top = 108, .Width = 160})
        txtClave.SetBounds(190, 105, 100, 28)
        txtClave.Font = New Font(txtClave.Font.FontFamily, 14, FontStyle.Bold)
        txtClave.TextAlign = HorizontalAlignment.Center
        txtClave.MaxLength = 4
        txtClave.PasswordChar = "●"c
        Me.Controls.Add(txtClave)

        ' Teclado tactil numerico para capturar la clave en pantallas con mouse o touch.
        tecladoClave.TextoAsociado = txtClave
        tecladoClave.SetBounds(440, 95, tecladoClave.Width, tecladoClave.Height)
        Me.Controls.Add(tecladoClave)

        AddHandler txtClave.TextChanged, AddressOf OnClaveTextChanged

        lblSeparador.SetBounds(20, 146, 400, 20)
        lblSeparador.ForeColor = Color.Gray
        Me.Controls.Add(lblSeparador)

        Me.Controls.Add(New Label() With {.Text = "Usuario supervisor", .Left = 20, .Top = 180, .Width = 140})
        txtUsuario.SetBounds(170, 177, 250, 24)
        Me.Controls.Add(txtUsuario)

        Me.Controls.Add(New Label() With {.Text = "Contrasena", .Left = 20, .Top = 216, .Width = 140})
        txtPassword.SetBounds(170, 213, 250, 24)
        txtPassword.PasswordChar = "●"c
        Me.Controls.Add(txtPassword)

        lblEstado.SetBounds(20, 248, 400, 40)
        lblEstado.ForeColor = Color.Firebrick
        Me.Controls.Add(lblEstado)

        ' La tercera opcion (solicitud remota) solo aplica si la pantalla tiene tipo y sucursal definidos.
        Dim busquedaSiguiente As Integer = 330
        If permitirSolicitudRemota Then
            lblSeparador2.SetBounds(20, 296, 400, 20)
            lblSeparador2.ForeColor = Color.Gray
            Me.Controls.Add(lblSeparador2)
            lblMotivoTitulo.SetBounds(20, 322, 400, 20)
            Me.Controls.Add(lblMotivoTitulo)
            txtMotivo.SetBounds(20, 346, 400, 50)
            ' The reason starts as the context text and is reset to it after a failed request.
            txtMotivo.Text = contexto
            Me.Controls.Add(txtMotivo)
            btnSolicitar.SetBounds(20, 402, 200, 30)
            Me.Controls.Add(btnSolicitar)
            AddHandler btnSolicitar.Click, AddressOf EnviarSolicitud

            ' This label uses the same area as the reason box and send button (top 346 to 432),
            ' taking their place while waiting.
            lblEsperando.SetBounds(20, 346, 400, 86)
            lblEsperando.ForeColor = Color.FromArgb(23, 42, 74)
            Me.Controls.Add(lblEsperando)

            AddHandler tmrPolling.Tick, AddressOf RevisarEstadoSolicitud
            ' With the remote section shown, the buttons move down to 458. That matches the taller
            ' 570 form height.
            busquedaSiguiente = 458
        End If

        btnAutorizar.Text = "Autorizar"
        btnAutorizar.SetBounds(20, busquedaSiguiente, 190, 48)
        btnAutorizar.BackColor = Color.FromArgb(39, 174, 96)
        btnAutorizar.ForeColor = Color.White
        Me.Controls.Add(btnAutorizar)
        AddHandler btnAutorizar.Click, AddressOf Autorizar

        btnCancelar.Text = "Cancelar"
        btnCancelar.SetBounds(220, busquedaSiguiente, 200, 48)
        Me.Controls.Add(btnCancelar)
        AddHandler btnCancelar.Click, AddressOf Cancelar

        ' Enter runs Autorizar and Escape runs Cancelar. While waiting, btnAutorizar is disabled.
        Me.AcceptButton = btnAutorizar
        Me.CancelButton = btnCancelar

        ' Tema global, teclado flotante en textos y tamano legible en botones y campos principales.
        TemaVisual.AplicarTema(Me)
        TecladoFlotante.Vincular(txtUsuario, "Usuario supervisor")
        TecladoFlotante.Vincular(txtPassword, "Contraseña del supervisor")
        TecladoFlotante.Vincular(txtMotivo, "Motivo de la solicitud")
        Dim botonesPrincipales As Button() = {btnAutorizar, btnCancelar}
        For Each boton In botonesPrincipales
            boton.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        Next

        Dim camposPrincipales As TextBox() = {txtUsuario, txtPassword}
        For Each campo In camposPrincipales
            campo.Font = New Font("Segoe UI", 12)
        Next

        ' Orden de tabulacion del formulario, usuario en primer lugar.
        txtUsuario.TabIndex = 0
        txtPassword.TabIndex = 1
        btnAutorizar.TabIndex = 2
        txtClave.TabIndex = 3
        txtMotivo.TabIndex = 4
        btnSolicitar.TabIndex = 5
        btnCancelar.TabIndex = 6
        tecladoClave.TabStop = False
        AddHandler Me.Shown, AddressOf OnFormularioMostrado
    End Sub

    ''' <summary>
    ''' Crea la solicitud remota y espera, en segundo plano, a que el supervisor responda desde su celular.
    ''' </summary>
    Private Sub EnviarSolicitud(sender As Object, e As EventArgs)
        lblEstado.Text = ""
        ' A blank reason falls back to the context text.
        Dim motivo = If(String.IsNullOrWhiteSpace(txtMotivo.Text), lblContexto.Text, txtMotivo.Text.Trim())
        Try
            _solicitudId = ClienteApi.CrearSolicitudAutorizacion(
                CInt(_sucursalId), _tipoOperacionCodigo, motivo, _entidad, _entidadId, _valorOriginal, _valorNuevo, lblContexto.Text)
        Catch ex As Exception
            ' If sending fails, the dialog stays in capture mode and the timer never starts.
            lblEstado.Text = "No se pudo enviar la solicitud: " & ex.Message
            Return
        End Try

        _inicioEspera = Date.Now
        txtMotivo.Visible = False
        btnSolicitar.Visible = False
        lblEsperando.Visible = True
        lblEsperando.Text = "Esperando aprobacion... pide al encargado que entre al celular y de clic en Autorizar."
        ' Mientras espera, se bloquea la captura directa para no competir con la solicitud remota.
        txtClave.Enabled = False
        txtUsuario.Enabled = False
        txtPassword.Enabled = False
        btnAutorizar.Enabled = False
        tmrPolling.Start()
    End Sub

    ''' <summary>
    ''' Consulta el estado de la solicitud. Cuando el supervisor la aprueba, la consume y arma la autorizacion
    ''' igual que una validacion directa, asi la pantalla llamadora no nota la diferencia.
    ''' </summary>
    Private Sub RevisarEstadoSolicitud(sender As Object, e As EventArgs)
        ' This local 30-minute limit runs from _inicioEspera, which is set only after the request
        ' was created. It is checked before each poll, so an expired wait stops without asking the
        ' server. At 3000 ms per tick that is about 600 polls.
        If (Date.Now - _inicioEspera).TotalMinutes > 30 Then
            tmrPolling.Stop()
            lblEsperando.Text = "La solicitud vencio sin respuesta. Intenta de nuevo o usa otra via."
            RehabilitarFormularioSolicitud()
            Return
        End If

        Dim estado As SolicitudEstadoDTO
        Try
            ' The timer starts only after _solicitudId has been assigned, so the conversion always
            ' has a value.
            estado = ClienteApi.ObtenerEstadoSolicitudAutorizacion(CLng(_solicitudId))
        Catch
            ' Un fallo momentaneo no amerita cortar el ciclo, se reintenta en la siguiente marca.
            Return
        End Try

        ' A Nothing result, or any state not listed below, leaves the timer running for the next
        ' tick.
        If estado IsNot Nothing Then
            Select Case estado.Estado
                Case "APROBADA"
                    ' The timer stops before consuming, so later ticks cannot try to consume the
                    ' same request again.
                    tmrPolling.Stop()
                    Try
                        Dim consumo = ClienteApi.ConsumirSolicitudAutorizacion(CLng(_solicitudId))
                        ' Nothing, or a false Valor, means the request was already used.
                        If consumo Is Nothing OrElse Not consumo.Valor Then
                            ' Otra via logro consumir esta misma solicitud antes que esta pantalla.
                            lblEsperando.Text = "La solicitud ya se habia usado. Intenta de nuevo."
                            RehabilitarFormularioSolicitud()
                            Return
                        End If
                        ' The reference code comes from the consumption result, while the approver's
                        ' data comes from the polled state.
                        Ficha = consumo.Ficha
                        ' A missing approver id leaves 0, the same as the property default.
                        UsuarioAutorizoId = If(estado.UsuarioAutorizoId.HasValue, estado.UsuarioAutorizoId.Value, 0)
                        UsuarioAutorizoNombre = estado.UsuarioAutorizoNombre
                        Autorizado = True
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    Catch ex As Exception
                        lblEsperando.Text = "No se pudo confirmar la solicitud: " & ex.Message
                        RehabilitarFormularioSolicitud()
                    End Try
                Case "RECHAZADA"
                    tmrPolling.Stop()
                    lblEsperando.Text = "La solicitud fue rechazada."
                    RehabilitarFormularioSolicitud()
                Case "EXPIRADA"
                    tmrPolling.Stop()
                    lblEsperando.Text = "La solicitud vencio sin respuesta. Intenta de nuevo o usa otra via."
                    RehabilitarFormularioSolicitud()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reabre el formulario principal de captura cuando una solicitud remota no termino en aprobacion.
    ''' </summary>
    Private Sub RehabilitarFormularioSolicitud()
        txtClave.Enabled = True
        txtUsuario.Enabled = True
        txtPassword.Enabled = True
        btnAutorizar.Enabled = True
        txtMotivo.Visible = True
        txtMotivo.Text = lblContexto.Text
        btnSolicitar.Visible = True
        lblEsperando.Visible = False
        lblEstado.Text = lblEsperando.Text
    End Sub

    ''' <summary>
    ''' Intenta autorizar por clave rapida cuando hay digitos capturados, o por usuario y contrasena al modo clasico.
    ''' Cualquiera de las dos vias deja los datos del supervisor en el resultado.
    ''' </summary>
    Private Sub Autorizar(sender As Object, e As EventArgs)
        lblEstado.Text = ""
        ' Si hay clave rapida, se valida primero y se salta la via tradicional.
        If Not String.IsNullOrWhiteSpace(txtClave.Text) Then
            AutorizarConClave()
            Return
        End If

        If String.IsNullOrWhiteSpace(txtUsuario.Text) OrElse String.IsNullOrWhiteSpace(txtPassword.Text) Then
            ' If the username is filled but the password is blank, focus moves to the password
            ' with no error message.
            If Not String.IsNullOrWhiteSpace(txtUsuario.Text) Then
                txtPassword.Focus()
                Return
            End If
            lblEstado.Text = "Captura la clave rapida, o usuario y contrasena."
            txtUsuario.Focus()
            Return
        End If

        Try
            ' The username is trimmed and the password is sent exactly as typed.
            Dim sup = ClienteApi.AutorizarSupervisor(txtUsuario.Text.Trim(), txtPassword.Text, _tipoOperacionCodigo, _entidad, _entidadId)
            UsuarioAutorizoId = sup.UsuarioId
            UsuarioAutorizoNombre = sup.UsuarioNombre
            Ficha = sup.Ficha
        Catch ex As InvalidOperationException
            lblEstado.Text = ex.Message
            Return
        Catch ex As Exception
            lblEstado.Text = "No fue posible validar: " & ex.Message
            Return
        End Try

        ' Only the username and password path remembers the supervisor. Quick code and remote
        ' approval leave the saved name unchanged.
        Try
            ConfigCliente.Guardar(ClaveUltimoSupervisor, txtUsuario.Text.Trim())
        Catch ex As Exception
            ' La autorizacion ya comprobo credenciales. Si no se pudo recordar, lo informamos sin bloquear.
            MessageBox.Show("La autorizacion paso, pero no se pudo recordar al supervisor en " & ConfigCliente.Ruta & ": " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        Autorizado = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Valida la clave numerica de cuatro digitos y, si es correcta, deja la autorizacion lista.
    ''' </summary>
    Private Sub AutorizarConClave()
        Dim sup As SupervisorAutorizadoDTO
        Try
            sup = ClienteApi.ValidarClaveAutorizacion(txtClave.Text.Trim(), _tipoOperacionCodigo, _entidad, _entidadId)
        Catch ex As Exception
            lblEstado.Text = "No fue posible validar la clave: " & ex.Message
            ' The code is cleared after any failure, so the next attempt starts from empty digits.
            LimpiarClave()
            Return
        End Try
        ' A Nothing result means the code was rejected or has expired.
        If sup Is Nothing Then
            lblEstado.Text = "Clave invalida o vencida. Genera una nueva o usa usuario y contrasena."
            LimpiarClave()
            Return
        End If

        UsuarioAutorizoId = sup.UsuarioId
        UsuarioAutorizoNombre = sup.UsuarioNombre
        Ficha = sup.Ficha
        Autorizado = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Recorta la clave a cuatro digitos cuando llega un texto mas largo, para mantener la regla de cuatro digitos.
    ''' </summary>
    Private Sub OnClaveTextChanged(sender As Object, e As EventArgs)
        ' MaxLength only limits keyboard typing. Text set in code, such as from the on-screen
        ' keypad, can run longer, so it is cut here. For example, "12345" becomes "1234".
        If txtClave.Text.Length > 4 Then
            txtClave.Text = txtClave.Text.Substring(0, 4)
            ' Moves the caret back to the end after the cut, so the next digit is added at the
            ' end.
            txtClave.SelectionStart = txtClave.Text.Length
        End If
    End Sub

    ''' <summary>
    ''' Vacia el campo de clave para una nueva captura y devuelve el foco listo para seguir tecleando.
    ''' </summary>
    Private Sub LimpiarClave()
        txtClave.Clear()
        txtClave.Focus()
    End Sub

    ''' <summary>
    ''' Cancelar deja la autorizacion en falso para que la pantalla llamadora lo trate como rechazo.
    ''' </summary>
    Private Sub Cancelar(sender As Object, e As EventArgs)
        ' The timer stops first, so a pending poll cannot set a result after the dialog is
        ' cancelled.
        tmrPolling.Stop()
        Autorizado = False
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Toma el último supervisor utilizado en caja y lo pone por defecto para evitar que lo escriba cada vez.
    ''' </summary>
    Private Sub OnFormularioMostrado(sender As Object, e As EventArgs)
        Dim ultimoSupervisor = ConfigCliente.Leer(ClaveUltimoSupervisor)
        ' The saved supervisor is filled in only if the field is still empty.
        If ultimoSupervisor <> "" AndAlso txtUsuario.Text = "" Then
            txtUsuario.Text = ultimoSupervisor
        End If

        ' Si ya hay supervisor recordado, el foco entra directo a la contrasena, que es el dato que siempre cambia.
        If txtUsuario.Text <> "" Then
            txtPassword.Focus()
        Else
            txtUsuario.Focus()
        End If
    End Sub
End Class
