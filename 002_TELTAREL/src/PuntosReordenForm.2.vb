''' <summary>
''' Sets how many days of sales each article's stock should cover and how many past days of sales to
''' average, then asks the server to recalculate reorder points for every article in every warehouse
''' and shows a summary. Both values are first read from the server configuration and clamped to the
''' controls' ranges. The button's caption is rebuilt whenever either value changes, so it always
''' states the figures that will be sent. Calcular asks for confirmation, calls ClienteApi with the
''' two values while the button is disabled, and writes the counts it gets back. As the label
''' explains, a reorder point is the average daily sale times the days to cover, e.g. 3 units a day
''' × 15 days = 45.
''' </summary>
Public Class PuntosReordenForm

    Public Sub New()
        Text = "Calcular puntos de reorden"
        Width = 1100
        Height = 640
        MinimumSize = New Size(900, 560)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarConfiguracion()
        TemaVisual.AplicarTema(Me)
        ' F5 rereads the configuration, replacing any values typed but not yet used.
        CambiosEnVivo.SoloF5(Me, AddressOf CargarConfiguracion)
    End Sub

    Private Sub Construir()
        Dim grpConfig As New GroupBox() With {
            .Text = "Cómo se calcula", .Left = 15, .Top = 15, .Width = 1055, .Height = 220,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        grpConfig.Controls.Add(New Label() With {
            .Left = 15, .Top = 26, .Width = 1020, .Height = 92, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Text = "Punto de reorden = lo que se vende al día (promedio de la venta analizada) × los días que debe cubrir." & vbCrLf & vbCrLf &
                    "Cuando lo que queda en un almacén alcanza para esos días o menos, el producto se pone ROJO en las cajas y entra al pedido sugerido de Compras y al reporte de Faltantes — lo que ya no hay, primero. Se recalculan TODOS los artículos, incluidos los que tenían un punto de reorden capturado o importado. Lo que no se vendió en el periodo queda en 0."})
        UiHelpers.AgregarCampo(grpConfig, "Días de venta que debe cubrir", 15, 130, numCobertura, 80, 24, 260, Nothing)
        UiHelpers.AgregarCampo(grpConfig, "Venta que se analiza (días)", 15, 170, numHistoria, 80, 24, 260, Nothing)
        ' Both value changes relabel the button so its text matches what Calcular will send.
        AddHandler numCobertura.ValueChanged, Sub() RotularBoton()
        AddHandler numHistoria.ValueChanged, Sub() RotularBoton()
        Controls.Add(grpConfig)

        Dim grp As New GroupBox() With {
            .Text = "Calcular", .Left = 15, .Top = 250, .Width = 1055, .Height = 330,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        btnCalcular.Location = New Point(15, 30)
        AddHandler btnCalcular.Click, AddressOf Calcular
        grp.Controls.Add(btnCalcular)
        lblResultado.SetBounds(15, 84, 1020, 230)
        lblResultado.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grp.Controls.Add(lblResultado)
        Controls.Add(grp)

        RotularBoton()
    End Sub

    Private Sub RotularBoton()
        btnCalcular.Text = $"Calcular: {numCobertura.Value} días de cobertura sobre {numHistoria.Value} de venta"
    End Sub

    Private Sub CargarConfiguracion()
        Try
            Dim cfg As ReordenConfiguracionDTO = ClienteApi.ObtenerConfiguracionReorden()
            ' Server values are clamped to each control's Minimum and Maximum, since a
            ' NumericUpDown rejects a Value outside its range with an exception.
            numCobertura.Value = Math.Max(numCobertura.Minimum, Math.Min(numCobertura.Maximum, cfg.DiasCobertura))
            numHistoria.Value = Math.Max(numHistoria.Minimum, Math.Min(numHistoria.Maximum, cfg.DiasHistoria))
        Catch ex As Exception
            ' On failure the controls keep their current values and the error is shown in the
            ' result area.
            lblResultado.Text = "No se pudo leer la configuración: " & ex.Message
        End Try
        RotularBoton()
    End Sub

    Private Sub Calcular(sender As Object, e As EventArgs)
        ' The default button is No, so pressing Enter on the prompt does not start the rewrite.
        If MessageBox.Show(Me,
                           "Se va a reescribir el punto de reorden de TODOS los artículos en TODOS los almacenes, incluidos los capturados a mano o importados, con " & numCobertura.Value & " días de cobertura sobre " & numHistoria.Value & " días de venta." & vbCrLf & vbCrLf &
                           "¿Calcular?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim r As ReordenResultadoDTO
        Try
            Cursor = Cursors.WaitCursor
            btnCalcular.Enabled = False
            ' The NumericUpDown values are decimals and are converted to whole days for the call.
            r = ClienteApi.RecalcularPuntosReorden(CInt(numCobertura.Value), CInt(numHistoria.Value))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo calcular", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The Finally block still restores the cursor and re-enables the button before this
            ' return takes effect.
            Return
        Finally
            Cursor = Cursors.Default
            btnCalcular.Enabled = True
        End Try

        lblResultado.Text = $"Listo: {r.ConReorden:N0} artículo(s) con punto de reorden en {r.Almacenes} almacén(es) ({r.Actualizados:N0} cambiaron)." & vbCrLf & vbCrLf &
            $"   {r.SinExistencia:N0} se venden y NO TIENEN EXISTENCIA." & vbCrLf &
            $"   {r.BajoReorden:N0} tienen algo, pero ya alcanza para {r.DiasCobertura} días de venta o menos." & vbCrLf & vbCrLf &
            "Los dos grupos salen en rojo en las cajas, y en Compras > Generar pedido (min/max) y en el reporte de Faltantes, con lo que no hay primero."
        ' The summary turns dark red when any sold article has no stock, and green otherwise.
        lblResultado.ForeColor = If(r.SinExistencia > 0, Color.FromArgb(153, 27, 27), Color.FromArgb(21, 128, 61))
    End Sub

End Class
