Public Class CambioVentaForm

    'Muestra el cambio que entrega el cajero al cliente. La ventana se
    'cierra sola tras un tiempo (para no estorbar al pasar a la
    'siguiente venta) y puede cerrarse antes tocándola o con una tecla.
    Private segundos As Integer = 10

    Public Sub New(total As Decimal, cambio As Decimal, pagos As IEnumerable(Of (Metodo As String, Monto As Decimal)), renglones As IEnumerable(Of String), Optional notaFactura As String = "", Optional segundosEnPantalla As Integer = 10)
        segundos = Math.Max(1, segundosEnPantalla)
        Text = "Venta cobrada"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        KeyPreview = True

        Dim lblTexto = New Label With {.Text = "CAMBIO", .Left = 20, .Top = 15, .Width = 560, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.DimGray}
        Dim lblCambio = New Label With {.Text = FormatoPos.MonedaConSigno(cambio), .Left = 20, .Top = 45, .Width = 560, .Height = 90, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 54, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 150, 60)}
        Controls.AddRange(New Control() {lblTexto, lblCambio})

        Dim resumen As New List(Of String)
        resumen.Add("Total:  " & FormatoPos.MonedaConSigno(total))
        For Each pago In pagos
            resumen.Add(pago.Metodo & ":  " & FormatoPos.MonedaConSigno(pago.Monto))
        Next
        Dim lblResumen = New Label With {.Text = String.Join(Environment.NewLine, resumen), .Left = 20, .Top = 145, .Width = 560, .Height = 22 * resumen.Count + 6, .Font = New Font("Segoe UI", 13, FontStyle.Bold)}
        Controls.Add(lblResumen)

        'Renglones de la venta, como en el ticket.
        Dim items As List(Of String) = renglones.ToList()
        Dim lstItems = New ListBox With {.Left = 20, .Top = lblResumen.Bottom + 8, .Width = 560, .Height = 150, .Font = New Font("Segoe UI", 11), .IntegralHeight = False, .TabStop = False}
        lstItems.Items.AddRange(items.Cast(Of Object)().ToArray())
        Controls.Add(lstItems)

        Dim yBoton = lstItems.Bottom

        'La nota de factura (si aplica) queda al pie y en rojo para que el
        'cajero no la pase por alto; se agranda el tiempo de lectura.
        If Not String.IsNullOrWhiteSpace(notaFactura) Then
            Dim esAviso = notaFactura.StartsWith("NO ", StringComparison.OrdinalIgnoreCase)
            Dim lblNota = New Label With {.Text = notaFactura, .Left = 20, .Top = yBoton + 8, .Width = 560, .Height = 48, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = If(esAviso, Color.Firebrick, Color.FromArgb(0, 120, 60))}
            Controls.Add(lblNota)
            yBoton = lblNota.Bottom
            If esAviso Then segundos = Math.Max(segundos, 30)
        End If

        btnAceptar.SetBounds(20, yBoton + 14, 560, 64)
        Controls.Add(btnAceptar)
        AcceptButton = btnAceptar
        ClientSize = New Size(600, btnAceptar.Bottom + 16)

        AddHandler btnAceptar.Click, Sub() Close()
        AddHandler lblCambio.Click, Sub() Close()
        AddHandler KeyDown, Sub() Close()
        AddHandler reloj.Tick, AddressOf Contar
        PintarBoton()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        reloj.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        reloj.Stop()
        reloj.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub Contar(sender As Object, e As EventArgs)
        segundos -= 1
        If segundos <= 0 Then
            Close()
            Exit Sub
        End If
        PintarBoton()
    End Sub

    Private Sub PintarBoton()
        btnAceptar.Text = "Aceptar (" & segundos & ")"
    End Sub
End Class
