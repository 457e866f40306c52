''' <summary>
''' Compras por proveedor: documentos, importes y saldo de lo comprado a cada proveedor en el
''' periodo (Compras > Reportes).
''' </summary>
Public Class ReporteComprasProveedorForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboProveedor As New ComboBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' AutoSize is off so the label keeps the full-width bounds given in Construir.
    ''' </summary>
    Private ReadOnly lblTotales As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

    Public Sub New()
        Text = "Compras por proveedor"
        Width = 1300
        Height = 800
        MinimumSize = New Size(1100, 560)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarProveedores()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 88)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y As Integer = 32
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 120, 24, 50, Nothing)
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 200, y, dtpHasta, 120, 24, 50, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Proveedor", 390, y, cboProveedor, 360, 24, 80, Nothing)
        ' DropDownList prevents typing, so SelectedValue always comes from the loaded table.
        cboProveedor.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The printout's subtitle is the selected date range.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, Text, dtpDesde.Value.ToString(FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoFecha), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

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

    Private Sub CargarProveedores()
        Dim tabla As DataTable = ClienteApi.ObtenerProveedoresParaCombo()
        Dim todos As DataRow = tabla.NewRow()
        todos("id") = DBNull.Value
        todos("nombre") = "(todos)"
        tabla.Rows.InsertAt(todos, 0)
        ' DisplayMember and ValueMember are set before DataSource, so the combo binds to nombre
        ' and id from the start.
        cboProveedor.DisplayMember = "nombre"
        cboProveedor.ValueMember = "id"
        cboProveedor.DataSource = tabla
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        ' The query is skipped when the start date is after the end date. Equal dates are allowed.
        If dtpDesde.Value.Date > dtpHasta.Value.Date Then
            MessageBox.Show("La fecha inicial es posterior a la final.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim proveedorId As Integer? = If(cboProveedor.SelectedValue Is Nothing OrElse IsDBNull(cboProveedor.SelectedValue), CType(Nothing, Integer?), CInt(cboProveedor.SelectedValue))
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.ObtenerReporteComprasPorProveedor(dtpDesde.Value.Date, dtpHasta.Value.Date, proveedorId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        grid.DataSource = tabla
        ' Only these money columns get the currency format and right alignment.
        Dim importes = {"subtotal", "descuento", "impuesto", "flete", "indirectos", "maniobras", "total", "saldo"}
        For Each c As DataGridViewColumn In grid.Columns
            If importes.Contains(c.Name) Then
                c.DefaultCellStyle.Format = FormatoGrid()
                c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ' Contains guards the width change in case the server omits the proveedor column.
        If grid.Columns.Contains("proveedor") Then grid.Columns("proveedor").Width = 280

        Dim total As Decimal = 0D, saldo As Decimal = 0D
        ' Total and saldo are both summed over every returned row to build the footer.
        For Each fila As DataRow In tabla.Rows
            total += Convert.ToDecimal(fila("total"))
            saldo += Convert.ToDecimal(fila("saldo"))
        Next
        ' Each row is counted as one supplier in the footer.
        lblTotales.Text = tabla.Rows.Count & " proveedor(es)      Comprado: $" & Moneda(total) & "      Saldo: $" & Moneda(saldo)
    End Sub
End Class
