''' <summary>
''' Compras por articulo: cada renglon comprado en el periodo, con su proveedor, unidad y costo
''' neto por unidad base (Compras > Reportes).
''' </summary>
Public Class ReporteComprasArticuloForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtArticulo As New TextBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' AutoSize is off so the label keeps the fixed bounds set in Construir and can stretch with
    ''' its anchors.
    ''' </summary>
    Private ReadOnly lblTotales As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

    Public Sub New()
        Text = "Compras por articulo"
        Width = 1400
        Height = 820
        MinimumSize = New Size(1100, 560)
        StartPosition = FormStartPosition.CenterScreen
        ' Unlike the supplier report, the constructor runs no query. The grid stays empty until
        ' Consultar is pressed or Enter is hit in the article box.
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        ' Bounds are computed from ClientSize after the constructor set Width and Height.
        ' Anchoring then keeps the group box as wide as the form.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 88)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y As Integer = 32
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 120, 24, 50, Nothing)
        ' The default period runs from the first day of the current month to today.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 200, y, dtpHasta, 120, 24, 50, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Articulo (codigo o descripcion)", 390, y, txtArticulo, 260, 24, 190, Nothing)
        ' Pressing Enter in the article filter runs the same query as the Consultar button.
        AddHandler txtArticulo.KeyDown, Sub(s, ev)
                                            If ev.KeyCode = Keys.Enter Then Consultar(Nothing, EventArgs.Empty)
                                        End Sub

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Both buttons are placed from the right edge. At 265 and 137 from the right, with widths
        ' of 120, Consultar sits 8 pixels to the left of Imprimir.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The printout's subtitle is the selected period, formatted with FormatoFecha.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, Text, dtpDesde.Value.ToString(FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoFecha), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The grid leaves 58 pixels at the bottom for the totals label, which is 40 high and
        ' placed 48 from the bottom.
        grid.SetBounds(16, 112, ClientSize.Width - 32, ClientSize.Height - 112 - 58)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Controls.Add(grid)

        lblTotales.SetBounds(16, ClientSize.Height - 48, ClientSize.Width - 32, 40)
        lblTotales.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotales)
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        ' A reversed range is rejected before calling the server. Only dates are compared, so the
        ' same day on both pickers is allowed.
        If dtpDesde.Value.Date > dtpHasta.Value.Date Then
            MessageBox.Show("La fecha inicial es posterior a la final.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim tabla As DataTable
        Try
            ' The filter text is trimmed. An empty box is passed as an empty string.
            tabla = ClienteApi.ObtenerReporteComprasPorArticulo(dtpDesde.Value.Date, dtpHasta.Value.Date, txtArticulo.Text.Trim())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        grid.DataSource = tabla
        ' Columns are formatted by the names the server returns. A column with any other name
        ' keeps the grid's default format.
        For Each c As DataGridViewColumn In grid.Columns
            Select Case c.Name
                Case "costo_unitario", "precio_unitario", "total_linea", "costo_neto_por_unidad_base"
                    c.DefaultCellStyle.Format = FormatoGrid()
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "cantidad", "cantidad_base"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "fecha"
                    c.DefaultCellStyle.Format = FormatoFecha
                Case "descripcion"
                    c.Width = 260
            End Select
        Next

        Dim total As Decimal = 0D
        For Each fila As DataRow In tabla.Rows
            ' The footer total adds total_linea over every row returned, whatever columns are
            ' visible.
            total += Convert.ToDecimal(fila("total_linea"))
        Next
        ' Row count and total are shown together, with the total formatted by Moneda.
        lblTotales.Text = tabla.Rows.Count & " renglon(es)      Total: $" & Moneda(total)
    End Sub
End Class
