''' <summary>
''' Pantalla para conectar y configurar una bascula electronica por puerto COM. La configuracion
''' que guarda (puerto, velocidad, protocolo) es propia de esta caja.
'''
''' Nota importante: el parser de la bascula NO esta verificado contra una bascula real. Esta
''' pantalla permite conectar y "leer" para probar; si esa prueba no devuelve un peso razonable,
''' es probable que la velocidad o el formato de bytes sean distintos al modelo conectado.
''' </summary>
Public Class BasculaConfigForm

    ''' <summary>
    ''' Inicializa y carga esta pantalla de configuracion de bascula.
    ''' </summary>
    Public Sub New()
        Me.Text = "Configuracion de bascula"
        Me.Width = 480
        Me.Height = 470
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Construir runs first because it fills the port list; the saved port is only selected if
        ' it is already in that list.
        Me.Construir()
        Me.CargarConfiguracionGuardada()
        ' The theme is applied last so it reaches every control added above.
        TemaVisual.AplicarTema(Me)
    End Sub

    ' Construye el layout de controles dentro del formulario.
    Private Sub Construir()
        ' Puerto COM.
        Me.Controls.Add(New Label() With {.Text = "Puerto COM", .Left = 20, .Top = 20, .Width = 100})
        cboPuerto.SetBounds(140, 17, 150, 26)
        cboPuerto.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboPuerto)
        Dim btnActualizar As New Button() With {.Text = "↻", .Left = 300, .Top = 16, .Width = 34, .Height = 28}
        Me.Controls.Add(btnActualizar)
        AddHandler btnActualizar.Click, Sub() CargarPuertos()

        ' Velocidad (baud).
        Me.Controls.Add(New Label() With {.Text = "Velocidad (baud)", .Left = 20, .Top = 58, .Width = 100})
        cboBaudRate.SetBounds(140, 55, 150, 26)
        cboBaudRate.DropDownStyle = ComboBoxStyle.DropDownList
        ' Speeds are stored as strings. Saved values are matched with baudRate.ToString() and read
        ' back with CInt, so every item must stay a plain integer.
        cboBaudRate.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200"})
        cboBaudRate.SelectedItem = "9600"
        Me.Controls.Add(cboBaudRate)

        ' Marca / protocolo.
        Me.Controls.Add(New Label() With {.Text = "Marca / protocolo", .Left = 20, .Top = 96, .Width = 115})
        cboProtocolo.SetBounds(140, 93, 150, 26)
        cboProtocolo.DropDownStyle = ComboBoxStyle.DropDownList
        ' These texts must equal the ProtocoloBascula member names, because saved values are
        ' selected with protocolo.ToString(). Any text other than "Rhino" is treated as Torrey.
        cboProtocolo.Items.AddRange(New Object() {"Torrey", "Rhino"})
        cboProtocolo.SelectedIndex = 0
        Me.Controls.Add(cboProtocolo)

        ' Conectar / desconectar.
        btnConectar.Text = "Conectar y probar"
        btnConectar.SetBounds(20, 135, 180, 34)
        Me.Controls.Add(btnConectar)
        AddHandler btnConectar.Click, AddressOf ConectarOdesconectar

        ' Estado de la conexion.
        lblEstadoConexion.SetBounds(20, 175, 430, 22)
        lblEstadoConexion.Text = "Desconectada"
        lblEstadoConexion.ForeColor = Color.Firebrick
        Me.Controls.Add(lblEstadoConexion)

        ' Pedir peso manualmente (para modelos que no transmiten solos).
        btnLeerPeso.Text = "Leer peso"
        btnLeerPeso.SetBounds(20, 205, 180, 30)
        Me.Controls.Add(btnLeerPeso)
        AddHandler btnLeerPeso.Click, AddressOf LeerPeso

        Me.Controls.Add(New Label() With {.Text = "Peso leido:", .Left = 210, .Top = 211, .Width = 100, .Font = New Font(Me.Font, FontStyle.Bold)})

        ' Display grande del peso.
        lblPeso.SetBounds(20, 245, 420, 70)
        lblPeso.Font = New Font("Segoe UI", 36, FontStyle.Bold)
        lblPeso.Text = "0.000 kg"
        lblPeso.TextAlign = ContentAlignment.MiddleCenter
        lblPeso.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(lblPeso)

        ' Estabilidad.
        lblEstabilidad.SetBounds(20, 320, 420, 24)
        lblEstabilidad.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(lblEstabilidad)

        Me.Controls.Add(New Label() With {.Text = "El parser no esta verificado contra bascula real. Si el peso no aparece o esta mal, prueba otra velocidad o consigue una captura de bytes del puerto COM.", .Left = 20, .Top = 352, .Width = 420, .Height = 44, .ForeColor = Color.DarkOrange, .Font = New Font("Segoe UI", 8)})

        ' Guardar configuracion sin conectar.
        btnGuardar.Text = "Guardar configuracion"
        btnGuardar.SetBounds(280, 135, 170, 34)
        Me.Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf GuardarConfiguracion

        ' Ports are listed here, before CargarConfiguracionGuardada runs, so that the saved port
        ' can be found with Items.Contains.
        Me.CargarPuertos()
    End Sub

    ''' <summary>
    ''' Repuebla el combo de puertos COM disponibles en esta maquina, conservando la seleccion
    ''' actual si esta todavia presente.
    ''' </summary>
    Private Sub CargarPuertos()
        ' Read before Clear, which drops the selection. For example, "COM3" stays selected if it
        ' is still present; otherwise the first port is selected.
        Dim anterior = TryCast(cboPuerto.SelectedItem, String)
        cboPuerto.Items.Clear()
        cboPuerto.Items.AddRange(BasculaPos.ListarPuertosDisponibles())
        If cboPuerto.Items.Count = 0 Then
            ' With no ports the combo is left with no selection, and both connecting and saving
            ' refuse to go on.
            Return
        End If

        Dim idx As Integer = If(anterior IsNot Nothing, cboPuerto.Items.IndexOf(anterior), -1)
        cboPuerto.SelectedIndex = If(idx >= 0, idx, 0)
    End Sub

    ' Carga la configuracion guardada en esta caja y la refleja en los combos.
    Private Sub CargarConfiguracionGuardada()
        Dim puerto As String = ""
        Dim baudRate As Integer = 9600
        Dim protocolo As BasculaPos.ProtocoloBascula = BasculaPos.ProtocoloBascula.Torrey
        BasculaCliente.CargarConfiguracion(puerto, baudRate, protocolo)

        ' A saved port that is not connected right now is not shown. The first available port
        ' stays selected, and saving replaces the stored one.
        If Not String.IsNullOrWhiteSpace(puerto) AndAlso cboPuerto.Items.Contains(puerto) Then
            cboPuerto.SelectedItem = puerto
        End If
        ' A speed outside the list leaves the 9600 chosen in Construir.
        If cboBaudRate.Items.Contains(baudRate.ToString()) Then
            cboBaudRate.SelectedItem = baudRate.ToString()
        End If
        cboProtocolo.SelectedItem = protocolo.ToString()
    End Sub

    ' Abre o cierra el puerto COM segun se encuentre y, al conectar, guarda la misma configuracion
    ' que "Guardar configuracion". Si por algun motivo no se puede guardar, la conexion en vivo
    ' queda activa de todas formas: el guardado es secundario y nunca bloquea conectar en pruebas.
    Private Sub ConectarOdesconectar(sender As Object, e As EventArgs)
        If BasculaPos.Conectado Then
            ' Desconectar
            BasculaPos.Desconectar()
            ' Handlers are removed on every disconnect because each connect adds them again.
            ' Without this, a later connect would run each handler twice.
            RemoveHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
            RemoveHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion
            btnConectar.Text = "Conectar y probar"
            lblEstadoConexion.Text = "Desconectada"
            lblEstadoConexion.ForeColor = Color.Firebrick
            Return
        End If

        If cboPuerto.SelectedItem Is Nothing Then
            MessageBox.Show("Selecciona un puerto COM. Si no aparece ninguno, verifica que la bascula este conectada y que Windows le haya asignado un puerto.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' Subscribing before opening the port means nothing the connection raises after it
            ' opens is missed.
            AddHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
            AddHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion

            Dim protocolo = If(cboProtocolo.SelectedItem.ToString() = "Rhino",
                               BasculaPos.ProtocoloBascula.Rhino,
                               BasculaPos.ProtocoloBascula.Torrey)

            BasculaPos.Conectar(cboPuerto.SelectedItem.ToString(), CInt(cboBaudRate.SelectedItem.ToString()), protocolo)
            btnConectar.Text = "Desconectar"
            lblEstadoConexion.Text = "Conectada -- toca ""Leer peso"""
            lblEstadoConexion.ForeColor = Color.DarkGreen
        Catch ex As Exception
            RemoveHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
            RemoveHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion
            MessageBox.Show("No se pudo abrir el puerto: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Guarda la misma configuracion que usa "Guardar configuracion", asi se queda fija en esta
        ' caja; se hace despues de abrir el puerto a proposito, para que un fallo al escribir el
        ' archivo de configuracion no impida conectar ni probar.
        Try
            ' The protocol is computed again because the earlier variable only exists inside the
            ' first Try.
            Dim protocolo = If(cboProtocolo.SelectedItem.ToString() = "Rhino",
                               BasculaPos.ProtocoloBascula.Rhino,
                               BasculaPos.ProtocoloBascula.Torrey)
            BasculaCliente.GuardarConfiguracion(cboPuerto.SelectedItem.ToString(), CInt(cboBaudRate.SelectedItem.ToString()), protocolo)
            lblEstadoConexion.Text = "Conectada y guardada para esta caja -- toca ""Leer peso"""
        Catch ex As Exception
            ' This only warns. The port opened above stays connected.
            MessageBox.Show("La bascula conecto, pero no se pudo guardar su configuracion en " & ConfigCliente.Ruta & ": " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Manda pedir el peso y espera el evento PesoRecibido.
    Private Sub LeerPeso(sender As Object, e As EventArgs)
        If Not BasculaPos.Conectado Then
            MessageBox.Show("Conecta la bascula primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The weight is not returned here. It arrives through PesoRecibido, so if the scale never
        ' answers, the screen does not change.
        BasculaPos.SolicitarPeso()
    End Sub

    ' Pinta un peso recibido. El evento llega desde un hilo secundario, se despacha al hilo del
    ' form con Invoke.
    Private Sub PesoRecibido(peso As Decimal, estable As Boolean)
        ' Events can still arrive after the form is closed, and Invoke cannot run on a disposed
        ' form.
        If Me.IsDisposed Then Return
        Me.Invoke(New Action(Sub()
                                 ' N3 always shows three decimals: 1.5 is shown as "1.500 kg",
                                 ' using the current culture's separators.
                                 lblPeso.Text = peso.ToString("N3") & " kg"
                                 lblEstabilidad.Text = If(estable, "Estable", "Inestable / en movimiento")
                                 lblEstabilidad.ForeColor = If(estable, Color.DarkGreen, Color.DarkOrange)
                                 lblEstadoConexion.Text = "Conectada, recibiendo datos"
                             End Sub))
    End Sub

    ' Muestra un error reportado por la conexion.
    Private Sub ErrorDeConexion(mensaje As String)
        If Me.IsDisposed Then Return
        Me.Invoke(New Action(Sub() lblEstadoConexion.Text = "Error: " & mensaje))
    End Sub

    ' Guarda la configuracion elegida sin conectar / desconectar.
    Private Sub GuardarConfiguracion(sender As Object, e As EventArgs)
        ' Only the port can lack a selection; speed and protocol get a default in Construir.
        If cboPuerto.SelectedItem Is Nothing Then
            MessageBox.Show("Selecciona un puerto COM antes de guardar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim protocolo = If(cboProtocolo.SelectedItem.ToString() = "Rhino",
                           BasculaPos.ProtocoloBascula.Rhino,
                           BasculaPos.ProtocoloBascula.Torrey)
        BasculaCliente.GuardarConfiguracion(cboPuerto.SelectedItem.ToString(), CInt(cboBaudRate.SelectedItem.ToString()), protocolo)
        MessageBox.Show("Configuracion guardada. Esta caja usara estos datos para conectar con la bascula.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' Se asegura de soltar los eventos de BasculaPos al cerrar la pantalla.
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' BasculaPos is referenced through its type, so its events would keep calling this closed
        ' form. Removing a handler that was never added has no effect.
        RemoveHandler BasculaPos.PesoRecibido, AddressOf PesoRecibido
        RemoveHandler BasculaPos.ErrorConexion, AddressOf ErrorDeConexion
        MyBase.OnFormClosed(e)
    End Sub
End Class
