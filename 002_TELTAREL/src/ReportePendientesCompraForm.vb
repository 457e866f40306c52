''' <summary>
''' Pendientes de compra: renglones de pedidos y ordenes de entrada a proveedor que aun no se
''' surten (SURTIR) o ya entraron y faltan por facturar (FACTURAR), del mas antiguo al mas nuevo.
''' </summary>
Public Class ReportePendientesCompraForm
    Inherits Form

    Private ReadOnly modo As String
    Private ReadOnly cboProveedor As New ComboBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblTotales As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

    Public Sub New(modo As String)
        ' A null mode falls back to "SURTIR". Upper-casing lets "facturar" match the title check,
        ' and the same upper-case value is what ClienteApi receives.
        Me.modo = If(modo, "SURTIR").ToUpperInvariant()
        Text = If(Me.modo = "FACTURAR", "Compras pendientes de facturar", "Compras pendientes de surtir")
        Width = 1400
        Height = 820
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
        UiHelpers.AgregarCampo(grpFiltros, "Proveedor", 16, y, cboProveedor, 360, 24, 80, Nothing)
        cboProveedor.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' The buttons sit 265 and 137 px from the group's right edge. The 120 px wide Consultar
        ' therefore ends 8 px before Imprimir, and the right anchor keeps that spacing when the
        ' form is resized.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, Text, "Al " & Date.Today.ToString(FormatoFecha) & If(cboProveedor.SelectedIndex > 0, "   -   " & cboProveedor.Text, ""), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The grid's height leaves 58 px at the bottom for lblTotales, which sits 48 px above the
        ' bottom edge and is 40 px tall.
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
        cboProveedor.DisplayMember = "nombre"
        cboProveedor.ValueMember = "id"
        cboProveedor.DataSource = tabla
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim proveedorId As Integer? = If(cboProveedor.SelectedValue Is Nothing OrElse IsDBNull(cboProveedor.SelectedValue), CType(Nothing, Integer?), CInt(cboProveedor.SelectedValue))
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.ObtenerReportePendientesCompra(modo, proveedorId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' When the query fails, the grid and totals keep the previous results.
            Return
        End Try

        grid.DataSource = tabla
        ' Formats are matched by exact column name, so columns the API does not return are simply
        ' skipped.
        For Each c As DataGridViewColumn In grid.Columns
            Select Case c.Name
                Case "precio_unitario", "importe_pendiente"
                    c.DefaultCellStyle.Format = FormatoGrid()
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "solicitado", "atendido", "pendiente", "dias"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "fecha"
                    c.DefaultCellStyle.Format = FormatoFecha
                Case "descripcion", "proveedor"
                    c.Width = 220
            End Select
        Next

        ' For example, two rows with importe_pendiente 150.00 and 49.50 give a total of 199.50 and
        ' the text "2 renglon(es) pendiente(s)".
        Dim total As Decimal = 0D
        For Each fila As DataRow In tabla.Rows
            total += Convert.ToDecimal(fila("importe_pendiente"))
        Next
        lblTotales.Text = tabla.Rows.Count & " renglon(es) pendiente(s)      Importe pendiente: $" & Moneda(total)
    End Sub
End Class
