Partial Public Class ReporteVentasClienteForm

    Public Sub New()
        Text = "Ventas por cliente"
        Width = 1500
        Height = 880
        MinimumSize = New System.Drawing.Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run before the customer load and the first query, because both fill
        ' controls that it places on the form.
        Construir()
        CargarProveedores()
        Consultar(Nothing, EventArgs.Empty)

        ' The theme is applied last, after every control has been created.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 88)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y As Integer = 32
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 230, y, dtpHasta, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Cliente", 444, y, cboCliente, 360, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Buttons sit right-aligned from the group width: Imprimir starts 137 px from the edge
        ' (120 wide, 17 margin), and Consultar starts 128 px further left (120 wide, 8 gap).
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnImprimir.Click, AddressOf ImprimirReporte
        grpFiltros.Controls.Add(btnImprimir)

        ' Reserves 58 px at the bottom for the totals label, which is 40 px high and starts 48 px
        ' above the bottom.
        grid.SetBounds(16, 112, ClientSize.Width - 32, ClientSize.Height - 112 - 58)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        lblConteo.SetBounds(16, ClientSize.Height - 48, ClientSize.Width - 32, 40)
        lblConteo.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(lblConteo)
    End Sub

    Private Function SubtituloActual() As String
        Dim s As String = "Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha)
        If Not cboCliente.SelectedValue Is Nothing AndAlso Not IsDBNull(cboCliente.SelectedValue) Then s &= "   -   " & cboCliente.Text
        Return s
    End Function

    Private Sub CargarProveedores()
        Dim dt As DataTable = ClienteApi.ObtenerClientesParaCombo()
        ' The placeholder row is inserted at index 0 so it heads the list. DataSource is set after
        ' DisplayMember and ValueMember.
        Dim fila As DataRow = dt.NewRow()
        fila("id") = DBNull.Value
        fila("nombre") = "(todos)"
        dt.Rows.InsertAt(fila, 0)
        cboCliente.DisplayMember = "nombre"
        cboCliente.ValueMember = "id"
        cboCliente.DataSource = dt
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim clienteId As Integer? = If(Not cboCliente.SelectedValue Is Nothing AndAlso Not IsDBNull(cboCliente.SelectedValue), New Integer?(CInt(cboCliente.SelectedValue)), Nothing)
        Dim dt As DataTable
        Try
            ' Only the date part is passed, so any time of day on the pickers is ignored.
            dt = ClienteApi.ObtenerReporteVentasPorCliente(dtpDesde.Value.Date, dtpHasta.Value.Date, clienteId)
        Catch ex As Exception
            ' On failure the grid and totals keep the previous result.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Header text and widths are set after binding because the columns are generated from the
        ' table's columns. The Contains checks skip any column the query did not return.
        grid.DataSource = dt
        ConfigurarColumna("cliente", "Cliente", 260)
        ConfigurarColumna("documentos", "Docs", 60)
        ConfigurarColumna("subtotal", "Subtotal", 100)
        ConfigurarColumna("descuento", "Descuento", 95)
        ConfigurarColumna("impuesto", "Impuesto", 95)
        ConfigurarColumna("total", "Total", 105)
        ConfigurarColumna("saldo", "Saldo", 100)

        ' Docs is right-aligned like the amounts but is not given the currency format below.
        For Each nombre In {"documentos", "subtotal", "descuento", "impuesto", "total", "saldo"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        For Each nombre In {"subtotal", "descuento", "impuesto", "total", "saldo"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next

        Dim totalVendido As Decimal = 0D
        Dim totalSaldo As Decimal = 0D
        ' Sums the total and saldo columns across all returned rows, even when the grid hides none
        ' of them.
        For Each fila As DataRow In dt.Rows
            totalVendido += Convert.ToDecimal(fila("total"))
            totalSaldo += Convert.ToDecimal(fila("saldo"))
        Next
        ' With two rows whose totals are 100 and 50 and whose saldos are 0 and 20, this shows 2
        ' clients, Vendido 150 and Saldo abierto 20. Each amount is formatted by FormatoPos.Moneda
        ' and preceded by a literal dollar sign.
        lblConteo.Text = $"{dt.Rows.Count} cliente(s)   -   Vendido: ${FormatoPos.Moneda(totalVendido)}   Saldo abierto: ${FormatoPos.Moneda(totalSaldo)}"
    End Sub

    Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        ' A name the bound table lacks is ignored, so the grid keeps the generated defaults for
        ' any other column.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Has no parameters; Visual Basic's relaxed delegate conversion lets it handle Click.
    ''' </summary>
    Private Sub ImprimirReporte()
        ' The subtitle is read from the pickers when printing, so it can differ from the rows
        ' shown if the filters changed since the last Consultar.
        modImpresionGrid.ImprimirGrid(grid, "Ventas por cliente", SubtituloActual(), Nothing, Nothing)
    End Sub
End Class
