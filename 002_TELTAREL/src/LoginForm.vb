Imports System.Text.Json
Imports TELTAREL.Offline

''' <summary>
''' La entrada al sistema. Se entra como usuario (la pantalla de inicio la decide su perfil) o
''' como caja (el shell del cajero). La terminal recuerda en cliente.json el ultimo acceso: el
''' modo, el usuario y la empresa. Sin respuesta del servidor se entra en contingencia con lo
''' guardado en esta terminal.
''' </summary>
Public Class LoginForm
    Inherits Form

    Private ReadOnly rdoUsuario As New RadioButton() With {.Text = "Usuario", .Checked = True, .AutoSize = True}
    Private ReadOnly rdoCaja As New RadioButton() With {.Text = "Caja", .AutoSize = True}
    Private ReadOnly cboEmpresa As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtClave As New TextBox() With {.UseSystemPasswordChar = True}
    Private ReadOnly btnEntrar As New Button() With {.Text = "Entrar", .Width = 130, .Height = 36}
    Private ReadOnly btnSalir As New Button() With {.Text = "Salir", .Width = 130, .Height = 36}
    Private ReadOnly lnkServidor As New LinkLabel() With {.Text = "Servidor...", .AutoSize = True}
    Private ReadOnly lblServidor As New Label() With {.ForeColor = Color.Gray, .AutoEllipsis = True}
    Private ReadOnly lblMensaje As New Label() With {.ForeColor = Color.Firebrick}

    ''' <summary>El ultimo acceso de esta terminal (cliente.json).</summary>
    Private _ultimo As ConfigCliente.UltimoAccesoTerminal
    ''' <summary>El servidor no contesto: se entra con lo guardado localmente.</summary>
    Private _servidorNoRespondio As Boolean
    ''' <summary>La empresa con la que paso el ultimo intento.</summary>
    Private _esquemaAutenticado As String = ""

    Public Sub New()
        Text = "TELTAREL - Entrar"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        ClientSize = New Size(470, 330)

        Dim lblTitulo As New Label() With {.Text = "TELTAREL", .Font = New Font("Segoe UI", 18.0!, FontStyle.Bold),
            .Left = 20, .Top = 14, .Width = 420, .Height = 40}
        rdoUsuario.Location = New Point(130, 62)
        rdoCaja.Location = New Point(240, 62)
        UiHelpers.AgregarCampo(Me, "Empresa", 20, 100, cboEmpresa, 300, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Usuario", 20, 138, txtUsuario, 300, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Contrasena", 20, 176, txtClave, 300, 24, 110, Nothing)
        lblMensaje.SetBounds(20, 208, 430, 40)
        btnEntrar.Location = New Point(130, 252)
        btnSalir.Location = New Point(270, 252)
        lblServidor.SetBounds(20, 300, 330, 20)
        lnkServidor.Location = New Point(370, 300)

        AddHandler btnEntrar.Click, AddressOf Entrar
        AddHandler btnSalir.Click, Sub() Close()
        AddHandler lnkServidor.LinkClicked, AddressOf ElegirServidor
        Controls.AddRange(New Control() {lblTitulo, rdoUsuario, rdoCaja, lblMensaje, btnEntrar, btnSalir, lblServidor, lnkServidor})
        AcceptButton = btnEntrar

        Try
            _ultimo = ConfigCliente.LeerUltimoAcceso()
        Catch
            _ultimo = New ConfigCliente.UltimoAccesoTerminal
        End Try
        rdoCaja.Checked = _ultimo.EsCaja
        txtUsuario.Text = _ultimo.Usuario

        ConexionUI.ActivarSeleccionTextoAlEntrar(Me)
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, AddressOf AlMostrar
    End Sub

    Private Sub AlMostrar(sender As Object, e As EventArgs)
        ' Sin servidor configurado, lo primero es elegirlo.
        If ClienteApi.UrlBase = "" Then ElegirServidor(Nothing, EventArgs.Empty)
        CargarEmpresas()
        If txtUsuario.Text <> "" Then txtClave.Focus() Else txtUsuario.Focus()
    End Sub

    ''' <summary>Las empresas de la instalacion; sin servidor, solo la del ultimo acceso.</summary>
    Private Sub CargarEmpresas()
        lblServidor.Text = If(ClienteApi.UrlBase = "", "Sin servidor configurado", "Servidor: " & ClienteApi.UrlBase)
        cboEmpresa.Items.Clear()
        _servidorNoRespondio = False
        Dim empresas As List(Of EmpresaInstalacionDTO) = Nothing
        Cursor = Cursors.WaitCursor
        Try
            empresas = ClienteApi.ObtenerEmpresasInstalacion()
        Catch ex As Exception
            _servidorNoRespondio = ServidorNoDisponibleException.Es(ex)
            lblMensaje.ForeColor = Color.DarkOrange
            lblMensaje.Text = If(_servidorNoRespondio, "El servidor no contesta: se puede entrar sin servidor si esta terminal ya lo preparo.", ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try
        If empresas IsNot Nothing Then
            For Each emp In empresas
                cboEmpresa.Items.Add(emp)
                If String.Equals(emp.Esquema, _ultimo.Esquema, StringComparison.OrdinalIgnoreCase) Then cboEmpresa.SelectedItem = emp
            Next
        ElseIf _ultimo.Esquema <> "" Then
            cboEmpresa.Items.Add(New EmpresaInstalacionDTO With {.Esquema = _ultimo.Esquema, .Nombre = _ultimo.Esquema})
        End If
        If cboEmpresa.SelectedIndex < 0 AndAlso cboEmpresa.Items.Count > 0 Then cboEmpresa.SelectedIndex = 0
        ' Con una sola empresa no hay nada que elegir.
        cboEmpresa.Enabled = cboEmpresa.Items.Count > 1
    End Sub

    Private Sub ElegirServidor(sender As Object, e As EventArgs)
        Using f As New ConfiguracionServidorForm()
            If f.ShowDialog(Me) = DialogResult.OK AndAlso sender IsNot Nothing Then CargarEmpresas()
        End Using
    End Sub

    ''' <summary>
    ''' Autentica y deja lista la sesion. Devuelve "" si paso, o el texto de por que no. Sin
    ''' empresa elegida y sin servidor, se entra a la empresa del ultimo acceso.
    ''' </summary>
    Private Function Intentar(usuario As String, clave As String, esquema As String) As String
        esquema = If(esquema, "").Trim()
        If esquema = "" AndAlso _servidorNoRespondio Then esquema = If(_ultimo?.Esquema, "")
        Dim ctx As ContextoSesion = Nothing
        If Not _servidorNoRespondio Then
            Try
                ctx = ClienteApi.Login(usuario, clave, esquema)
                If ctx Is Nothing Then Return "Usuario o contrasena incorrectos."
            Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
                _servidorNoRespondio = True
            Catch ex As Exception
                Return ex.Message
            End Try
        End If
        If ctx Is Nothing Then
            Dim mensaje As String = Nothing
            Dim contexto As String = Nothing
            EntrarSinServidor(esquema, usuario, clave, contexto, mensaje)
            If contexto Is Nothing Then Return If(mensaje, "No se puede entrar sin servidor.")
            ctx = JsonSerializer.Deserialize(Of ContextoSesion)(contexto, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        End If
        Sesion.Actual = ctx
        _esquemaAutenticado = esquema
        Return ""
    End Function

    Private Sub Entrar(sender As Object, e As EventArgs)
        lblMensaje.ForeColor = Color.Firebrick
        lblMensaje.Text = ""
        Dim usuario = txtUsuario.Text.Trim()
        If usuario = "" Then
            lblMensaje.Text = "Escribe tu usuario."
            txtUsuario.Focus()
            Return
        End If
        Dim empresa = TryCast(cboEmpresa.SelectedItem, EmpresaInstalacionDTO)
        btnEntrar.Enabled = False
        Cursor = Cursors.WaitCursor
        Dim fallo As String
        Try
            fallo = Intentar(usuario, txtClave.Text, If(empresa?.Esquema, ""))
        Finally
            Cursor = Cursors.Default
            btnEntrar.Enabled = True
        End Try
        If fallo <> "" Then
            lblMensaje.Text = fallo
            txtClave.SelectAll()
            txtClave.Focus()
            Return
        End If

        Dim modo = If(rdoCaja.Checked, ConfigCliente.ModoAccesoCaja, ConfigCliente.ModoAccesoUsuario)
        Try
            ConfigCliente.GuardarUltimoAcceso(modo, usuario, _esquemaAutenticado)
        Catch
            ' Sin permiso de escritura se entra igual; solo no se recuerda el acceso.
        End Try
        ' Con servidor, la contingencia de esta terminal arranca (espejo, latido y entrega de lo
        ' pendiente); sin servidor ya la arranco LoginLocal.
        If Not _servidorNoRespondio Then IniciarContingencia()

        Dim inicio As Form = Nothing
        AbrirPantallaDeInicio(rdoCaja.Checked, inicio)
        txtClave.Clear()
        If inicio Is Nothing Then
            lblMensaje.ForeColor = Color.DarkGreen
            lblMensaje.Text = "Sesion iniciada como " & usuario & "."
            Return
        End If
        Hide()
        ' Al cerrar la pantalla principal termina la aplicacion.
        AddHandler inicio.FormClosed, Sub() Close()
        inicio.Show()
    End Sub

    ' LoginForm.Inicio.vb: lo que sigue a la autenticacion y depende de las pantallas y de la
    ' contingencia (Offline/). Sin esa pieza en el build, la sesion queda iniciada y la forma
    ' de entrada lo dice.

    ''' <summary>Sin servidor: la entrada con lo que esta terminal recuerda (contexto en JSON).</summary>
    Partial Private Sub EntrarSinServidor(esquema As String, usuario As String, clave As String,
                                          ByRef contexto As String, ByRef mensaje As String)
    End Sub

    ''' <summary>Con servidor: arranca la contingencia de esta terminal.</summary>
    Partial Private Sub IniciarContingencia()
    End Sub

    ''' <summary>La pantalla que sigue a la entrada: el shell de caja o la del perfil.</summary>
    Partial Private Sub AbrirPantallaDeInicio(comoCaja As Boolean, ByRef inicio As Form)
    End Sub

End Class
