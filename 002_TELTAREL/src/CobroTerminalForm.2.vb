''' <summary>
''' Monitor vivo de un cobro mandado a una terminal de banco. Al abrirse se
''' despierta el aparato y se espera la tarjeta: se consulta el cobro cada dos
''' segundos en el servidor y se pinta el estado. Cuando el banco aprueba, la
''' ventana cierra sola; si no hay pago en el tiempo de la terminal o el cobro
''' se cancela, la ventana queda abierta con la razón para que la cajera lo
''' resuelva: reintentar, pasarlo a manual o cancelar. Cerrar la ventana por
''' la X equivale a cancelar: no existe forma de irse dejando un cobro
''' colgado.
''' </summary>
Public Class CobroTerminalForm
    Inherits Form

    Private ReadOnly terminal As TerminalParaCobroDTO
    Private ReadOnly importe As Decimal
    Private ReadOnly cajaSesionId As Long?
    Private ReadOnly referenciaVenta As String

    Private ReadOnly lblImporte As New Label()
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly lblDetalle As New Label()
    Private ReadOnly btnCancelar As New Button()
    Private ReadOnly btnReintentar As New Button()
    Private ReadOnly btnManual As New Button()
    Private WithEvents reloj As New Timer() With {.Interval = 2000}

    Private cobro As CobroTerminalDTO
    Private consultando As Boolean = False
    Private cerrandoSolo As Boolean = False
    Private manual As Boolean = False

    ''' <summary>El cobro aprobado por el banco, o Nothing si no se cobró por terminal.</summary>
    Public ReadOnly Property CobroAprobado As CobroTerminalDTO
        Get
            ' Only a charge the bank approved is returned; a cancelled, expired or failed one
            ' reads as Nothing, just like a charge that was never sent.
            Return If(cobro IsNot Nothing AndAlso cobro.Aprobado, cobro, Nothing)
        End Get
    End Property

    ''' <summary>True si la cajera prefirió capturar a mano la confirmación del aparato.</summary>
    Public ReadOnly Property PasarACapturaManual As Boolean
        Get
            Return manual
        End Get
    End Property

    Public Sub New(nombreForma As String, importe As Decimal, terminal As TerminalParaCobroDTO, cajaSesionId As Long?, referenciaVenta As String)
        Me.terminal = terminal
        Me.importe = importe
        Me.cajaSesionId = cajaSesionId
        Me.referenciaVenta = referenciaVenta

        ' The caller must pass a terminal: a Nothing terminal throws here, before the form is
        ' built.
        Text = "Cobro con " & nombreForma & " - terminal " & terminal.Proveedor
        Width = 620
        Height = 420
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        lblImporte.SetBounds(20, 25, 560, 66)
        lblImporte.TextAlign = ContentAlignment.MiddleCenter
        lblImporte.Font = New Font("Segoe UI", 34, FontStyle.Bold)
        lblImporte.Text = FormatoPos.MonedaConSigno(importe)
        Controls.Add(lblImporte)

        lblEstado.SetBounds(20, 100, 560, 46)
        lblEstado.TextAlign = ContentAlignment.MiddleCenter
        lblEstado.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lblEstado.Text = "Despertando la terminal..."
        Controls.Add(lblEstado)

        lblDetalle.SetBounds(20, 150, 560, 90)
        lblDetalle.TextAlign = ContentAlignment.MiddleCenter
        lblDetalle.Font = New Font("Segoe UI", 11)
        lblDetalle.Text = ""
        Controls.Add(lblDetalle)

        btnCancelar.SetBounds(230, 260, 160, 46)
        btnCancelar.Text = "Cancelar cobro"
        Controls.Add(btnCancelar)
        AddHandler btnCancelar.Click, AddressOf CancelarCobro

        btnReintentar.SetBounds(120, 260, 180, 46)
        btnReintentar.Text = "Reintentar"
        btnReintentar.Visible = False
        Controls.Add(btnReintentar)
        ' Retry runs Arrancar again, which sends a new charge and replaces the reference held in
        ' cobro.
        AddHandler btnReintentar.Click, Sub() Arrancar()

        btnManual.SetBounds(310, 260, 190, 46)
        btnManual.Text = "Cobrar en el aparato"
        btnManual.Visible = False
        Controls.Add(btnManual)
        AddHandler btnManual.Click, AddressOf PasarAManual
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The charge is sent only once the window is visible, so the cashier sees the state labels
        ' while the request is pending.
        Arrancar()
    End Sub

    Private Sub Arrancar()
        btnReintentar.Visible = False
        btnManual.Visible = False
        btnCancelar.Visible = True
        btnCancelar.Enabled = True
        lblEstado.Text = "Despertando la terminal..."
        lblEstado.ForeColor = SystemColors.ControlText
        lblDetalle.Text = "Terminal " & terminal.Proveedor & " " & terminal.SerialPos
        ' Lets the labels repaint before the blocking server call below freezes the UI thread.
        Application.DoEvents()

        Try
            cobro = ClienteApi.CobrarEnTerminal(terminal.TerminalId, importe, referenciaVenta, cajaSesionId, 0D)
        Catch ex As Exception
            ' With cobro still Nothing, the timer is never started and Cancel closes without
            ' calling the server.
            Fallo("No se pudo mandar el cobro", ex.Message)
            Exit Sub
        End Try

        Pintar()
        reloj.Start()
    End Sub

    Private Sub Latido() Handles reloj.Tick
        ' Stops a tick from starting a second query while one is still running.
        If consultando OrElse cobro Is Nothing Then Exit Sub
        consultando = True
        Try
            cobro = ClienteApi.ConsultarCobroTerminal(cobro.Id)
        Catch ex As Exception
            ' A failed query leaves cobro and the timer as they were, so the next tick retries.
            ' Exit Sub still runs Finally, which clears the flag.
            lblDetalle.Text = "Sin respuesta del servidor; reintentando..."
            Exit Sub
        Finally
            consultando = False
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        If cobro Is Nothing Then Exit Sub
        Select Case cobro.Estado
            Case "CREADO", "PENDIENTE"
                lblEstado.Text = "Pasa la tarjeta en la terminal"
                lblEstado.ForeColor = SystemColors.ControlText
                lblDetalle.Text = "Referencia " & cobro.Referencia & Environment.NewLine &
                    "La venta se emite sola en cuanto el banco apruebe."
            Case "COMPLETADO"
                ' The timer stops before the pause and Close, so no tick can query or repaint a
                ' window that is closing.
                reloj.Stop()
                lblEstado.Text = "APROBADO"
                lblEstado.ForeColor = Color.FromArgb(0, 150, 60)
                lblDetalle.Text = "Autorizacion " & cobro.Autorizacion
                btnCancelar.Visible = False
                ' Refresh paints APROBADO before the 600 ms sleep blocks the UI thread, then the
                ' window closes with OK.
                Refresh()
                Threading.Thread.Sleep(600)
                ' Set before Close so OnFormClosing does not treat this exit as the X and cancel
                ' an approved charge.
                cerrandoSolo = True
                DialogResult = DialogResult.OK
                Close()
            Case Else
                Fallo(EtiquetaDeEstado(cobro.Estado), If(cobro.Mensaje, ""))
        End Select
    End Sub

    Private Function EtiquetaDeEstado(estado As String) As String
        Select Case estado
            Case "CANCELADO" : Return "Cobro cancelado"
            Case "EXPIRADO" : Return "La terminal ya no espera"
            Case "ERROR" : Return "La terminal rechazo el cobro"
            ' Unknown states are shown as the raw code.
            Case Else : Return estado
        End Select
    End Function

    ''' <summary>
    ''' Stops polling and swaps Cancel for Retry and Manual. The window stays open so the cashier
    ''' decides.
    ''' </summary>
    Private Sub Fallo(titulo As String, detalle As String)
        reloj.Stop()
        lblEstado.Text = titulo
        lblEstado.ForeColor = Color.Red
        lblDetalle.Text = If(String.IsNullOrWhiteSpace(detalle), "", detalle & Environment.NewLine) &
            "Si la terminal SI cobro, no lo intentes otra vez: revisa Tesoreria > Cobros de terminal sin venta."
        btnCancelar.Visible = False
        btnReintentar.Visible = True
        btnManual.Visible = True
    End Sub

    Private Sub PasarAManual(sender As Object, e As EventArgs)
        ' Closes with Cancel like a cancellation. Callers tell the two apart through
        ' PasarACapturaManual.
        manual = True
        cerrandoSolo = True
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub CancelarCobro(sender As Object, e As EventArgs)
        If cobro Is Nothing Then
            cerrandoSolo = True
            DialogResult = DialogResult.Cancel
            Close()
            Exit Sub
        End If

        btnCancelar.Enabled = False
        lblEstado.Text = "Cancelando..."
        Refresh()

        Try
            ' If this call throws, cobro keeps its last known state and the window stays open
            ' while polling continues.
            cobro = ClienteApi.CancelarCobroTerminal(cobro.Id)
        Catch ex As Exception
            ' Si no se pudo cancelar, la ventana sigue abierta y se sigue consultando.
            lblEstado.Text = "No se pudo cancelar el cobro"
            lblDetalle.Text = ex.Message
            btnCancelar.Enabled = True
            Exit Sub
        End Try
        btnCancelar.Enabled = True

        ' The bank may have approved before the cancellation reached it; then the approved path
        ' runs and the window closes with OK.
        If cobro IsNot Nothing AndAlso cobro.Aprobado Then
            Pintar()
        Else
            reloj.Stop()
            cerrandoSolo = True
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Cerrar la ventana por la X equivale a cancelar el cobro: no se vale
        ' soltar un cobro de terminal a medio caminar. Las salidas normales
        ' marcan cerrandoSolo antes de llegar aquí.
        If Not cerrandoSolo AndAlso cobro IsNot Nothing AndAlso Not cobro.Terminado Then
            e.Cancel = True
            ' CancelarCobro ends in a Close with cerrandoSolo set, or in the approved path, so the
            ' second closing passes.
            CancelarCobro(Nothing, EventArgs.Empty)
            ' If that call already closed the form, this close goes ahead and keeps its result.
            e.Cancel = Not cerrandoSolo
            Exit Sub
        End If
        reloj.Stop()
        MyBase.OnFormClosing(e)
    End Sub
End Class
