' Windows form for reorder points: it shows the coverage days, the sales window and the daily
' recalculation hour read from the API, and on request asks the server to recalculate every item
' and reports the counts. The constructor builds the controls, loads the settings into them, then
' applies the theme. Calcular asks for confirmation, sends the three current values to
' ClienteApi.RecalcularPuntosReorden and writes a summary. The button caption is rebuilt whenever
' the coverage or sales-window value changes, so it always states the figures that will be used.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Calcula los puntos de reorden de TODO el inventario: punto de reorden
''' = venta promedio diaria (ventana configurable) x dias de cobertura.
''' Cuando la existencia cae a ese nivel, el producto aparece ROJO en las
''' cajas y entra a compras / faltantes con lo que ya no hay primero.
''' </summary>
Public Class PuntosReordenForm

    Public Sub New()
        Text = "Calcular puntos de reorden"
        Width = 1100
        Height = 640
        MinimumSize = New Size(900, 560)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        ' Runs after Construir, so the ValueChanged handlers already exist and relabel the button
        ' as the loaded values arrive.
        CargarConfiguracion()
        TemaVisual.AplicarTema(Me)
        ' CargarConfiguracion is handed over as the callback, so the same routine serves both the
        ' first load and any reload.
        CambiosEnVivo.SoloF5(Me, AddressOf CargarConfiguracion)
    End Sub

    Private Sub Construir()
        Dim grpConfig As New GroupBox With {.Text = "Cómo se calcula", .Left = 15, .Top = 15, .Width = 1055, .Height = 275, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)}
        grpConfig.Controls.Add(New Label With {.Left = 15, .Top = 26, .Width = 1020, .Height = 92, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles), .Text = "Punto de reorden = lo que se vende al día (promedio de la venta analizada) × los días que debe cubrir." & vbCrLf & vbCrLf & "Cuando lo que queda en un almacén alcanza para esos días o menos, el producto se pone ROJO en las cajas y entra al pedido sugerido de Compras y al reporte de Faltantes — lo que ya no hay, primero. Se recalculan TODOS los artículos, incluidos los que tenían un punto de reorden capturado o importado. Lo que no se vendió en el periodo queda en 0."})
        UiHelpers.AgregarCampo(grpConfig, "Días de venta que debe cubrir", 15, 130, numCobertura, 80, 24, 260)
        UiHelpers.AgregarCampo(grpConfig, "Venta que se analiza (días)", 15, 170, numHistoria, 80, 24, 260)
        UiHelpers.AgregarCampo(grpConfig, "Hora del recálculo diario (-1 = apagado)", 15, 210, numHora, 80, 24, 260)
        lblUltimo.Location = New Point(380, 214)
        grpConfig.Controls.Add(lblUltimo)
        ' Only these two inputs appear in the caption; changing the hour does not relabel it.
        AddHandler numCobertura.ValueChanged, Sub() RotularBoton()
        AddHandler numHistoria.ValueChanged, Sub() RotularBoton()
        Controls.Add(grpConfig)

        Dim grpCalc As New GroupBox With {.Text = "Calcular", .Left = 15, .Top = 300, .Width = 1055, .Height = 280, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom, AnchorStyles)}
        btnCalcular.Location = New Point(15, 30)
        AddHandler btnCalcular.Click, AddressOf Calcular
        grpCalc.Controls.Add(btnCalcular)
        lblResultado.SetBounds(15, 84, 1020, 230)
        lblResultado.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom, AnchorStyles)
        grpCalc.Controls.Add(lblResultado)
        Controls.Add(grpCalc)
        RotularBoton()
    End Sub

    ''' <summary>El boton y su proposito siempre al lado, como se acordo.</summary>
    Private Sub RotularBoton()
        btnCalcular.Text = $"Calcular: {numCobertura.Value} días de cobertura sobre {numHistoria.Value} de venta"
    End Sub

    Private Sub CargarConfiguracion()
        Try
            Dim c = ClienteApi.ObtenerConfiguracionReorden()
            ' Server values are clamped into the control's range, because assigning a
            ' NumericUpDown Value outside Minimum..Maximum throws; a stored value above Maximum
            ' simply shows as Maximum.
            numCobertura.Value = Math.Max(numCobertura.Minimum, Math.Min(numCobertura.Maximum, CDec(c.DiasCobertura)))
            numHistoria.Value = Math.Max(numHistoria.Minimum, Math.Min(numHistoria.Maximum, CDec(c.DiasHistoria)))
            ' The label treats -1 as "off", so that value survives only if numHora's Minimum
            ' allows it.
            numHora.Value = Math.Max(numHora.Minimum, Math.Min(numHora.Maximum, CDec(c.AutoHora)))
            ' A null CalculadoEn means no calculation has run yet.
            lblUltimo.Text = "Último cálculo: " & If(c.CalculadoEn.HasValue, FormatoPos.FechaHora(c.CalculadoEn.Value), "nunca")
        Catch ex As Exception
            ' On failure the controls keep whatever values they had, and the error goes to the
            ' result label.
            lblResultado.Text = "No se pudo leer la configuración: " & ex.Message
        End Try
        ' Outside the Try, so the caption is refreshed even when loading fails.
        RotularBoton()
    End Sub

    Private Sub Calcular(sender As Object, e As EventArgs)
        ' Button2 (No) is the default, so pressing Enter does not overwrite anything; any answer
        ' other than Yes leaves without calling the server.
        If MessageBox.Show(Me, "Se va a reescribir el punto de reorden de TODOS los artículos en TODOS los almacenes, incluidos los capturados a mano o importados, con " & CStr(numCobertura.Value) & " días de cobertura sobre " & CStr(numHistoria.Value) & " días de venta." & vbCrLf & vbCrLf & "¿Calcular?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim res As ReordenResultadoDTO
        Try
            Cursor = Cursors.WaitCursor
            btnCalcular.Enabled = False
            ' The hour is sent in the same call as the two calculation figures.
            res = ClienteApi.RecalcularPuntosReorden(CInt(numCobertura.Value), CInt(numHistoria.Value), CInt(numHora.Value))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo calcular", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The Return still runs Finally, so the cursor and the button are restored; res is
            ' only read after a successful call.
            Return
        Finally
            Cursor = Cursors.Default
            btnCalcular.Enabled = True
        End Try
        ' The days figure comes from the server's answer, not from the control, so it reflects
        ' what was actually applied.
        lblResultado.Text = $"Listo: {res.ConReorden:N0} artículo(s) con punto de reorden en {res.Almacenes} almacén(es) ({res.Actualizados:N0} cambiaron)." & vbCrLf & vbCrLf & $"   {res.SinExistencia:N0} se venden y NO TIENEN EXISTENCIA." & vbCrLf & $"   {res.BajoReorden:N0} tienen algo, pero ya alcanza para {res.DiasCobertura} días de venta o menos." & vbCrLf & vbCrLf & "Los dos grupos salen en rojo en las cajas, y en Compras > Generar pedido (min/max) y en el reporte de Faltantes, con lo que no hay primero."
        ' Dark red if at least one item has no stock (for example SinExistencia = 3), otherwise
        ' green.
        lblResultado.ForeColor = If(res.SinExistencia > 0, Color.FromArgb(153, 27, 27), Color.FromArgb(21, 128, 61))
    End Sub

End Class
