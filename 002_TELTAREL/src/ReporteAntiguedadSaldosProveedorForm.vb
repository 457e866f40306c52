Public Class ReporteAntiguedadSaldosProveedorForm
    Inherits Form

    Private ReadOnly dtpCorte As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboProveedor As New ComboBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblTotales As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

    Public Sub New()
        Text = "Antiguedad de saldos a proveedor"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarProveedores()
        ' The first query runs once the form is visible, not during construction. The button click
        ' later calls the same handler.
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
        UiHelpers.AgregarCampo(grpFiltros, "Proveedor", 280, y, cboProveedor, 360, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboProveedor.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' The buttons are placed from the group's width at build time and anchored right so they
        ' follow resizing. With 120-pixel widths, offsets of 265 and 137 leave 8 pixels between
        ' the buttons.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The subtitle is recomputed on every click from the date and supplier selected at that
        ' moment.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Antiguedad de saldos a proveedor", SubtituloActual(), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The grid height is the client height minus the 112-pixel top offset and 58 pixels at the
        ' bottom, where the 40-pixel totals label sits.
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
        If cboProveedor.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboProveedor.SelectedValue) Then titulo &= "   -   " & cboProveedor.Text
        Return titulo
    End Function

    Private Sub CargarProveedores()
        Dim tabla As DataTable = ClienteApi.ObtenerProveedoresParaCombo()
        ' The row added at index 0 carries a DBNull id, so the default selection means no supplier
        ' filter when Consultar reads it.
        Dim todos As DataRow = tabla.NewRow()
        todos("id") = DBNull.Value
        todos("nombre") = "(todos)"
        tabla.Rows.InsertAt(todos, 0)
        cboProveedor.DisplayMember = "nombre"
        cboProveedor.ValueMember = "id"
        cboProveedor.DataSource = tabla
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        ' A missing or DBNull selection becomes a null id, which requests every supplier; other
        ' values go through CInt.
        Dim proveedorId As Integer? = If(cboProveedor.SelectedValue Is Nothing OrElse IsDBNull(cboProveedor.SelectedValue), CType(Nothing, Integer?), CInt(cboProveedor.SelectedValue))
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.ObtenerReporteAntiguedadSaldosProveedor(dtpCorte.Value.Date, proveedorId)
        Catch ex As Exception
            ' After the error message the method exits early, so the grid and totals keep their
            ' previous contents.
            MessageBox.Show(ex.Message, Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return
        End Try

        ' Columns are generated from the bound table first. ConfigurarColumna then renames and
        ' resizes each one, quietly skipping any column the query did not return.
        grid.DataSource = tabla
        ConfigurarColumna("proveedor", "Proveedor", 210)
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
        ' The sums come from the table, not the grid. For example, d1_30 values of 300 and 120.25
        ' give a 1-30 total of 420.25. Each of these columns, and "dias", is read in every row
        ' with no Contains check.
        For Each fila As DataRow In tabla.Rows
            totalSaldo += Convert.ToDecimal(fila("saldo"))
            totalPorVencer += Convert.ToDecimal(fila("por_vencer"))
            total1 += Convert.ToDecimal(fila("d1_30"))
            total2 += Convert.ToDecimal(fila("d31_60"))
            total3 += Convert.ToDecimal(fila("d60_mas"))
            ' Only rows over 60 days are shaded pale red, so 60 stays white and 61 is colored. The
            ' row is located by its table index, which assumes the grid shows rows in table order
            ' right after binding.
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
