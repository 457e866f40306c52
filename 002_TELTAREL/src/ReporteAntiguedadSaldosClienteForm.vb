Public Class ReporteAntiguedadSaldosClienteForm
    Inherits Form

    Private ReadOnly dtpCorte As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboCliente As New ComboBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblTotales As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

    Public Sub New()
        Text = "Antiguedad de saldos de clientes"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarProveedores()
        ' Consultar has an event-handler signature, so the same method serves both the Shown event
        ' and the button; running it on Shown lets the form appear before the data call.
        AddHandler Shown, AddressOf Consultar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 88)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y As Integer = 32
        UiHelpers.AgregarCampo(grpFiltros, "Fecha de corte", 16, y, dtpCorte, 130, 24, 100, Nothing)
        dtpCorte.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Cliente", 280, y, cboCliente, 360, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Both 120-pixel buttons are placed from the group's width at build time and anchored
        ' right. Consultar starts 265 pixels from the right edge and Imprimir 137, which leaves an
        ' 8-pixel gap between them.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Antiguedad de saldos de clientes", SubtituloActual(), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The grid starts below the 88-pixel filter box and ends 58 pixels above the bottom. That
        ' leaves room for the 40-pixel totals label, which is placed 48 pixels from the bottom.
        grid.SetBounds(16, 112, ClientSize.Width - 32, ClientSize.Height - 112 - 58)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        lblTotales.SetBounds(16, ClientSize.Height - 48, ClientSize.Width - 32, 40)
        lblTotales.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotales)
    End Sub

    Private Function SubtituloActual() As String
        Dim titulo As String = "Al " & dtpCorte.Value.ToString(FormatoFecha)
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboCliente.SelectedValue) Then titulo &= "   -   " & cboCliente.Text
        Return titulo
    End Function

    Private Sub CargarProveedores()
        Dim tabla As DataTable = ClienteApi.ObtenerClientesParaCombo()
        ' The extra row gets a DBNull id and goes in at position 0, so it is the first selection.
        ' Consultar reads DBNull as "no customer filter".
        Dim todos As DataRow = tabla.NewRow()
        todos("id") = DBNull.Value
        todos("nombre") = "(todos)"
        tabla.Rows.InsertAt(todos, 0)
        cboCliente.DisplayMember = "nombre"
        cboCliente.ValueMember = "id"
        cboCliente.DataSource = tabla
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        ' If the combo returns Nothing or DBNull, the id is null and all customers are included.
        ' Any other value is converted with CInt.
        Dim clienteId As Integer? = If(cboCliente.SelectedValue Is Nothing OrElse IsDBNull(cboCliente.SelectedValue), CType(Nothing, Integer?), CInt(cboCliente.SelectedValue))
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.ObtenerReporteAntiguedadSaldosCliente(dtpCorte.Value.Date, clienteId)
        Catch ex As Exception
            ' On failure the error is shown and the method returns before the grid is touched, so
            ' the previous results and totals stay on screen.
            MessageBox.Show(ex.Message, Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return
        End Try

        ' Binding first lets the grid create its columns from the table. The calls below adjust
        ' only the columns that arrived, because ConfigurarColumna skips names it cannot find.
        grid.DataSource = tabla
        ConfigurarColumna("cliente", "Cliente", 210)
        ConfigurarColumna("tipo", "Tipo", 140)
        ConfigurarColumna("folio", "Folio", 60)
        ConfigurarColumna("fecha", "Fecha", 85)
        ConfigurarColumna("fecha_vencimiento", "Vence", 85)
        ConfigurarColumna("total", "Total", 95)
        ConfigurarColumna("saldo", "Saldo", 95)
        ConfigurarColumna("dias", "Dias", 55)
        ConfigurarColumna("por_vencer", "Por vencer", 90)
        ConfigurarColumna("d1_30", "1-30", 85)
        ConfigurarColumna("d31_60", "31-60", 85)
        ConfigurarColumna("d60_mas", "60+", 85)

        For Each nombre In {"total", "saldo", "dias", "por_vencer", "d1_30", "d31_60", "d60_mas"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        For Each nombre In {"total", "saldo", "por_vencer", "d1_30", "d31_60", "d60_mas"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Format = FormatoGrid()
        Next
        For Each nombre In {"fecha", "fecha_vencimiento"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Format = FormatoFecha
        Next

        Dim totalSaldo As Decimal = 0D, totalPorVencer As Decimal = 0D, total1 As Decimal = 0D, total2 As Decimal = 0D, total3 As Decimal = 0D
        ' The totals are summed from the DataTable rows, not the grid cells. For example, saldo
        ' values of 100, 250.50 and 49.50 add up to 400.00 before Moneda formats them. These
        ' columns are read from every row without a Contains check.
        For Each fila As DataRow In tabla.Rows
            totalSaldo += Convert.ToDecimal(fila("saldo"))
            totalPorVencer += Convert.ToDecimal(fila("por_vencer"))
            total1 += Convert.ToDecimal(fila("d1_30"))
            total2 += Convert.ToDecimal(fila("d31_60"))
            total3 += Convert.ToDecimal(fila("d60_mas"))
            ' Rows more than 60 days old get a pale red background: a row with 61 days is shaded,
            ' one with 60 is not. The grid row is found by its index in the table, which relies on
            ' the newly bound grid keeping table order.
            If Convert.ToInt32(fila("dias")) > 60 Then grid.Rows(tabla.Rows.IndexOf(fila)).DefaultCellStyle.BackColor = Color.FromArgb(255, 226, 226)
        Next
        lblTotales.Text = "Saldo total: $" & Moneda(totalSaldo) & "      Por vencer: $" & Moneda(totalPorVencer) & "      1-30: $" & Moneda(total1) & "      31-60: $" & Moneda(total2) & "      60+: $" & Moneda(total3)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
