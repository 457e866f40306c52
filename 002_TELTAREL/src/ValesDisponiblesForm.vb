''' <summary>
''' Los vales de devolucion con saldo, uno por boton (folio, cliente, saldo y vencimiento), para
''' pagar con vale en el cobro. Con muchos vales se ofrece escribir el folio.
''' </summary>
Public Class ValesDisponiblesForm
    Inherits Form

    ''' <summary>
    ''' Only the first 24 vales with a balance get a button; the others can be reached only through
    ''' the folio button.
    ''' </summary>
    Private Const MaximoBotones As Integer = 24
    ''' <summary>
    ''' Stays Nothing when the dialog is cancelled or the folio button is used; a vale button sets
    ''' it before closing.
    ''' </summary>
    Private elegida As DataRow
    Private porFolio As Boolean

    ''' <summary>La fila del vale elegido, o Nothing; <paramref name="escribirFolio"/> queda en True
    ''' si el cajero prefirio teclear el folio.</summary>
    Public Shared Function Elegir(duena As IWin32Window, vales As DataTable, titulo As String, ByRef escribirFolio As Boolean) As DataRow
        ' ShowDialog blocks until the form closes; both fields are read after it returns and
        ' before Using disposes the form.
        Using f As New ValesDisponiblesForm(vales, titulo)
            f.ShowDialog(duena)
            escribirFolio = f.porFolio
            Return f.elegida
        End Using
    End Function

    Private Sub New(vales As DataTable, titulo As String)
        Text = "Vale de devolucion - " & titulo
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ClientSize = New Size(760, 520)
        Dim panel As New FlowLayoutPanel With {.Left = 12, .Top = 12, .Width = 736, .Height = 440, .AutoScroll = True,
                                               .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        ' Leaves out CANCELADO vales and balances of 0.005 or less, so a rounding residue such as
        ' 0.004 does not show as a vale.
        Dim conSaldo = vales.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToString(r("estatus")) <> "CANCELADO" AndAlso Convert.ToDecimal(r("disponible")) > 0.005D).ToList()
        For Each r In conSaldo.Take(MaximoBotones)
            Dim fila = r
            ' A null expiry is shown as "sin vencimiento"; otherwise the date uses the POS date
            ' format.
            Dim vence = If(IsDBNull(r("vence")), "sin vencimiento", "vence " & Convert.ToDateTime(r("vence")).ToString(FormatoPos.FormatoFecha))
            ' UseMnemonic is False so an "&" in a client name is shown as typed instead of
            ' becoming an access-key underline.
            Dim b As New Button With {.Width = 230, .Height = 96, .Margin = New Padding(4), .FlatStyle = FlatStyle.Flat, .UseMnemonic = False,
                                      .BackColor = Color.FromArgb(255, 248, 220), .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                                      .Text = "Vale " & FolioDocumento.Formatear(Convert.ToString(r("serie")), Convert.ToInt64(r("folio"))) & Environment.NewLine &
                                              Convert.ToString(r("cliente")) & Environment.NewLine & FormatoPos.Moneda(Convert.ToDecimal(r("disponible"))) & "  " & vence}
            AddHandler b.Click, Sub()
                                    elegida = fila
                                    DialogResult = DialogResult.OK
                                    Close()
                                End Sub
            panel.Controls.Add(b)
        Next
        ' With more vales than buttons the text gives the total; for example, 30 vales show 24
        ' buttons and "Hay 30 vales: escribir el folio".
        Dim btnFolio As New Button With {.Text = If(conSaldo.Count > MaximoBotones, "Hay " & conSaldo.Count & " vales: escribir el folio", "Escribir el folio"),
                                         .Left = 12, .Top = 466, .Width = 300, .Height = 40, .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
        ' Its DialogResult closes the dialog on its own, so elegida stays Nothing and porFolio
        ' stays False; it is also the CancelButton, so Esc does the same.
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 636, .Top = 466, .Width = 112, .Height = 40, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .DialogResult = DialogResult.Cancel}
        AddHandler btnFolio.Click, Sub()
                                       porFolio = True
                                       DialogResult = DialogResult.OK
                                       Close()
                                   End Sub
        Controls.AddRange({panel, btnFolio, btnCancelar})
        CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)
    End Sub

End Class
