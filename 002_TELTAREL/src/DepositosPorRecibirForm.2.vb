'' Donde se reciben los depósitos que la otra empresa mandó por transferencia
'' o efectivo. Se van recibiendo uno por uno. Al recibir, el depósito entra al
'' banco o al repositorio indicado y se abona la cuenta por cobrar de la
'' empresa que envió, a lo más viejo. La cajera cuenta lo recibido; si difiere
'' de lo declarado por la otra empresa, entra lo contado y se pide el motivo.
'' Rechazar exige motivo, que la otra empresa verá.
Public Class DepositosPorRecibirForm

    Private ReadOnly tips As New ToolTip()

    ''' <summary>
    ''' Sizes the window to at most 900 by 600, shrinking it to fit the screen's working area. It
    ''' waits for Shown before loading, so the form is already visible when the server is queried.
    ''' The shared tooltip lives as long as the form and is released with it.
    ''' </summary>
    Public Sub New()
        Text = "Depósitos por recibir"
        Dim area = Screen.PrimaryScreen.WorkingArea
        ClientSize = New Size(Math.Min(900, area.Width - 40), Math.Min(600, area.Height - 60))
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        Controls.Add(lista)
        Controls.Add(lblResumen)
        ConteoGrid.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, Sub() Cargar()
        AddHandler Disposed, Sub() tips.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole list from the server on each call, once when the form is shown and again
    ''' after every receive or reject. One row holds the declared data, an editable counted amount,
    ''' a receive button and a reject button.
    ''' </summary>
    Private Sub Cargar()
        ' Tooltip entries point at the row controls about to be destroyed, so they are cleared
        ' first.
        tips.RemoveAll()
        Do While lista.Controls.Count > 0
            Dim vieja = lista.Controls(0)
            ' The fonts are collected before the row is disposed and released afterwards, because
            ' every label, box and button gets a new Font of its own when its row is built.
            Dim fuentes = vieja.Controls.Cast(Of Control)().Select(Function(c) c.Font).ToList()
            vieja.Dispose()
            fuentes.ForEach(Sub(f) f.Dispose())
        Loop
        lista.Controls.Clear()
        Dim deps As List(Of DepositoHermanaDTO)
        Try
            deps = ClienteApi.ObtenerDepositosPorRecibir()
        Catch ex As Exception
            lblResumen.Text = "No se pudieron consultar: " & ex.Message
            Return
        End Try
        lblResumen.Text = If(deps.Count = 0, "No tienes depósitos por recibir.",
            deps.Count & " depósito(s) por recibir: " & FormatoPos.MonedaConSigno(deps.Sum(Function(d) d.Total)))

        For Each d In deps
            ' Child positions are measured from the row's right edge. With a 900-wide client area
            ' the row is 850 wide, the text gets 370, the amount box starts at 388, Recibir at 538
            ' and the reject button at 786.
            Dim fila As New Panel() With {.Width = ClientSize.Width - 50, .Height = 76,
                .Margin = New Padding(0, 0, 0, 8), .BackColor = TemaVisual.Superficie}
            Dim lblTxt As New Label() With {
                .AutoSize = False, .Left = 12, .Top = 8, .Width = fila.Width - 480, .Height = 60,
                .Font = New Font("Segoe UI", 11),
                .Text = d.Empresa & "   " & FormatoPos.MonedaConSigno(d.Total) & vbCrLf &
                        d.Tipo & " " & d.Folio & "   ·   " & d.Fecha.ToString(FormatoPos.FormatoFechaHora) &
                        "   ·   " & If(d.Medio = "TRANSFERENCIA",
                            "transferencia" & If(d.OrigenRepositorio <> "", " desde " & d.OrigenRepositorio, "") & " · entra al banco ", "entra a ") &
                        d.Repositorio &
                        If(String.IsNullOrEmpty(d.Motivo), "", vbCrLf & d.Motivo)}
            ' A deposit that carries a motive shows it on a third line in red, so the label and
            ' row grow to fit it.
            If Not String.IsNullOrEmpty(d.Motivo) Then
                lblTxt.ForeColor = Color.FromArgb(192, 57, 43)
                lblTxt.Height = 84
                fila.Height = 100
            End If
            ' The amount is written in invariant format with two decimals so the click handler can
            ' parse it back in that same culture.
            Dim txtTotal As New TextBox() With {
                .Left = fila.Width - 462, .Top = 12, .Width = 140, .Height = 52,
                .Font = New Font("Segoe UI", 14), .TextAlign = HorizontalAlignment.Right,
                .Text = d.Total.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}
            ' Each row's handlers use these captured values rather than reading the DTO later.
            Dim totalEsperado As Decimal = d.Total
            Dim empresa = d.Empresa
            Dim btn As New Button() With {.Text = "Recibir", .Left = fila.Width - 312, .Top = 12, .Width = 240,
                .Height = 52, .BackColor = Color.FromArgb(39, 174, 96), .ForeColor = Color.White,
                .Font = New Font("Segoe UI Semibold", 12)}
            Dim btnRech As New Button() With {.Text = "✕", .Left = fila.Width - 64, .Top = 12,
                .Width = 52, .Height = 52, .Font = New Font("Segoe UI", 14)}
            Dim tip = tips
            tip.SetToolTip(btn, If(d.Medio = "TRANSFERENCIA", "La transferencia entra al banco ", "El efectivo entra a ") &
                d.Repositorio & " y se abona a la cuenta por cobrar de " & d.Empresa & ", a lo más viejo; lo que sobre queda a su favor.")
            tip.SetToolTip(btnRech, "Rechazarlo (no mueve nada; la otra empresa verá el motivo)")
            tip.SetToolTip(txtTotal, "Lo que CONTASTE. Si es distinto de lo que declaró la otra empresa, entra lo contado y se pide el motivo.")
            fila.Controls.Add(txtTotal)

            Dim id = d.Id
            AddHandler btn.Click, Sub()
                Dim recibido As Decimal
                ' Commas and dollar signs are stripped before parsing, so "$1,250.00" reads as
                ' 1250.00. Text that doesn't parse, and zero or negative amounts, stop here
                ' without calling the server.
                If Not Decimal.TryParse(txtTotal.Text.Replace(",", "").Replace("$", "").Trim(),
                                Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, recibido) OrElse recibido <= 0 Then
                    MessageBox.Show(Me, "Escribe lo que contaste (mayor que cero).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                recibido = Math.Round(recibido, 2)
                Dim motivoDif As String = ""
                ' Anything under half a cent counts as equal. Counting 999.50 against a declared
                ' 1000.00 asks for a reason, and a blank reply cancels without sending anything.
                If Math.Abs(recibido - totalEsperado) > 0.005D Then
                    motivoDif = InputBoxSimple("Contaste " & FormatoPos.MonedaConSigno(recibido) & " y " & empresa &
                        " declaró " & FormatoPos.MonedaConSigno(totalEsperado) & "." & vbCrLf & "¿Por qué la diferencia?")
                    If String.IsNullOrWhiteSpace(motivoDif) Then Return
                End If
                ' Disabling the button blocks a second click while the request runs. It is never
                ' re-enabled, because the reload replaces the whole row.
                btn.Enabled = False
                Try
                    Dim idCobro = ClienteApi.ConfirmarBandejaHermana(id, New ResolverBandejaRequestDTO() With {
                        .MontoRecibido = recibido, .Motivo = motivoDif})
                    ' A positive collection id means a receipt is printed. A non-empty error text
                    ' from printing is shown as a warning after "Recibido.", since the deposit was
                    ' already received.
                    Dim err As String = If(idCobro > 0, TicketPos.IntentarImprimir(
                        Function() ClienteApi.ConstruirTextoReciboCobranza(idCobro)), "")
                    If err <> "" Then MessageBox.Show(Me, "Recibido." & err, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Catch ex As Exception
                    MessageBox.Show(Me, "No se recibió: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
                ' Queued: Cargar disposes this button while its Click is still running.
                BeginInvoke(New Action(AddressOf Cargar))
            End Sub
            ' Rejecting always needs a non-blank reason, and cancelling the prompt does nothing.
            ' The list is reloaded whether the rejection succeeds or fails.
            AddHandler btnRech.Click, Sub()
                Dim motivo = InputBoxSimple("¿Por qué se rechaza el depósito de " &
                    FormatoPos.MonedaConSigno(totalEsperado) & "?")
                If String.IsNullOrWhiteSpace(motivo) Then Return
                Try
                    ClienteApi.RechazarBandejaHermana(id, motivo)
                Catch ex As Exception
                    MessageBox.Show(Me, "No se rechazó: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
                BeginInvoke(New Action(AddressOf Cargar))
            End Sub
            fila.Controls.AddRange(New Control() {lblTxt, btn, btnRech})
            lista.Controls.Add(fila)
        Next
    End Sub

    ''' <summary>
    ''' Shows a small modal prompt and returns the trimmed text when Aceptar or Enter is used.
    ''' Closing the window returns an empty string, which both callers treat as a cancel.
    ''' </summary>
    Private Function InputBoxSimple(pregunta As String) As String
        Using dlg As New Form() With {.Text = Me.Text, .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False,
            .ClientSize = New Size(520, 170)}
            Dim lbl As New Label() With {.Text = pregunta, .Left = 16, .Top = 14, .Width = 488, .Height = 40}
            Dim txt As New TextBox() With {.Left = 16, .Top = 58, .Width = 488}
            Dim btn As New Button() With {.Text = "Aceptar", .Left = 344, .Top = 104, .Width = 160,
                .Height = 44, .DialogResult = DialogResult.OK}
            dlg.Controls.AddRange(New Control() {lbl, txt, btn})
            dlg.AcceptButton = btn
            TemaVisual.AplicarTema(dlg)
            Return If(dlg.ShowDialog(Me) = DialogResult.OK, txt.Text.Trim(), "")
        End Using
    End Function
End Class
