''' <summary>
''' Shows per-client sales totals for a date range, optionally narrowed to one client, in a
''' read-only grid with a summary line underneath. The constructor builds the controls, fills the
''' client combo and runs a first query before applying the theme. Consultar fetches a DataTable
''' from ClienteApi, binds it to the grid, adjusts headers, widths, alignment and number format,
''' then sums the total and saldo columns for the footer label. The combo's first row carries a
''' DBNull id standing for all clients, and both SubtituloActual and Consultar treat that selection
''' as no client filter. Printing reuses the grid together with the current filter subtitle.
''' </summary>
Public Class ReporteVentasClienteForm

    Public Sub New()
        Text = "Ventas por cliente"
        Width = 1500 : Height = 880
        MinimumSize = New Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarProveedores()
        Consultar(Nothing, EventArgs.Empty)
        ' Applied last so the theme reaches every control added above.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()

        grpFiltros.Text = "Filtros"
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 88)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y As Integer = 32
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 130, 24, 70, Nothing)
        ' Defaults to the first day of the current month; on the 17th, the range starts on the 1st
        ' of that month.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)

        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 230, y, dtpHasta, 130, 24, 70, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Cliente", 444, y, cboCliente, 360, 24, 95, Nothing)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Offsets from the group's right edge: 265 - 137 = 128, which is one 120-wide button plus
        ' an 8-pixel gap. The right anchor keeps both buttons in place when the form is resized.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        ' The lambda reads the grid and the subtitle at click time, so printing reflects the
        ' latest query and filters.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Ventas por cliente", SubtituloActual(), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The height leaves 112 pixels above for the filters and 58 below, where the 40-pixel
        ' label sits at Height - 48.
        grid.SetBounds(16, 112, ClientSize.Width - 32, ClientSize.Height - 112 - 58)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        lblConteo.SetBounds(16, ClientSize.Height - 48, ClientSize.Width - 32, 40)
        lblConteo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblConteo)
    End Sub

    Private Function SubtituloActual() As String
        Dim s As String = "Del " & dtpDesde.Value.ToString(FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoFecha)
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboCliente.SelectedValue) Then
            s &= "   -   " & cboCliente.Text
        End If
        Return s
    End Function

    Private Sub CargarProveedores()
        Dim dt = ClienteApi.ObtenerClientesParaCombo()
        Dim todos = dt.NewRow() : todos("id") = DBNull.Value : todos("nombre") = "(todos)" : dt.Rows.InsertAt(todos, 0)
        cboCliente.DisplayMember = "nombre"
        cboCliente.ValueMember = "id"
        cboCliente.DataSource = dt
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)

        ' Both Nothing and DBNull map to a null cliId, which is passed to the API as no client
        ' filter.
        Dim cliId As Integer? = If(cboCliente.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboCliente.SelectedValue),
                                       New Integer?(CInt(cboCliente.SelectedValue)), Nothing)
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.ObtenerReporteVentasPorCliente(dtpDesde.Value.Date, dtpHasta.Value.Date, cliId)
        Catch ex As Exception
            ' On failure the grid and label keep the previous result.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        grid.DataSource = tabla

        ConfigurarColumna("cliente", "Cliente", 260)
        ConfigurarColumna("documentos", "Docs", 60)
        ConfigurarColumna("subtotal", "Subtotal", 100)
        ConfigurarColumna("descuento", "Descuento", 95)
        ConfigurarColumna("impuesto", "Impuesto", 95)
        ConfigurarColumna("total", "Total", 105)
        ConfigurarColumna("saldo", "Saldo", 100)

        ' Each name is checked with Contains, so columns missing from the returned table are
        ' skipped. Documents are right-aligned but get no decimal format.
        Dim nums() As String = {"documentos", "subtotal", "descuento", "impuesto", "total", "saldo"}
        For Each n In nums
            If grid.Columns.Contains(n) Then grid.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        Dim dec() As String = {"subtotal", "descuento", "impuesto", "total", "saldo"}
        For Each n In dec
            If grid.Columns.Contains(n) Then grid.Columns(n).DefaultCellStyle.Format = FormatoGrid()
        Next

        Dim totalVendido As Decimal = 0, saldoTotal As Decimal = 0
        ' The footer totals are summed from the DataTable rows, not from the grid's formatted
        ' cells.
        For Each r As DataRow In tabla.Rows
            totalVendido += Convert.ToDecimal(r("total"))
            saldoTotal += Convert.ToDecimal(r("saldo"))
        Next
        lblConteo.Text = tabla.Rows.Count & " cliente(s)   -   Vendido: $" & Moneda(totalVendido) & "   Saldo abierto: $" & Moneda(saldoTotal)
    End Sub

    ''' <summary>
    ''' Does nothing when the column is absent, so a result set without that column leaves the grid
    ''' unchanged.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
