' Shows the change owed after a sale, with the total, each payment line, the receipt lines and an
' optional invoice notice. It closes itself after a countdown. A timer started when the window is
' shown ticks once a second and relabels the accept button. Any key, a click on the amount or the
' button closes it sooner.
Option Strict On

Public Class CambioVentaForm
    Inherits Form

    Private ReadOnly reloj As Timer = New Timer With {.Interval = 1000}
    Private ReadOnly btnAceptar As Button = New Button With {.FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(0, 150, 60), .ForeColor = Color.White, .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
    ''' <summary>
    ''' Seconds left before auto-close; also shown on the button.
    ''' </summary>
    Private segundos As Integer = 10

    Public Sub New(total As Decimal, cambio As Decimal, pagos As IEnumerable(Of (Forma As String, Monto As Decimal)), renglones As IEnumerable(Of String), Optional notaFactura As String = "", Optional segundosEnPantalla As Integer = 10)
        ' Clamped to at least 1, so passing 0 or a negative still gives a one-second countdown.
        segundos = Math.Max(1, segundosEnPantalla)
        Text = "Venta cobrada"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        KeyPreview = True

        Dim grande As New Label With {.Text = "CAMBIO", .Left = 20, .Top = 15, .Width = 560, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.DimGray}
        Dim monto As New Label With {.Text = FormatoPos.MonedaConSigno(cambio), .Left = 20, .Top = 45, .Width = 560, .Height = 90, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 54, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 150, 60)}
        Controls.AddRange({grande, monto})

        Dim lineas As New List(Of String) From {"Total:  " & FormatoPos.MonedaConSigno(total)}
        For Each pago In pagos
            lineas.Add(pago.Forma & ":  " & FormatoPos.MonedaConSigno(pago.Monto))
        Next
        ' Height grows 22 pixels per line plus 6; a total and two payments give 3 lines and 72
        ' pixels.
        Dim resumen As New Label With {.Text = String.Join(Environment.NewLine, lineas), .Left = 20, .Top = 145, .Width = 560, .Height = (22 * lineas.Count) + 6, .Font = New Font("Segoe UI", 13, FontStyle.Bold)}
        Controls.Add(resumen)

        Dim lista = renglones.ToList()
        Dim recibo As New ListBox With {.Left = 20, .Top = resumen.Bottom + 8, .Width = 560, .Height = 150, .Font = New Font("Segoe UI", 11), .IntegralHeight = False, .TabStop = False}
        recibo.Items.AddRange(lista.Cast(Of Object).ToArray())
        Controls.Add(recibo)
        'El aviso de factura va aparte, por fuera del recibo, en dos renglones enteros.
        Dim siguiente = recibo.Bottom
        If Not String.IsNullOrWhiteSpace(notaFactura) Then
            ' A notice starting with "NO " (any case) is drawn in red and forces at least 30
            ' seconds on screen; 10 becomes 30, while 45 stays 45.
            Dim esFacturaPegada = notaFactura.StartsWith("NO ", StringComparison.OrdinalIgnoreCase)
            Dim aviso As New Label With {.Text = notaFactura, .Left = 20, .Top = siguiente + 8, .Width = 560, .Height = 48, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = If(esFacturaPegada, Color.Firebrick, Color.FromArgb(0, 120, 60))}
            Controls.Add(aviso)
            siguiente = aviso.Bottom
            If esFacturaPegada Then
                segundos = Math.Max(segundos, 30)
            End If
        End If

        btnAceptar.SetBounds(20, siguiente + 14, 560, 64)
        Controls.Add(btnAceptar)
        AcceptButton = btnAceptar
        ' The window height follows the button, so it fits however many payment lines and whether
        ' a notice is shown.
        ClientSize = New Size(600, btnAceptar.Bottom + 16)
        AddHandler btnAceptar.Click, Sub() Close()
        AddHandler monto.Click, Sub() Close()
        ' With KeyPreview on, any key anywhere in the form closes it.
        AddHandler KeyDown, Sub() Close()
        AddHandler reloj.Tick, AddressOf Contar
        PintarBoton()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The countdown starts only once the window is visible, not during construction.
        reloj.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The timer is stopped before disposal so no late tick calls Close on a closed form.
        reloj.Stop()
        reloj.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub Contar(sender As Object, e As EventArgs)
        ' With 1 second left, the first tick reaches 0 and closes without repainting the button.
        segundos -= 1
        If segundos <= 0 Then
            Close()
            Return
        End If
        PintarBoton()
    End Sub

    Private Sub PintarBoton()
        btnAceptar.Text = "Aceptar (" & segundos & ")"
    End Sub
End Class
