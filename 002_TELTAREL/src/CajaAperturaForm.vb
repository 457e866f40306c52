Imports System.Globalization

' ============================================================================
'  RPN POS - Apertura de caja (ventana emergente sencilla)
'
'  El usuario elige la caja a abrir, teclea el FONDO inicial de efectivo con
'  un TECLADO TACTIL (modo numeros), agrega observaciones y confirma ABRIR.
'  Si el usuario es SUPERVISOR (o administrador) elige ademas el cajero a
'  cuyo nombre se abre la caja.
'
'  Sin permiso para abrir turno sin clave, y salvo en cajas de modo kiosco,
'  se pide una ficha de autorizacion de apertura.
'
'  El formato de los controles y el teclado flotante global estan a cargo
'  del tema (TemaVisual + TecladoFlotante), como en el resto del sistema.
' ============================================================================
Public Class CajaAperturaForm
    Inherits Form

    ' Controles principales, accesibles desde las rutinas de llenado y eventos.
    Private ReadOnly cboCaja As New ComboBox
    Private ReadOnly cboCajero As New ComboBox
    Private ReadOnly txtFondoInicial As New TextBox
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly tecladoFondo As New TecladoTactil(ModoTeclado.Numeros)

    ' Datos que se cargan al abrir la ventana.
    Private ReadOnly cajasDisponibles As New List(Of (Id As Integer, Codigo As String, Descripcion As String))
    Private ReadOnly cajerosDisponibles As New List(Of (Id As Integer, Nombre As String))
    Private debeCerrarSinMensaje As Boolean = False
    Private mensajeAlCerrar As String = ""
    ' Si el usuario logeado es supervisor abre la caja EN NOMBRE del cajero que elija.
    Private esSupervisor As Boolean = False
    ' Folio de ficha de la autorizacion de apertura (si se pidio), para
    ' mandarselo a AbrirCaja.
    Private fichaApertura As String = Nothing
    ' Cajas que pueden abrirse en modo desatendido (kiosco): abren sin
    ' ficha de apertura.
    Private ReadOnly cajasKiosco As New HashSet(Of Integer)
    ' True cuando el usuario tiene el permiso posAbrirTurnoSinClave: abre el
    ' turno sin ficha de apertura.
    Private sinClavePorPermiso As Boolean
    ' Grupos de cajas que muestra el selector, heredados de la pantalla desde la
    ' que se abre la apertura.
    Private ReadOnly gruposPermitidos As String

    ' Claves de configuracion local para recordar la ultima caja y el ultimo
    ' fondo inicial abiertos.
    Private Const ClaveUltimaCaja As String = "UltimaCajaAbierta"
    Private Const ClaveUltimoFondo As String = "UltimoFondoApertura"

    ''' <summary>Pide la autorizacion de apertura de caja y guarda su ficha.
    ''' Devuelve False si no se autoriza.</summary>
    Private Function PedirFichaApertura() As Boolean
        ' On approval, the slip number is kept in fichaApertura and sent to AbrirCaja. A refusal
        ' leaves it unchanged.
        Dim resApertura = MotorAutorizacionesPos.SolicitarAutorizacion(
            True, "Apertura de caja", "Apertura de caja",
            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
            "APERTURA_CAJA", Sesion.SucursalPrincipalID, False)
        If Not resApertura.Autorizado Then Return False
        fichaApertura = resApertura.Ficha
        Return True
    End Function

    ''' <summary>
    ''' Construye la ventana. grupos = nombres de los grupos de cajas a mostrar
    ''' en el selector (lista separada por coma); "" o Nothing muestra todas.
    ''' </summary>
    Public Sub New(Optional grupos As String = "")
        ' Nothing is stored as "", which the point-of-sale lookups receive as "all groups".
        gruposPermitidos = If(grupos, "")
        Text = "Apertura de caja"
        Width = 640 : Height = 300
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False

        ' Construir may return early and set the closing flags. The theme is applied afterwards so
        ' it also covers the controls Construir added.
        Construir()

        TemaVisual.AplicarTema(Me)

        ' Si no hay nada que abrir, la ventana avisa (si hay mensaje) y se
        ' cierra en cuanto se muestra.
        If debeCerrarSinMensaje OrElse mensajeAlCerrar <> "" Then
            ' The window cannot close itself from the constructor. It closes once shown, with
            ' Cancel, so the caller sees no register opened.
            AddHandler Shown, Sub()
                                  If mensajeAlCerrar <> "" Then
                                      MessageBox.Show(mensajeAlCerrar, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                  End If
                                  DialogResult = DialogResult.Cancel
                                  Close()
                              End Sub
        End If
    End Sub

    Private Sub Construir()
        ' La apertura solo ofrece las cajas de la sucursal que estan entre las
        ' cajas de punto de venta de los grupos permitidos.
        Dim todas = ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID)
        Dim kiosco As New HashSet(Of Integer)
        ' This set takes every Id returned for the permitted groups, not only kiosk-mode ones. It
        ' is used only to intersect with the branch's registers.
        For Each cd In ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, gruposPermitidos)
            kiosco.Add(cd.Id)
        Next
        todas = todas.Where(Function(c) kiosco.Contains(c.Id)).ToList()

        ' Sin ninguna caja de punto de venta no hay apertura posible aqui: se
        ' explica el motivo y la ventana se cierra.
        If todas.Count = 0 Then
            Dim expl = ClienteApi.ExplicarSinCajas(Sesion.SucursalPrincipalID, gruposPermitidos)
            mensajeAlCerrar = If(expl <> "", expl,
                "Esta sucursal no tiene ninguna caja de punto de venta." &
                Environment.NewLine &
                "En Catalogos > Cajas, la caja lleva un grupo: las de este punto de venta son" &
                Environment.NewLine &
                "las de grupo Mostrador o Tactil. Las de tableta y las de remisiones se abren" &
                Environment.NewLine &
                "desde su propia pantalla.")
            Return
        End If

        ' El supervisor (o el administrador) abre la caja a nombre del cajero
        ' que elija.
        esSupervisor = Sesion.EsAdministradorPerfil OrElse ClienteApi.EsSupervisorCaja(Sesion.UsuarioActualID, Sesion.SucursalPrincipalID)

        ' Cajas en modo kiosco: abren sin ficha de apertura. Si no se pueden
        ' leer, ninguna se trata como kiosco.
        Try
            ' A second call to the same service, guarded on its own. If it fails, no register
            ' counts as kiosk, so a slip is required.
            For Each cm In ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, gruposPermitidos)
                If cm.ModoKiosco Then cajasKiosco.Add(cm.Id)
            Next
        Catch
            cajasKiosco.Clear()
        End Try

        ' Permiso para abrir el turno sin ficha de apertura.
        sinClavePorPermiso = Sesion.TienePermiso("posAbrirTurnoSinClave")

        ' The upfront request is skipped when every register of the point-of-sale groups is
        ' kiosk-mode. The check runs over all of them, including registers already open, so a
        ' refusal closes the window silently before anything else is built.
        If Not esSupervisor AndAlso Not sinClavePorPermiso _
           AndAlso Not todas.All(Function(c) cajasKiosco.Contains(c.Id)) Then
            If Not PedirFichaApertura() Then
                debeCerrarSinMensaje = True
                Return
            End If
        End If

        ' Sesiones abiertas: para no ofrecer una caja que ya esta abierta.
        Dim sesionesAbiertas = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)

        ' Solo se ofrecen las cajas que siguen cerradas.
        cajasDisponibles.AddRange(todas.Where(
            Function(c) Not sesionesAbiertas.Any(Function(s) s.CajaId.HasValue AndAlso s.CajaId.Value = c.Id)) _
            .Select(Function(c) (c.Id, c.Codigo, c.Descripcion)))

        Dim y As Integer = 20

        ' Caja a abrir.
        Controls.Add(New Label() With {.Text = "Caja", .Left = 20, .Top = y, .Width = 120})
        cboCaja.SetBounds(190, y - 3, 190, 26)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        For Each ca In cajasDisponibles
            cboCaja.Items.Add(New KeyValuePair(Of Integer, String)(ca.Id, ca.Codigo & " - " & ca.Descripcion))
        Next
        cboCaja.DisplayMember = "Value" : cboCaja.ValueMember = "Key"
        If cboCaja.Items.Count > 0 Then cboCaja.SelectedIndex = 0
        ' Al reabrir la ventana se recuerda la ultima caja usada (si aun esta
        ' disponible).
        Dim ultCaja = ConfigCliente.Leer(ClaveUltimaCaja)
        For i = 0 To cboCaja.Items.Count - 1
            Dim item = CType(cboCaja.Items(i), KeyValuePair(Of Integer, String))
            ' The key is compared as text. An empty or stale stored value matches nothing, so the
            ' first register stays selected.
            If item.Key.ToString() = ultCaja Then cboCaja.SelectedIndex = i
        Next
        ' The handler is attached after the initial selection, so the title is set by an explicit
        ' call below.
        Controls.Add(cboCaja)
        ' Mientras se cambia la caja se va actualizando el titulo de la ventana
        ' con la caja seleccionada.
        AddHandler cboCaja.SelectedIndexChanged, Sub() ActualizarTituloCaja()
        ' Titulo inicial.
        ActualizarTituloCaja()
        y += 38

        ' Cajero al que se asocia la caja. Solo el SUPERVISOR lo elige; si
        ' abre el cajero, se amarra al suyo. No se ofrecen cajeros que ya
        ' tengan caja abierta en cualquier lado.
        If esSupervisor Then
            Dim todosCajer = ClienteApi.ObtenerCajerosSucursal(Sesion.SucursalPrincipalID)
            ' One lookup per cashier, to find sessions open on any machine.
            cajerosDisponibles.AddRange(todosCajer.Where(Function(c) ClienteApi.ObtenerSesionAbiertaDeUsuarioEnCualquierLado(c.Id) Is Nothing) _
                                        .Select(Function(c) (c.Id, c.Nombre)))
            ' With no free cashier, the window closes with this message before the cash and notes
            ' fields are built.
            If cajerosDisponibles.Count = 0 Then
                mensajeAlCerrar = "Esta sucursal no tiene ningun cajero disponible." &
                    Environment.NewLine &
                    "Todos los cajeros marcados ya tienen una caja abierta en algun equipo," &
                    " o no hay ninguno dado de alta (menu Usuarios, pestaña de sucursales, marca 'Cajero')."
                Return
            End If
            Controls.Add(New Label() With {.Text = "Cajero", .Left = 20, .Top = y, .Width = 120})
            cboCajero.SetBounds(190, y - 3, 190, 26)
            cboCajero.DropDownStyle = ComboBoxStyle.DropDownList
            For Each ca In cajerosDisponibles
                cboCajero.Items.Add(New KeyValuePair(Of Integer, String)(ca.Id, ca.Nombre))
            Next
            cboCajero.DisplayMember = "Value" : cboCajero.ValueMember = "Key"
            If cboCajero.Items.Count > 0 Then cboCajero.SelectedIndex = 0
            Controls.Add(cboCajero)
            y += 38
        End If

        ' Fondo inicial de efectivo: un campo con el teclado tactil al lado para
        ' teclearlo, sin salir de la ventana.
        Controls.Add(New Label() With {.Text = "Fondo inicial de caja", .Left = 20, .Top = y, .Width = 150})
        txtFondoInicial.SetBounds(190, y - 3, 150, 26)
        txtFondoInicial.TextAlign = HorizontalAlignment.Right
        ' Al reabrir la ventana se recuerda el ultimo fondo abierto; si no hay
        ' o no es un numero valido, 0.
        Dim ultFondo As Decimal
        ' A missing, unparseable or negative stored value falls back to "0.00".
        txtFondoInicial.Text = If(Decimal.TryParse(ConfigCliente.Leer(ClaveUltimoFondo), NumberStyles.Number, CultureInfo.InvariantCulture, ultFondo) AndAlso ultFondo >= 0,
                                  ultFondo.ToString("0.00", CultureInfo.InvariantCulture), "0.00")
        Controls.Add(txtFondoInicial)
        ' The keypad's top is aligned with the cash field row; this value is also used for the
        ' final height.
        Dim alturaTecladoY = y - 3
        tecladoFondo.TextoAsociado = txtFondoInicial
        tecladoFondo.SetBounds(400, alturaTecladoY, tecladoFondo.Width, tecladoFondo.Height)
        Controls.Add(tecladoFondo)
        ' The form is widened, if needed, so the keypad fits with a 40 px margin on the right.
        Width = Math.Max(Width, tecladoFondo.Right + 40)
        y += 40

        ' Observaciones
        Controls.Add(New Label() With {.Text = "Observaciones", .Left = 20, .Top = y, .Width = 150})
        y += 23
        txtObservaciones.SetBounds(20, y, 340, 60)
        txtObservaciones.Multiline = True
        Controls.Add(txtObservaciones)
        ' Observaciones reciben el mismo teclado flotante que se usa
        ' a nivel global en los textos de la aplicacion (TecladoFlotante).
        TecladoFlotante.Vincular(txtObservaciones, "Observaciones de la apertura")
        y += 75

        ' Botones
        Dim btnAceptar As New Button() With {.Text = "Abrir caja", .Left = 20, .Top = y, .Width = 200, .Height = 50}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 230, .Top = y, .Width = 150, .Height = 50}
        Controls.AddRange({btnAceptar, btnCancelar})
        AddHandler btnAceptar.Click, AddressOf Aceptar
        AddHandler btnCancelar.Click, AddressOf Cancelar
        AcceptButton = btnAceptar
        CancelButton = btnCancelar

        ' The height takes whichever is lower: the buttons plus 110, or the keypad bottom plus 60.
        Height = Math.Max(y + 110, alturaTecladoY + tecladoFondo.Height + 60)

        ' TabIndex: recorrido del flujo operativo (capturar fondo -> confirmar ->
        ' la caja a abrir -> cajero asociado -> observaciones), no el orden en
        ' que quedaron construidos los controles arriba.
        txtFondoInicial.TabIndex = 0
        btnAceptar.TabIndex = 1
        cboCaja.TabIndex = 2
        cboCajero.TabIndex = 3
        txtObservaciones.TabIndex = 4
        btnCancelar.TabIndex = 5
        ' The keypad is left out of the tab order so Tab moves between the data fields only.
        tecladoFondo.TabStop = False

        ' Al mostrarse la ventana, el foco va al fondo inicial.
        AddHandler Shown, Sub()
                              ' Focus is given only if the window is still open and visible when
                              ' Shown fires.
                              If Not IsDisposed AndAlso Visible Then
                                  txtFondoInicial.Focus()
                                  txtFondoInicial.SelectAll()
                              End If
                          End Sub
    End Sub

    ' Pone el nombre actual de la caja seleccionada
    ' en el titulo de la ventana.
    Private Sub ActualizarTituloCaja()
        If cboCaja.SelectedItem Is Nothing Then
            Text = "Apertura de caja"
            Return
        End If
        Dim ca = CType(cboCaja.SelectedItem, KeyValuePair(Of Integer, String))
        Text = "Apertura de caja  —  " & ca.Value
    End Sub


    Private Sub Aceptar(sender As Object, e As EventArgs)
        Dim fondo As Decimal
        ' Zero is accepted as starting cash; only unparseable or negative values are rejected.
        If Not (Decimal.TryParse(txtFondoInicial.Text, NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture, fondo) _
                OrElse Decimal.TryParse(txtFondoInicial.Text, fondo)) OrElse fondo < 0 Then
            MessageBox.Show("Captura un fondo inicial valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' An empty list (all registers already open) gets its own message, distinct from having no
        ' selection.
        If cboCaja.Items.Count = 0 Then
            MessageBox.Show("Todas las cajas de esta sucursal ya estan abiertas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If cboCaja.SelectedItem Is Nothing Then
            MessageBox.Show("Selecciona la caja a abrir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Si aun no hay ficha de apertura y la caja elegida no es de kiosco,
        ' se pide la autorizacion ahora.
        Dim cajaSel = CType(cboCaja.SelectedItem, KeyValuePair(Of Integer, String))
        Dim cajaIdSel As Integer? = cajaSel.Key
        ' The approval slip is requested at most once per window. After a failed AbrirCaja, a
        ' retry reuses the stored slip, and kiosk registers never ask for one.
        If Not esSupervisor AndAlso Not sinClavePorPermiso AndAlso fichaApertura Is Nothing _
                AndAlso Not cajasKiosco.Contains(cajaIdSel.Value) Then
            If Not PedirFichaApertura() Then Return
        End If

        Dim usuarioIdCaja As Integer
        If esSupervisor Then
            If cboCajero.SelectedItem Is Nothing Then
                MessageBox.Show("Selecciona a nombre de que cajero se abre la caja.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            usuarioIdCaja = CType(cboCajero.SelectedItem, KeyValuePair(Of Integer, String)).Key
        Else
            usuarioIdCaja = Sesion.UsuarioActualID
        End If

        ' El cajero que se amarra a la caja no puede estar ocupado:
        ' si ya tiene una caja abierta en otro lado, se ofrece hacer su corte.
        Dim otraCaja = ClienteApi.ObtenerSesionAbiertaDeUsuarioEnCualquierLado(usuarioIdCaja)
        ' Checked again even for a supervisor, whose list was filtered at load time. State may
        ' have changed since, and the cashier's own id was never filtered.
        If Not otraCaja Is Nothing Then
            Dim maq = If(String.IsNullOrWhiteSpace(otraCaja.Maquina), "", " (desde " & otraCaja.Maquina & ")")
            If MessageBox.Show("Ya hay una caja abierta a nombre de este usuario en '" & otraCaja.SucursalNombre & "'" & maq &
                               ", abierta el " & otraCaja.FechaApertura.ToString(FormatoPos.FormatoFechaHora) & "." & Environment.NewLine &
                               Environment.NewLine &
                               "Por seguridad no se puede abrir una segunda caja para el mismo usuario. Cierrala (haz el corte) antes de abrir esta." & Environment.NewLine &
                               Environment.NewLine & "¿Quieres hacer el corte de esa caja ahora?",
                               Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                Return
            End If
            Using f As New CajaCierreForm(otraCaja, False)
                If f.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
            End Using
            ' After the closing form returns OK, the user's sessions are queried again. If one is
            ' still open, the opening stops without a further message.
            If ClienteApi.ObtenerSesionAbiertaDeUsuarioEnCualquierLado(usuarioIdCaja) IsNot Nothing Then
                Return
            End If
        End If

        ' El usuario debe tener acceso al almacen de la caja. La API lo
        ' revalida; comprobarlo aqui da un mensaje claro en vez del de la
        ' excepcion. Una caja sin almacen asignado abre como siempre.
        Dim almacenDeCaja = ClienteApi.ObtenerAlmacenDeCaja(cajaIdSel.Value)
        ' A register without a warehouse (HasValue False) skips this check.
        If almacenDeCaja.HasValue AndAlso Not ClienteApi.UsuarioTieneAccesoAlmacen(usuarioIdCaja, almacenDeCaja.Value) Then
            MessageBox.Show("Este usuario no tiene acceso al almacen de esta caja." & Environment.NewLine &
                            "Asignaselo en el menu Usuarios, pestana 'Almacenes', antes de abrir esta caja a su nombre.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim idApertura As Long
        Try
            ' If this throws, nothing is saved and the window stays open, so the user can correct
            ' the data and press Abrir caja again.
            idApertura = ClienteApi.AbrirCaja(Sesion.SucursalPrincipalID, usuarioIdCaja, fondo, txtObservaciones.Text.Trim(), cajaIdSel, fichaApertura)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' These settings are saved only after the register is really open. A save failure only
        ' warns, and the method goes on to print and return OK.
        Try
            ConfigCliente.Guardar(ClaveUltimaCaja, cajaIdSel.Value.ToString())
            ' Written with the invariant culture so the read at startup, which also uses the
            ' invariant culture, accepts it. For example, 1500.5 is saved as "1500.5" and shown
            ' next time as "1500.50".
            ConfigCliente.Guardar(ClaveUltimoFondo, fondo.ToString(CultureInfo.InvariantCulture))
        Catch ex As Exception
            MessageBox.Show("La caja quedo abierta, pero no se pudo recordar la caja y el fondo en " &
                            ConfigCliente.Ruta & ": " & ex.Message,
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' Se imprime el ticket de apertura; si algo falla, se avisa.
        Dim linea = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoAperturaCaja(idApertura))
        If linea <> "" Then
            MessageBox.Show("La caja quedo abierta." & linea, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        ' OK is returned only on the path where AbrirCaja succeeded.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub Cancelar(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
