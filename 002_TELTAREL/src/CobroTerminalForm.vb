Imports System.ComponentModel

''' <summary>
''' Cobro con tarjeta en una terminal: manda el importe a la terminal y consulta su estado cada
''' dos segundos hasta que el banco lo aprueba o lo rechaza. Permite cancelar, reintentar o pasar
''' a captura manual; la ventana no se cierra mientras el cobro siga vivo.
''' </summary>
Public Class CobroTerminalForm
    Inherits Form

    Private ReadOnly terminal As TerminalParaCobroDTO
    Private ReadOnly importe As Decimal
    Private ReadOnly cajaSesionId As Long?
    Private ReadOnly referenciaVenta As String

    Private cobro As CobroTerminalDTO
    ''' <summary>
    ''' Ticks run on the UI thread every 2000 ms. The timer is started only in Arrancar, after the
    ''' charge was created.
    ''' </summary>
    Private WithEvents reloj As New Timer With {.Interval = 2000}
    Private consultando As Boolean = False

#Disable Warning IDE0044, IDE0052
    Private ReadOnly lblImporte As New Label
    Private ReadOnly lblEstado As New Label
    Private ReadOnly lblDetalle As New Label
    Private ReadOnly btnCancelar As New Button
    Private ReadOnly btnReintentar As New Button
    Private ReadOnly btnManual As New Button
#Enable Warning IDE0044, IDE0052

    ''' <summary>Cobro ya aprobado por el banco (para que la pantalla de cobro lo capture); nulo
    ''' si se cancelo o fallo.</summary>
    Public ReadOnly Property CobroAprobado As CobroTerminalDTO
        Get
            ' Callers get the charge only when Aprobado is true. A cancelled, failed or
            ' still-pending charge yields Nothing.
            Return If(cobro IsNot Nothing AndAlso cobro.Aprobado, cobro, Nothing)
        End Get
    End Property

    Private cerrandoSolo As Boolean = False
    Private manual As Boolean = False

    ''' <summary>True si el operador eligio capturar el cobro a mano.</summary>
    Public ReadOnly Property PasarACapturaManual As Boolean
        Get
            Return manual
        End Get
    End Property

    Sub New(nombreForma As String, importe As Decimal, terminal As TerminalParaCobroDTO,
            cajaSesionId As Long?, referenciaVenta As String)

        Me.terminal = terminal
        Me.importe = importe
        Me.cajaSesionId = cajaSesionId
        Me.referenciaVenta = referenciaVenta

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
        AddHandler btnReintentar.Click, Sub() Arrancar()

        btnManual.SetBounds(310, 260, 190, 46)
        btnManual.Text = "Cobrar en el aparato"
        btnManual.Visible = False
        Controls.Add(btnManual)
        AddHandler btnManual.Click, AddressOf PasarAManual

    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Arrancar()
    End Sub

    ''' <summary>Manda el cobro a la terminal y arranca el seguimiento.</summary>
    Private Sub Arrancar()

        btnReintentar.Visible = False
        btnManual.Visible = False
        btnCancelar.Visible = True
        btnCancelar.Enabled = True
        lblEstado.Text = "Despertando la terminal..."
        lblEstado.ForeColor = SystemColors.ControlText
        lblDetalle.Text = "Terminal " & terminal.Proveedor & " " & terminal.SerialPos
        ' Lets the labels repaint before CobrarEnTerminal blocks the UI thread.
        Application.DoEvents()

        Try
            cobro = ClienteApi.CobrarEnTerminal(terminal.TerminalId, importe, referenciaVenta,
                                                cajaSesionId, 0D)
        Catch ex As Exception
            Fallo("No se pudo mandar el cobro", ex.Message)
            Return
        End Try

        ' Pintar runs before the timer starts, so the state returned on creation shows without
        ' waiting two seconds for the first tick.
        Pintar()
        reloj.Start()

    End Sub

    Private Sub Latido() Handles reloj.Tick
        ' Un latido por vez: si la terminal tarda en contestar (red cortada), no apilamos llamadas.
        If consultando OrElse cobro Is Nothing Then Exit Sub
        ' Finally clears the flag even when the Catch exits early. A failed query keeps the
        ' previous cobro, and the timer tries again on the next tick.
        consultando = True
        Try
            cobro = ClienteApi.ConsultarCobroTerminal(cobro.Id)
        Catch ex As Exception
            lblDetalle.Text = "Sin respuesta del servidor; reintentando..."
            Exit Sub
        Finally
            consultando = False
        End Try

        Pintar()

    End Sub

    ''' <summary>Actualiza la pantalla segun el estado del cobro y cierra el formulario al terminar.</summary>
    Private Sub Pintar()

        If cobro Is Nothing Then Exit Sub

        ' States are compared as exact strings. Any state not listed here, including unknown ones,
        ' is handled as a failure.
        Select Case cobro.Estado
            Case "CREADO", "PENDIENTE"
                lblEstado.Text = "Pasa la tarjeta en la terminal"
                lblEstado.ForeColor = SystemColors.ControlText
                lblDetalle.Text = "Referencia " & cobro.Referencia & Environment.NewLine &
                                  "La venta se emite sola en cuanto el banco apruebe."
            Case "COMPLETADO"
                ' Polling stops here so no further query is made for an approved charge.
                reloj.Stop()
                lblEstado.Text = "APROBADO"
                lblEstado.ForeColor = Color.FromArgb(0, 150, 60)
                lblDetalle.Text = "Autorizacion " & cobro.Autorizacion
                btnCancelar.Visible = False
                ' Refresh paints APROBADO before Sleep blocks the UI thread for 600 ms.
                Refresh()
                Threading.Thread.Sleep(600)
                ' Set before Close so OnFormClosing lets the approved charge close without
                ' cancelling it.
                cerrandoSolo = True
                DialogResult = DialogResult.OK
                Close()
            Case Else
                ' Estado final sin aprobar (cancelado, rechazado o expirado): el operador decide
                ' si reintenta, lo captura a mano o cobra de otra forma.
                Fallo(EtiquetaDeEstado(cobro.Estado), If(cobro.Mensaje, ""))
        End Select

    End Sub

    Private Function EtiquetaDeEstado(estado As String) As String
        Select Case estado
            Case "CANCELADO" : Return "Cobro cancelado"
            Case "EXPIRADO" : Return "La terminal ya no espera"
            Case "ERROR" : Return "La terminal rechazo el cobro"
            ' Unrecognised states are shown to the operator as the raw string.
            Case Else : Return estado
        End Select
    End Function

    ''' <summary>
    ''' Stops polling but keeps cobro. Reintentar then calls Arrancar, which sends a new charge
    ''' instead of querying this one again.
    ''' </summary>
    Private Sub Fallo(titulo As String, detalle As String)
        reloj.Stop()
        lblEstado.Text = titulo
        lblEstado.ForeColor = Color.Red
        lblDetalle.Text = If(String.IsNullOrWhiteSpace(detalle), "",
                             detalle & Environment.NewLine) &
                          "Si la terminal SI cobro, no lo intentes otra vez: revisa " &
                          "Tesoreria > Cobros de terminal sin venta."
        ' Tras la falla se ofrece reintentar o pasar a captura manual; ya no se ofrece cancelar.
        btnCancelar.Visible = False
        btnReintentar.Visible = True
        btnManual.Visible = True
    End Sub

    ''' <summary>Cierra esta pantalla y pide capturar el cobro a mano.</summary>
    Private Sub PasarAManual(sender As Object, e As EventArgs)
        ' The dialog returns Cancel in this case too. Callers tell manual capture apart from a
        ' cancel through PasarACapturaManual.
        manual = True
        cerrandoSolo = True
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub CancelarCobro(sender As Object, e As EventArgs)

        ' Si el cobro no llego a crearse, no hay nada que cancelar en la terminal.
        If cobro Is Nothing Then
            cerrandoSolo = True
            DialogResult = DialogResult.Cancel
            Close()
            Exit Sub
        End If

        ' Disabled while the blocking cancel call runs, so a second click cannot send another
        ' request.
        btnCancelar.Enabled = False
        lblEstado.Text = "Cancelando..."
        Refresh()

        Try
            ' If this call throws, cobro keeps its last known value and the window stays open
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
        ' The response may come back approved. Pintar then shows the returned state instead of
        ' closing as cancelled.
        If cobro IsNot Nothing AndAlso cobro.Aprobado Then
            ' Se alcanzo a aprobar mientras se pedia la cancelacion: se sigue como un cobro aprobado.
            Pintar()
        Else
            reloj.Stop()
            cerrandoSolo = True
            DialogResult = DialogResult.Cancel
            Close()
        End If

    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only a live charge (created and not Terminado) blocks closing. Once cerrandoSolo is set,
        ' or the charge has ended, the form closes normally.
        If Not cerrandoSolo AndAlso cobro IsNot Nothing AndAlso Not cobro.Terminado Then
            ' No se cierra con la equis hasta que se cancele o se apruebe el cobro.
            e.Cancel = True
            ' Closing with the X becomes a cancel request. CancelarCobro sets cerrandoSolo before
            ' its own Close.
            CancelarCobro(Nothing, EventArgs.Empty)
            ' If that call already closed the form, this close goes ahead and keeps its result.
            e.Cancel = Not cerrandoSolo
            Exit Sub
        End If
        ' Polling stops on every path that actually closes.
        reloj.Stop()
        MyBase.OnFormClosing(e)
    End Sub

End Class
