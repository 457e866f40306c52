''' <summary>
''' Lists money waiting to be received (deposits from the other company and money transfers) and
''' lets the user receive each item by typing what they actually counted, or reject a deposit.
''' Cargar rebuilds the whole list from two API calls when the form is shown and again after every
''' receive or reject, through BeginInvoke. Each row's lambdas capture that item's id and declared
''' amount. When the counted amount differs from the declared one, InputBoxSimple must return a
''' reason before the server is called. The shared tooltip is cleared on each rebuild and disposed
''' when the form closes.
''' </summary>
Public Class DepositosPorRecibirForm
    Inherits Form

    ''' <summary>
    ''' Rows stack vertically with no wrapping, and the panel scrolls when they overflow, because
    ''' each row gets a fixed width taken from ClientSize.
    ''' </summary>
    Private ReadOnly lista As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True,
        .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(12)}
    ''' <summary>
    ''' One tooltip serves every row, so Cargar calls RemoveAll on it before disposing the old row
    ''' controls.
    ''' </summary>
    Private ReadOnly tip As New ToolTip

    Public Sub New()
        Text = "Dinero por recibir"
        ' The size is clamped to the primary screen's working area. A 1366×728 area gives 900×600,
        ' and an 800×600 area gives 760×540.
        ClientSize = New Size(Math.Min(900, Screen.PrimaryScreen.WorkingArea.Width - 40), Math.Min(600, Screen.PrimaryScreen.WorkingArea.Height - 60))
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        Controls.Add(lista)
        Controls.Add(lblResumen)
        ConteoGrid.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown, so the window is already visible when the API calls run and
        ' when any message box is owned by it.
        AddHandler Shown, Sub() Cargar()
        AddHandler FormClosed, Sub() tip.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the list: it clears the old rows, fetches deposits and transfers, writes the
    ''' summary, then adds transfer rows before deposit rows.
    ''' </summary>
    Private Sub Cargar()
        tip.RemoveAll()
        ' The loop keeps removing the first child until none are left, because the collection
        ' shrinks on each pass. Each removed child is disposed to free its handle.
        While lista.Controls.Count > 0
            Dim c = lista.Controls(0)
            lista.Controls.Remove(c)
            c.Dispose()
        End While

        Dim deps As List(Of DepositoHermanaDTO)
        Dim envios As List(Of EnvioDineroDTO)
        ' Both calls share one Try. If either one fails, the summary shows the error and the list
        ' stays empty.
        Try
            deps = ClienteApi.ObtenerDepositosPorRecibir()
            envios = ClienteApi.ObtenerEnviosPorRecibir()
        Catch ex As Exception
            lblResumen.Text = "No se pudieron consultar: " & ex.Message
            Return
        End Try

        ' Counts and sums both kinds together. For example, deposits of 100 and 50 plus one
        ' transfer of 30 give "3 por recibir" with a total of 180.
        Dim total = deps.Count + envios.Count
        lblResumen.Text = If(total <> 0,
            total & " por recibir: " & FormatoPos.MonedaConSigno(deps.Sum(Function(d) d.Total) + envios.Sum(Function(e) e.Importe)) & "   ·   cuenta y escribe lo que recibiste",
            "No tienes dinero por recibir.")

        ' Envíos de dinero pendientes de recibir
        For Each e In envios
            AgregarEnvio(e)
        Next

        ' Depósitos que la otra empresa hizo
        For Each d In deps
            ' Controls are placed from the row's right edge. At a width of 850, the textbox spans
            ' 388–528, Recibir spans 538–778, ✕ spans 786–838, and the label spans 12–382.
            Dim p As New Panel With {
                .Width = ClientSize.Width - 50, .Height = 76, .Margin = New Padding(0, 0, 0, 8),
                .BackColor = TemaVisual.Superficie}
            ' Lo que SÍ contó: se sugiere lo que el otro dijo, pero se sabe el real.
            ' Si difiere, entra lo contado y se pide el motivo.
            Dim txtImp As New TextBox With {.Left = p.Width - 462, .Top = 12, .Width = 140,
                .AutoSize = False, .Height = 52, .Font = New Font("Segoe UI", 14.0!), .TextAlign = HorizontalAlignment.Right,
                .Text = d.Total.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}
            ' For a transfer, the label shows the origin only when OrigenRepositorio is not empty.
            ' Any other medium reads "entra a" plus the repository.
            Dim lbl As New Label With {.AutoSize = False, .Left = 12, .Top = 8, .Width = p.Width - 480, .Height = 60,
                .Font = New Font("Segoe UI", 11.0!),
                .Text = d.Empresa & "   " & FormatoPos.MonedaConSigno(d.Total) & vbCrLf &
                    d.Tipo & " " & d.Folio & "   ·   " & d.Fecha.ToString(FormatoPos.FormatoFechaHora) & "   ·   " & If(d.Medio = "TRANSFERENCIA", "transferencia" & If(d.OrigenRepositorio <> "", " desde " & d.OrigenRepositorio, "") & " · entra al banco ", "entra a ") & d.Repositorio &
                    If(String.IsNullOrEmpty(d.Motivo), "", vbCrLf & d.Motivo)}
            ' A deposit that already has a Motivo shows it in red on a third line, so both the
            ' label and the row grow.
            If Not String.IsNullOrEmpty(d.Motivo) Then
                lbl.ForeColor = Color.FromArgb(192, 57, 43)
                lbl.Height = 84
                p.Height = 100
            End If

            Dim btn As New Button With {.Text = "Recibir", .Left = p.Width - 312, .Top = 12, .Width = 240, .Height = 52, .BackColor = Color.FromArgb(39, 174, 96),
                .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 12.0!)}
            Dim btnRech As New Button With {.Text = "✕", .Left = p.Width - 64, .Top = 12, .Width = 52, .Height = 52, .Font = New Font("Segoe UI", 14.0!)}
            tip.SetToolTip(btn, If(d.Medio = "TRANSFERENCIA", "La transferencia entra al banco ", "El efectivo entra a ") & d.Repositorio & " y se abona a la cuenta por cobrar de " & d.Empresa & ", a lo más viejo; lo que sobre queda a su favor.")
            tip.SetToolTip(btnRech, "Rechazarlo (no mueve nada; la otra empresa verá el motivo)")
            tip.SetToolTip(txtImp, "Lo que CONTASTE. Si es distinto de lo que declaró la otra empresa, entra lo contado y se pide el motivo.")
            p.Controls.Add(txtImp)

            ' The click handlers below use these copies instead of reading the DTO again.
            Dim idDep = d.Id
            Dim impDe = d.Total
            Dim emp = d.Empresa
            AddHandler btn.Click, Sub()
                                      Try
                                          Dim impR As Decimal
                                          ' Commas and "$" are removed and the invariant culture
                                          ' is used, so "1,250.50" and "$1,250.50" both parse as
                                          ' 1250.50. A deposit must be greater than zero.
                                          If Not Decimal.TryParse(txtImp.Text.Replace(",", "").Replace("$", "").Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, impR) OrElse impR <= 0 Then
                                              MessageBox.Show(Me, "Escribe lo que contaste (mayor que cero).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
                                          End If
                                          ' After rounding to cents, a difference of more than
                                          ' half a cent means any real cent difference. For
                                          ' example, 100.01 against 100.00 needs a reason, while
                                          ' 100.004 rounds to 100.00 and does not.
                                          impR = Math.Round(impR, 2)
                                          Dim motivo = ""
                                          If Math.Abs(impR - impDe) > 0.005D Then
                                              ' A blank or cancelled reason stops the receive
                                              ' before anything is sent.
                                              motivo = InputBoxSimple("Contaste " & FormatoPos.MonedaConSigno(impR) & " y " & emp & " declaró " & FormatoPos.MonedaConSigno(impDe) & "." & vbCrLf & "¿Por qué la diferencia?", "Recibir")
                                              If String.IsNullOrWhiteSpace(motivo) Then Return
                                          End If
                                          ' Disabling the button blocks a second click while the
                                          ' call runs. The rebuild replaces it afterwards anyway.
                                          btn.Enabled = False
                                          Dim idRec = ClienteApi.ConfirmarBandejaHermana(idDep, New ResolverBandejaRequestDTO With {.MontoRecibido = impR, .Motivo = motivo})
                                          ' A receipt print is attempted only when the server
                                          ' returns an id above zero. Any non-empty text from that
                                          ' attempt is shown after "Recibido.".
                                          Dim t = If(idRec > 0, TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(idRec)), "")
                                          If t <> "" Then MessageBox.Show(Me, "Recibido." & t, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                      Catch ex As Exception
                                          MessageBox.Show(Me, "No se recibió: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                      End Try
                                      ' The rebuild is queued instead of called directly, because
                                      ' Cargar disposes this very button while its Click handler
                                      ' is still running. The rebuild runs after failures too.
                                      BeginInvoke(New Action(AddressOf Cargar))
                                  End Sub
            ' Rejecting needs only a reason, not an amount. A blank reason cancels.
            AddHandler btnRech.Click, Sub()
                                          Dim motivo = InputBoxSimple("¿Por qué se rechaza el depósito de " & FormatoPos.MonedaConSigno(impDe) & "?", "Rechazar")
                                          If String.IsNullOrWhiteSpace(motivo) Then Return
                                          Try
                                              ClienteApi.RechazarBandejaHermana(idDep, motivo)
                                          Catch ex As Exception
                                              MessageBox.Show(Me, "No se rechazó: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                          End Try
                                          BeginInvoke(New Action(AddressOf Cargar))
                                      End Sub

            p.Controls.AddRange({lbl, btn, btnRech})
            lista.Controls.Add(p)
        Next
    End Sub

    ' Un envío de dinero por recibir: se escribe lo contado y se toca Recibir.
    Private Sub AgregarEnvio(e As EnvioDineroDTO)
        Dim p As New Panel With {
            .Width = ClientSize.Width - 50, .Height = 76, .Margin = New Padding(0, 0, 0, 8),
            .BackColor = TemaVisual.Superficie}
        ' Lo que SÍ contó, contra lo despachado: entra lo contado; si difiere, la diferencia queda a cargo del que envió.
        Dim txtImp As New TextBox With {.Left = p.Width - 462, .Top = 12, .Width = 140,
            .AutoSize = False, .Height = 52, .Font = New Font("Segoe UI", 14.0!), .TextAlign = HorizontalAlignment.Right,
            .Text = e.Importe.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}
        p.Height = 84

        Dim lbl As New Label With {.AutoSize = False, .Left = 12, .Top = 6, .Width = p.Width - 480, .Height = 74,
            .Font = New Font("Segoe UI", 11.0!), .AutoEllipsis = True,
            .Text = e.Tipo & "   " & FormatoPos.MonedaConSigno(e.Importe) & vbCrLf &
                "de " & e.Origen & vbCrLf &
                FormatoPos.FechaHora(e.EnviadoEn) & "   ·   entra a " & e.Destino}
        Dim btn As New Button With {.Text = "Recibir", .Left = p.Width - 312, .Top = 12, .Width = 240, .Height = 52, .BackColor = Color.FromArgb(39, 174, 96),
            .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 12.0!)}
        tip.SetToolTip(txtImp, "Lo que CONTASTE. Si es menos de lo enviado, entra lo contado y la diferencia queda a cargo de " & e.Responsable & ".")
        tip.SetToolTip(btn, "Entra a " & e.Destino & " lo que escribiste")
        If Not String.IsNullOrWhiteSpace(e.Concepto) Then tip.SetToolTip(lbl, e.Concepto)

        Dim idEnv = e.Id
        Dim enviado = e.Importe
        AddHandler btn.Click, Sub()
                                  Dim recibido As Decimal
                                  ' Unlike a deposit, zero is accepted here, because it records
                                  ' that nothing arrived. Only negative or unparsable input is
                                  ' refused.
                                  If Not Decimal.TryParse(txtImp.Text.Replace(",", "").Replace("$", "").Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, recibido) OrElse recibido < 0 Then
                                      MessageBox.Show(Me, "Escribe lo que contaste (cero si no llegó nada).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
                                  End If
                                  recibido = Math.Round(recibido, 2)
                                  Dim motivo = ""
                                  If Math.Abs(recibido - enviado) > 0.005D Then
                                      motivo = InputBoxSimple("Contaste " & FormatoPos.MonedaConSigno(recibido) & " y se enviaron " & FormatoPos.MonedaConSigno(enviado) & "." & vbCrLf & "¿Por qué la diferencia?", "Recibir")
                                      If String.IsNullOrWhiteSpace(motivo) Then Return
                                  End If
                                  ' Here the button is disabled before the Try, so a failed call
                                  ' leaves it disabled until the queued rebuild replaces it.
                                  btn.Enabled = False
                                  Try
                                      Dim res = ClienteApi.RecibirEnvioDinero(idEnv, recibido, motivo)
                                      ' The server's message is shown only when it reports a
                                      ' non-zero difference. An exact match closes silently.
                                      If res.Diferencia <> 0 Then MessageBox.Show(Me, res.Mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                  Catch ex As Exception
                                      MessageBox.Show(Me, "No se recibió: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                  End Try
                                  BeginInvoke(New Action(AddressOf Cargar))
                              End Sub

        p.Controls.AddRange({txtImp, lbl, btn})
        lista.Controls.Add(p)
    End Sub

    ' Pregunta sencilla con el tema activo. Vacío si se canceló.
    Private Function InputBoxSimple(pregunta As String, Optional boton As String = "Rechazar") As String
        Using f As New Form With {.Text = Text, .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(520, 170)}
            Dim lbl As New Label With {.Text = pregunta, .Left = 16, .Top = 14, .Width = 488, .Height = 40}
            Dim txt As New TextBox With {.Left = 16, .Top = 58, .Width = 488}
            Dim ok As New Button With {.Text = boton, .Left = 344, .Top = 104, .Width = 160, .Height = 44,
                .DialogResult = DialogResult.OK}
            f.Controls.AddRange({lbl, txt, ok}) : f.AcceptButton = ok
            TemaVisual.AplicarTema(f)
            ' The text is read before the Using block disposes the dialog.
            Return If(f.ShowDialog(Me) = DialogResult.OK, txt.Text.Trim(), "")
        End Using
    End Function
End Class
