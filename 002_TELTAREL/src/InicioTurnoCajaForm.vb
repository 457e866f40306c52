''' <summary>
''' Ventana que aparece en el login cuando la caja usa bascula: le deja al cajero
''' elegir que impresora usar en ESTA maquina, y probar/configurar la bascula antes
''' de empezar el turno. Siempre se puede continuar sin bascula si la caja no la
''' requiere en este momento.
''' </summary>
Public Class InicioTurnoCajaForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblEstadoBascula As New Label()
    Private ReadOnly lblPeso As New Label()
    Private ReadOnly btnConfigurarBascula As New Button()
    Private ReadOnly cboImpresora As New ComboBox()
    Private ReadOnly btnContinuar As New Button()
    Private ReadOnly btnCancelar As New Button()
    ' True si este form conecto la bascula.
    Private conectadaPorEsteForm As Boolean = False

    Public Sub New()
        Me.Text = "Inicio de turno"
        Me.Width = 520
        Me.Height = 380
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Construir()
        ProbarBasculaGuardada()
        ' Construir runs first so its "Probando..." placeholder is set before
        ' ProbarBasculaGuardada overwrites it with the real result; swapping the two calls would
        ' leave the placeholder showing after the test had finished.
        CargarImpresoras()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Aviso
        Me.Controls.Add(New Label With {.Text = "Esta caja usa bascula. Se intento conectar con la configuracion guardada de esta maquina.",
                                        .Left = 20, .Top = 15, .Width = 400, .Height = 40})

        ' Estado de la bascula
        Me.Controls.Add(New Label With {.Text = "Estado de la bascula", .Left = 20, .Top = 65, .Width = 400,
                                        .Font = New Font(Me.Font, FontStyle.Bold)})
        lblEstadoBascula.SetBounds(20, 88, 460, 24)
        lblEstadoBascula.Text = "Probando..."
        ' The gray "Probando..." text is only visible until the constructor's
        ' ProbarBasculaGuardada call replaces it with a colored outcome: green when connected,
        ' orange when no port is configured, firebrick when connecting fails.
        lblEstadoBascula.ForeColor = Color.Gray
        Me.Controls.Add(lblEstadoBascula)

        lblPeso.SetBounds(20, 115, 400, 50)
        lblPeso.Font = New Font("Segoe UI", 22.0F, FontStyle.Bold)
        lblPeso.TextAlign = ContentAlignment.MiddleCenter
        lblPeso.BorderStyle = BorderStyle.FixedSingle
        lblPeso.Text = "-- kg"
        Me.Controls.Add(lblPeso)

        btnConfigurarBascula.Text = "Configurar / probar bascula..."
        btnConfigurarBascula.SetBounds(20, 175, 240, 30)
        Me.Controls.Add(btnConfigurarBascula)
        AddHandler btnConfigurarBascula.Click, AddressOf AbrirConfiguracionBascula

        ' Impresora
        Me.Controls.Add(New Label With {.Text = "Impresora de tickets de esta maquina", .Left = 20, .Top = 220, .Width = 300})
        cboImpresora.SetBounds(20, 243, 400, 26)
        cboImpresora.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboImpresora)

        ' Botones
        btnContinuar.Text = "Continuar"
        btnContinuar.SetBounds(200, 290, 110, 34)
        btnContinuar.BackColor = Color.FromArgb(39, 174, 96)
        btnContinuar.ForeColor = Color.White
        Me.Controls.Add(btnContinuar)
        AddHandler btnContinuar.Click, AddressOf Continuar

        btnCancelar.Text = "Cancelar"
        btnCancelar.SetBounds(320, 290, 100, 34)
        Me.Controls.Add(btnCancelar)
        ' Cancel closes without calling ImpresoraPos.GuardarImpresora, so the printer choice is
        ' stored only through Continuar.
        AddHandler btnCancelar.Click, Sub()
                                          Me.DialogResult = DialogResult.Cancel
                                          Me.Close()
                                      End Sub

        Me.AcceptButton = btnContinuar
        Me.CancelButton = btnCancelar

        ' Enfoque y orden de tab al ABRIR la ventana: Continuar primero, y la
        ' impresora en segundo. (La impresora no es la operacion principal de
        ' este paso; es solo un ajuste, asi que aqui Continuar sigue siendo la
        ' opcion por defecto y la impresora queda en segundo lugar para cambiarla
        ' con Tab solo cuando haga falta.)
        btnContinuar.TabIndex = 0
        cboImpresora.TabIndex = 1
        btnConfigurarBascula.TabIndex = 2
        btnCancelar.TabIndex = 3
        ' Focus is requested on Shown because a control cannot take focus before the form is
        ' visible, so a Focus call inside the constructor would have no effect.
        AddHandler Me.Shown, Sub() btnContinuar.Focus()
    End Sub

    ''' <summary>Intenta conectar la bascula con la configuracion guardada de esta maquina.</summary>
    Private Sub ProbarBasculaGuardada()
        ' Removing before adding keeps exactly one subscription per handler even though this
        ' method runs again after every configuration dialog; RemoveHandler on a handler that is
        ' not attached does nothing.
        RemoveHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
        RemoveHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion
        AddHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
        AddHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion

        ' An existing connection is kept as is; the saved configuration is not read and
        ' conectadaPorEsteForm stays False.
        If BasculaPos.Conectado Then
            lblEstadoBascula.Text = "Conectada (ya estaba conectada en esta maquina)"
            lblEstadoBascula.ForeColor = Color.DarkGreen
            Return
        End If

        Dim puerto As String = "", velocidad As Integer = 9600
        Dim protocolo As BasculaPos.ProtocoloBascula = Nothing
        BasculaCliente.CargarConfiguracion(puerto, velocidad, protocolo)
        ' CargarConfiguracion fills the variables passed to it, so a blank puerto after the call
        ' means this machine has no saved scale and no connection is attempted.
        If String.IsNullOrWhiteSpace(puerto) Then
            lblEstadoBascula.Text = "Sin configurar en esta maquina. Puedes continuar sin bascula, o configurarla abajo."
            lblEstadoBascula.ForeColor = Color.DarkOrange
            Return
        End If

        Try
            BasculaPos.Conectar(puerto, velocidad, protocolo)
            ' The flag is set only when Conectar returns normally; on an exception it keeps its
            ' previous value and the message is shown instead.
            conectadaPorEsteForm = True
            lblEstadoBascula.Text = "Conectada, esperando datos..."
            lblEstadoBascula.ForeColor = Color.DarkGreen
        Catch ex As Exception
            lblEstadoBascula.Text = "No se pudo conectar: " & ex.Message & ". Puedes continuar sin bascula."
            lblEstadoBascula.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Sub PesoRecibido(peso As Decimal, estable As Boolean)
        ' The scale events may be raised off the UI thread, so updates go through Invoke, which
        ' would throw on a disposed form or one without a window handle; those cases return early
        ' and the reading is dropped.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Me.Invoke(New Action(Sub()
                                 ' N3 always shows three decimals, so a reading of 1.5 becomes
                                 ' "1.500 kg", with the separators of the current culture.
                                 lblPeso.Text = peso.ToString("N3") & " kg"
                                 ' When the reading is not stable the suffix " (moviendose)" is
                                 ' appended; a stable reading shows the text without it.
                                 lblEstadoBascula.Text = "Conectada, recibiendo datos" & If(estable, "", " (moviendose)")
                                 lblEstadoBascula.ForeColor = Color.DarkGreen
                             End Sub))
    End Sub

    Private Sub ErrorDeConexion(mensaje As String)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Me.Invoke(New Action(Sub()
                                 lblEstadoBascula.Text = "Error: " & mensaje & ". Puedes continuar sin bascula."
                                 lblEstadoBascula.ForeColor = Color.Firebrick
                             End Sub))
    End Sub

    Private Sub AbrirConfiguracionBascula(sender As Object, e As EventArgs)
        ' The dialog is modal, so the new test below runs only after the user closes
        ' BasculaConfigForm, and it picks up whatever configuration was saved there.
        Using dlg As New BasculaConfigForm()
            dlg.ShowDialog(Me)
        End Using
        ProbarBasculaGuardada()
    End Sub

    Private Sub CargarImpresoras()
        cboImpresora.Items.Clear()
        ' "(ninguna)" always sits at index 0, ahead of the printer names, and is the fallback
        ' selection.
        cboImpresora.Items.Add("(ninguna)")
        cboImpresora.Items.AddRange(ImpresoraPos.ListarImpresorasDisponibles())
        Dim guardada = ImpresoraPos.CargarImpresoraGuardada()
        ' If the saved name is blank or not among the listed printers, idx ends up -1 and the
        ' selection falls back to 0; a saved printer found at position 3 selects index 3.
        Dim idx = If(String.IsNullOrWhiteSpace(guardada), -1, cboImpresora.Items.IndexOf(guardada))
        cboImpresora.SelectedIndex = If(idx >= 0, idx, 0)
    End Sub

    Private Sub Continuar(sender As Object, e As EventArgs)
        Dim seleccion As String = TryCast(cboImpresora.SelectedItem, String)
        ' "(ninguna)" is stored as an empty string, so an empty saved value later yields no match
        ' and selects "(ninguna)" again in CargarImpresoras.
        ImpresoraPos.GuardarImpresora(If(seleccion = "(ninguna)", "", seleccion))
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Unsubscribing stops BasculaPos from calling into this closed form; the scale connection
        ' itself is left open here.
        RemoveHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
        RemoveHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion
        MyBase.OnFormClosed(e)
    End Sub
End Class
