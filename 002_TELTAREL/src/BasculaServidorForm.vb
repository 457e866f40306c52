' Provides a dialog for the scale attached to the machine that runs the server. It reads the
' server's scale settings, shows them in port, baud rate, protocol and register combos, saves any
' edits and then reads one weight through the server as a test. Construir only builds controls.
' Cargar fills them and runs at start, from the refresh button and through CambiosEnVivo.SoloF5.
' CargarCajas must fill the register list before SeleccionarCaja matches the saved register id
' against it. The cajasCargadas flag is shared between those steps and decides whether the
' branch's registers are queried again.
Imports System.Windows.Forms

Public Class BasculaServidorForm
    Inherits Form

    ''' <summary>
    ''' Placeholder kept as the first port item, which PuertoElegido turns back into an empty port
    ''' when saving.
    ''' </summary>
    Private Const SinPuerto As String = "(ninguno)"
    ' True once the branch's registers came from the server.
    Private cajasCargadas As Boolean

    Public Sub New()
        Text = "Bascula del servidor"
        Width = 620
        Height = 480
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        ' Controls must exist before Cargar fills them, and the theme is applied afterwards so it
        ' reaches every control added here.
        Construir()
        Cargar()

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {
            .Text = "La bascula conectada a la maquina que corre el servicio TELTARELServer. " &
                    "Es la que usa el punto de venta web (tableta, o caja con pantalla tactil).",
            .Left = 20, .Top = 15, .Width = 560, .Height = 34
        })

        Dim pnlPuerto As New GroupBox With {.Text = "Puerto", .Left = 20, .Top = 55, .Width = 560, .Height = 160}
        Controls.Add(pnlPuerto)
        ' DropDown lets the user type a port that is not in the list, which is why PuertoElegido
        ' reads Text instead of SelectedItem.
        cboPuerto.DropDownStyle = ComboBoxStyle.DropDown
        UiHelpers.AgregarCampo(pnlPuerto, "Puerto", 20, 30, cboPuerto, 220, 24, UiHelpers.AnchoLabelEstandar)
        Dim btnRefrescarPuertos As New Button With {.Text = ChrW(&H21BB), .Left = 400, .Top = 27, .Width = 34, .Height = 28}
        pnlPuerto.Controls.Add(btnRefrescarPuertos)
        ' Refresh reruns the whole load, so ports are queried again, but registers are reused once
        ' they have loaded.
        AddHandler btnRefrescarPuertos.Click, Sub() Cargar()
        cboBaudRate.DropDownStyle = ComboBoxStyle.DropDownList
        cboBaudRate.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200"})
        ' Default shown until Cargar finds a server rate that is in this fixed list.
        cboBaudRate.SelectedItem = "9600"
        UiHelpers.AgregarCampo(pnlPuerto, "Velocidad (baud)", 20, 68, cboBaudRate, 220, 24, UiHelpers.AnchoLabelEstandar)
        cboProtocolo.DropDownStyle = ComboBoxStyle.DropDownList
        cboProtocolo.Items.AddRange(New Object() {"Torrey", "Rhino"})
        cboProtocolo.SelectedIndex = 0
        UiHelpers.AgregarCampo(pnlPuerto, "Marca / protocolo", 20, 106, cboProtocolo, 220, 24, UiHelpers.AnchoLabelEstandar)

        Dim pnlCaja As New GroupBox With {.Text = "De que caja es", .Left = 20, .Top = 225, .Width = 560, .Height = 80}
        Controls.Add(pnlCaja)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(pnlCaja, "Caja", 20, 30, cboCaja, 320, 24, UiHelpers.AnchoLabelEstandar)

        Dim btnGuardar As New Button With {.Text = "Guardar y pesar", .Left = 20, .Top = 315, .Width = 180, .Height = 34}
        btnGuardar.BackColor = Color.FromArgb(39, 174, 96)
        btnGuardar.ForeColor = Color.White
        Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf GuardarYProbar

        lblPeso.SetBounds(220, 310, 360, 44)
        lblPeso.Font = New Font("Segoe UI", 22, FontStyle.Bold)
        lblPeso.TextAlign = ContentAlignment.MiddleCenter
        lblPeso.BorderStyle = BorderStyle.FixedSingle
        lblPeso.Text = "--"
        Controls.Add(lblPeso)
        lblEstado.SetBounds(20, 360, 560, 40)
        Controls.Add(lblEstado)
        lblRuta.SetBounds(20, 402, 560, 20)
        lblRuta.ForeColor = Color.Gray
        lblRuta.Font = New Font("Segoe UI", 8)
        Controls.Add(lblRuta)

        ' Pressing Enter anywhere on the form saves and tests.
        AcceptButton = btnGuardar
    End Sub

    ''' <summary>
    ''' If the server returns no settings, every combo and status label stays as it was. Otherwise
    ''' the port list is rebuilt each time.
    ''' </summary>
    Private Sub Cargar()
        Try
            CargarCajas()
            Dim cfg = ClienteApi.ObtenerBasculaServidor()
            If cfg Is Nothing Then Return
            cboPuerto.Items.Clear()
            cboPuerto.Items.Add(SinPuerto)
            If cfg.PuertosDisponibles IsNot Nothing Then cboPuerto.Items.AddRange(cfg.PuertosDisponibles.ToArray())
            ' The saved port is added even when the server did not report it as available. For
            ' example, ports COM1 and COM3 with saved port COM5 give the items (ninguno), COM1,
            ' COM3, COM5, and COM5 is selected.
            If Not String.IsNullOrWhiteSpace(cfg.Puerto) AndAlso Not cboPuerto.Items.Contains(cfg.Puerto) Then cboPuerto.Items.Add(cfg.Puerto)
            Dim i = cboPuerto.Items.IndexOf(If(cfg.Puerto, ""))
            ' A blank or missing saved port finds no match (-1), so the placeholder at index 0 is
            ' selected.
            cboPuerto.SelectedIndex = If(i >= 0, i, 0)
            ' A rate outside the fixed list, such as 115200, leaves the previous selection in
            ' place.
            If cfg.BaudRate > 0 Then
                Dim j = cboBaudRate.Items.IndexOf(cfg.BaudRate.ToString())
                If j >= 0 Then cboBaudRate.SelectedIndex = j
            End If
            If Not String.IsNullOrWhiteSpace(cfg.Protocolo) Then
                Dim k = cboProtocolo.Items.IndexOf(cfg.Protocolo)
                If k >= 0 Then cboProtocolo.SelectedIndex = k
            End If
            SeleccionarCaja(cfg.CajaId)
            lblEstado.Text = If(String.IsNullOrWhiteSpace(cfg.Advertencia), "Lista.", cfg.Advertencia)
            lblEstado.ForeColor = If(String.IsNullOrWhiteSpace(cfg.Advertencia), Color.SeaGreen, Color.DarkOrange)
            ' A failed register load replaces both the ready message and any server warning, so
            ' the user knows the register list is incomplete.
            If Not cajasCargadas Then
                lblEstado.Text = "No se pudo cargar la lista de cajas."
                lblEstado.ForeColor = Color.DarkOrange
            End If
            lblRuta.Text = "Se guarda en: " & cfg.RutaConfiguracion
        Catch ex As Exception
            ' Errors from CargarCajas never reach this handler because it swallows its own, so
            ' this reports failures of the settings query.
            lblEstado.Text = "No se pudo consultar el servidor: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Sub CargarCajas()
        ' Registers load only once per form, once the query has worked. Reloads then reuse the
        ' list, so synthetic entries added by SeleccionarCaja persist.
        If cajasCargadas Then Return
        cboCaja.Items.Clear()
        ' Id 0 means no register assigned. If the branch query fails, only this item stays, Cargar
        ' says so, and the next reload queries again.
        cboCaja.Items.Add(New ElementoCaja(0, "(sin asignar)"))
        Try
            For Each caja In ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID)
                cboCaja.Items.Add(New ElementoCaja(caja.Id, caja.Codigo & " - " & caja.Descripcion))
            Next
            cajasCargadas = True
        Catch
        End Try
        cboCaja.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Searches the items by id. An id of 0 always matches the "(sin asignar)" item. An unknown
    ''' positive id, such as 7, is appended as "Caja #7 (de otra sucursal)" when the branch list
    ''' loaded, or as plain "Caja #7" when it did not. A later reload then finds that item, so it is
    ''' not added twice. Negative unknown ids leave the selection unchanged.
    ''' </summary>
    Private Sub SeleccionarCaja(cajaId As Integer)
        For i = 0 To cboCaja.Items.Count - 1
            Dim elemento = TryCast(cboCaja.Items(i), ElementoCaja)
            If elemento IsNot Nothing AndAlso elemento.Id = cajaId Then
                cboCaja.SelectedIndex = i
                Return
            End If
        Next
        If cajaId > 0 Then
            cboCaja.Items.Add(New ElementoCaja(cajaId, "Caja #" & cajaId & If(cajasCargadas, " (de otra sucursal)", "")))
            cboCaja.SelectedIndex = cboCaja.Items.Count - 1
        End If
    End Sub

    Private Sub GuardarYProbar(sender As Object, e As EventArgs)
        Dim caja = TryCast(cboCaja.SelectedItem, ElementoCaja)
        ' Falls back to 9600 and Torrey when nothing valid is selected, and to register 0 when no
        ' item is selected.
        Dim config As New BasculaServidorConfigDTO With {
            .Puerto = PuertoElegido(),
            .BaudRate = CInt(If(TryCast(cboBaudRate.SelectedItem, String), "9600")),
            .Protocolo = If(TryCast(cboProtocolo.SelectedItem, String), "Torrey"),
            .CajaId = If(caja Is Nothing, 0, caja.Id)
        }
        Try
            Dim resp = ClienteApi.GuardarBasculaServidor(config)
            lblEstado.Text = If(resp Is Nothing OrElse String.IsNullOrWhiteSpace(resp.Advertencia), "Guardada.", resp.Advertencia)
            lblEstado.ForeColor = If(resp Is Nothing OrElse String.IsNullOrWhiteSpace(resp.Advertencia), Color.SeaGreen, Color.DarkOrange)
        Catch ex As Exception
            lblEstado.Text = "No se pudo guardar: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
            ' A failed save skips the weight read, so the weight shown never comes from settings
            ' that were not stored.
            Return
        End Try
        ' The weight is read per register, so with no register the test is skipped and the display
        ' is reset.
        If config.CajaId <= 0 Then
            lblPeso.Text = "--"
            Return
        End If
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim pesada = ClienteApi.LeerPesoDelServidor(config.CajaId)
            ' A null reading is shown as 0. An unstable reading gets the suffix, for example
            ' "1.234  (inestable)" depending on how FormatoPos formats it.
            lblPeso.Text = FormatoPos.CantidadPrecisa(If(pesada Is Nothing, 0D, pesada.Peso)) & If(pesada IsNot Nothing AndAlso Not pesada.Estable, "  (inestable)", "")
        Catch ex As Exception
            lblPeso.Text = "--"
            lblEstado.Text = ex.Message
            lblEstado.ForeColor = Color.Firebrick
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' A blank port, or the placeholder chosen, is saved as an empty string.
    ''' </summary>
    Private Function PuertoElegido() As String
        Dim puerto = (If(cboPuerto.Text, "")).Trim()
        Return If(puerto = SinPuerto, "", puerto)
    End Function

    ''' <summary>
    ''' The ComboBox displays each item through ToString, so the text shows while Id is kept for
    ''' saving.
    ''' </summary>
    Private Class ElementoCaja
        Public ReadOnly Id As Integer
        Private ReadOnly texto As String
        Public Sub New(idCaja As Integer, texto As String)
            Me.Id = idCaja
            Me.texto = texto
        End Sub
        Public Overrides Function ToString() As String
            Return texto
        End Function
    End Class
End Class
