''' <summary>
''' Pantalla de configuracion de la bascula del servidor, la que usa el punto de venta web (la
''' tableta, o una caja con pantalla tactil). Guarda en el servidor los datos de conexion
''' (puerto, velocidad, marca) y la caja a la que pertenece la bascula.
''' No conecta la bascula en vivo como la pantalla de Windows: al guardar, pide al servidor el
''' peso de la caja elegida. Por eso la prueba depende de que el servicio TELTARELServer este
''' corriendo en esa maquina.
''' </summary>
Public Class BasculaServidorForm

    ' Texto del primer elemento del combo de puertos, ademas de los puertos reales del servidor.
    Private Const SinPuerto As String = "(ninguno)"

    ' Indica si la lista de cajas ya se cargo del servidor.
    Private cajasCargadas As Boolean

    Public Sub New()
        Me.Text = "Bascula del servidor"
        Me.Width = 620
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Me.Construir()
        ' Cargar needs the controls built by Construir.
        Me.Cargar()
        TemaVisual.AplicarTema(Me)
        ' F5 vuelve a cargar los datos.
        CambiosEnVivo.SoloF5(Me, AddressOf Me.Cargar)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "La bascula conectada a la maquina que corre el servicio TELTARELServer. Es la que usa el punto de venta web (tableta, o caja con pantalla tactil).", .Left = 20, .Top = 15, .Width = 560, .Height = 34})

        ' ---- Puerto COM (de la maquina del servidor) ----
        Dim grpPuerto As New GroupBox() With {.Text = "Puerto", .Left = 20, .Top = 55, .Width = 560, .Height = 160}
        Me.Controls.Add(grpPuerto)

        ' This combo is editable, unlike the speed and protocol ones, so a port the server does
        ' not list can be typed. PuertoElegido reads Text for that reason.
        cboPuerto.DropDownStyle = ComboBoxStyle.DropDown
        UiHelpers.AgregarCampo(grpPuerto, "Puerto", 20, 30, cboPuerto, 220, 24, 95, Nothing)
        ' El boton para refrescar lista de puertos en vivo; el combo arranca vacio y lo llena
        ' Cargar.
        Dim btnRefrescar As New Button() With {.Text = "↻", .Left = 400, .Top = 27, .Width = 34, .Height = 28}
        grpPuerto.Controls.Add(btnRefrescar)
        ' Refreshing reloads everything from the server, so unsaved edits in the combos are
        ' replaced.
        AddHandler btnRefrescar.Click, Sub() Cargar()

        cboBaudRate.DropDownStyle = ComboBoxStyle.DropDownList
        cboBaudRate.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200"})
        cboBaudRate.SelectedItem = "9600"
        UiHelpers.AgregarCampo(grpPuerto, "Velocidad (baud)", 20, 68, cboBaudRate, 220, 24, 95, Nothing)

        cboProtocolo.DropDownStyle = ComboBoxStyle.DropDownList
        cboProtocolo.Items.AddRange(New Object() {"Torrey", "Rhino"})
        cboProtocolo.SelectedIndex = 0
        UiHelpers.AgregarCampo(grpPuerto, "Marca / protocolo", 20, 106, cboProtocolo, 220, 24, 95, Nothing)

        ' ---- A que caja pertenece ----
        Dim grpCaja As New GroupBox() With {.Text = "De que caja es", .Left = 20, .Top = 225, .Width = 560, .Height = 80}
        Me.Controls.Add(grpCaja)

        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpCaja, "Caja", 20, 30, cboCaja, 320, 24, 95, Nothing)

        ' ---- Guardar y medir ----
        Dim btnGuardar As New Button() With {.Text = "Guardar y pesar", .Left = 20, .Top = 315, .Width = 180, .Height = 34}
        btnGuardar.BackColor = Color.FromArgb(39, 174, 96)
        btnGuardar.ForeColor = Color.White
        Me.Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Me.GuardarYProbar

        lblPeso.SetBounds(220, 310, 360, 44)
        lblPeso.Font = New Font("Segoe UI", 22, FontStyle.Bold)
        lblPeso.TextAlign = ContentAlignment.MiddleCenter
        lblPeso.BorderStyle = BorderStyle.FixedSingle
        lblPeso.Text = "--"
        Me.Controls.Add(lblPeso)

        lblEstado.SetBounds(20, 360, 560, 40)
        Me.Controls.Add(lblEstado)

        lblRuta.SetBounds(20, 402, 560, 20)
        lblRuta.ForeColor = Color.Gray
        lblRuta.Font = New Font("Segoe UI", 8)
        Me.Controls.Add(lblRuta)

        Me.AcceptButton = btnGuardar
    End Sub

    ''' <summary>
    ''' Pide al servidor la configuracion guardada de su bascula y la pinta en los campos. Se usa
    ''' al abrir la pantalla y tambien con el boton de refrescar.
    ''' </summary>
    Private Sub Cargar()
        Try
            CargarCajas()
            Dim e = ClienteApi.ObtenerBasculaServidor()
            ' With no response the fields and status keep whatever they showed before.
            If e Is Nothing Then Return

            cboPuerto.Items.Clear()
            ' Index 0 is always "(ninguno)". PuertoElegido turns it into an empty port.
            cboPuerto.Items.Add(SinPuerto)
            If e.PuertosDisponibles IsNot Nothing Then cboPuerto.Items.AddRange(e.PuertosDisponibles.ToArray())
            ' Si el puerto configurado no figura en la lista (no esta conectado por ahora), lo
            ' muestra de todas formas para no borrar la configuracion al guardar.
            If Not String.IsNullOrWhiteSpace(e.Puerto) AndAlso Not cboPuerto.Items.Contains(e.Puerto) Then
                cboPuerto.Items.Add(e.Puerto)
            End If
            ' A Nothing port becomes "", which is not in the list, so the selection falls back to
            ' index 0.
            Dim idx As Integer = cboPuerto.Items.IndexOf(If(e.Puerto, ""))
            cboPuerto.SelectedIndex = If(idx >= 0, idx, 0)

            ' Zero, or a speed outside the list, keeps the current selection.
            If e.BaudRate > 0 Then
                Dim idxBaud As Integer = cboBaudRate.Items.IndexOf(e.BaudRate.ToString())
                If idxBaud >= 0 Then cboBaudRate.SelectedIndex = idxBaud
            End If
            If Not String.IsNullOrWhiteSpace(e.Protocolo) Then
                Dim idxProto As Integer = cboProtocolo.Items.IndexOf(e.Protocolo)
                If idxProto >= 0 Then cboProtocolo.SelectedIndex = idxProto
            End If

            ' This must follow CargarCajas so the saved id can be matched against the loaded
            ' registers.
            SeleccionarCaja(e.CajaId)

            lblEstado.Text = If(String.IsNullOrWhiteSpace(e.Advertencia), "Lista.", e.Advertencia)
            lblEstado.ForeColor = If(String.IsNullOrWhiteSpace(e.Advertencia), Color.SeaGreen, Color.DarkOrange)
            If Not cajasCargadas Then
                lblEstado.Text = "No se pudo cargar la lista de cajas."
                lblEstado.ForeColor = Color.DarkOrange
            End If
            lblRuta.Text = "Se guarda en: " & e.RutaConfiguracion
        Catch ex As Exception
            lblEstado.Text = "No se pudo consultar el servidor: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
        End Try
    End Sub

    ' Carga las cajas de la sucursal principal en la lista, conservando la primera opcion
    ' ("sin asignar") para poder guardar la configuracion sin elegir caja.
    Private Sub CargarCajas()
        ' The list is only filled once it has loaded. Later refreshes keep it, including any
        ' entries added by SeleccionarCaja.
        If cajasCargadas Then Return
        cboCaja.Items.Clear()
        ' Id 0 means unassigned. GuardarYProbar reads no weight for ids of 0 or below.
        cboCaja.Items.Add(New ElementoCaja(0, "(sin asignar)"))
        Try
            For Each caja In ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID)
                cboCaja.Items.Add(New ElementoCaja(caja.Id, caja.Codigo & " - " & caja.Descripcion))
            Next
            cajasCargadas = True
        Catch ex As Exception
            ' La lista de cajas es secundaria; si falla, se sigue con la opcion "sin asignar".
        End Try
        ' If loading the registers fails, the list holds only the unassigned option.
        cboCaja.SelectedIndex = 0
    End Sub

    ' Posiciona la caja elegida en la lista, o la agrega si es de otra sucursal y no aparece.
    Private Sub SeleccionarCaja(cajaId As Integer)
        For i As Integer = 0 To cboCaja.Items.Count - 1
            Dim caja = TryCast(cboCaja.Items(i), ElementoCaja)
            ' Id 0 matches the "(sin asignar)" entry.
            If caja IsNot Nothing AndAlso caja.Id = cajaId Then
                cboCaja.SelectedIndex = i
                Return
            End If
        Next
        ' A missing id of 0 or below leaves the current selection unchanged.
        If cajaId > 0 Then
            ' For example, id 7 adds "Caja #7 (de otra sucursal)". A later refresh finds this
            ' entry in the loop instead of adding it again.
            cboCaja.Items.Add(New ElementoCaja(cajaId, "Caja #" & cajaId & If(cajasCargadas, " (de otra sucursal)", "")))
            cboCaja.SelectedIndex = cboCaja.Items.Count - 1
        End If
    End Sub

    ' Lee de los campos, guarda en el servidor y, ya guardado, pide al instante el primer peso de
    ' esta bascula para verificarla.
    Private Sub GuardarYProbar(sender As Object, e As EventArgs)
        Dim caja = TryCast(cboCaja.SelectedItem, ElementoCaja)
        ' When nothing is selected, 9600, "Torrey" and register 0 are sent.
        Dim config As New BasculaServidorConfigDTO With {
            .Puerto = PuertoElegido(),
            .BaudRate = CInt(If(TryCast(cboBaudRate.SelectedItem, String), "9600")),
            .Protocolo = If(TryCast(cboProtocolo.SelectedItem, String), "Torrey"),
            .CajaId = If(caja Is Nothing, 0, caja.Id)
        }

        Try
            Dim estado = ClienteApi.GuardarBasculaServidor(config)
            lblEstado.Text = If(estado Is Nothing OrElse String.IsNullOrWhiteSpace(estado.Advertencia), "Guardada.", estado.Advertencia)
            lblEstado.ForeColor = If(estado Is Nothing OrElse String.IsNullOrWhiteSpace(estado.Advertencia), Color.SeaGreen, Color.DarkOrange)
        Catch ex As Exception
            lblEstado.Text = "No se pudo guardar: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
            ' The weight is only requested after the save succeeds, so the test uses the settings
            ' just stored.
            Return
        End Try

        ' The server weight is requested by register id, so without a register there is nothing to
        ' read.
        If config.CajaId <= 0 Then
            lblPeso.Text = "--"
            Return
        End If

        ' Pide el primer peso para confirmar que el puerto y el protocolo son los correctos.
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim peso = ClienteApi.LeerPesoDelServidor(config.CajaId)
            ' A Nothing response is shown as 0. "(inestable)" is only added when a response came
            ' back and reports that the weight is not stable.
            lblPeso.Text = FormatoPos.CantidadPrecisa(If(peso Is Nothing, 0D, peso.Peso)) & If(peso IsNot Nothing AndAlso Not peso.Estable, "  (inestable)", "")
        Catch ex As Exception
            lblPeso.Text = "--"
            lblEstado.Text = ex.Message
            lblEstado.ForeColor = Color.Firebrick
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ' Puerto elegido en el combo. Vacio si es el primer elemento "(ninguno)", para dejarlo por
    ' detectar al guardar.
    Private Function PuertoElegido() As String
        ' Text is read rather than SelectedItem so that typed ports are accepted. It is trimmed
        ' because spaces would otherwise be sent as part of the port name.
        Dim seleccionado = If(cboPuerto.Text, "").Trim()
        Return If(seleccionado = SinPuerto, "", seleccionado)
    End Function

    ' Elemento del combo de cajas, con la leyenda en pantalla y el id en el que se guarda.
    Private Class ElementoCaja
        Public ReadOnly Id As Integer
        Private ReadOnly texto As String
        Public Sub New(id As Integer, texto As String)
            Me.Id = id
            Me.texto = texto
        End Sub
        ''' <summary>
        ''' The combo shows ToString, so the label is shown while the Id is what gets saved.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return texto
        End Function
    End Class
End Class
