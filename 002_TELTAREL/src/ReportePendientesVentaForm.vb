''' <summary>
''' Ventas pendientes: por surtir (modo SURTIR, lo vendido que no ha salido) o por facturar
''' (modo FACTURAR), de todos los clientes o de uno; GET /api/ventas/reportes/pendientes.
''' </summary>
Public Class ReportePendientesVentaForm
    Inherits Form

    Private ReadOnly modo As String
    Private ReadOnly cboCliente As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Private ReadOnly lblConteo As New Label With {.AutoSize = False, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New(modo As String)
        ' A null mode falls back to "SURTIR", upper-cased so the title check and the query string
        ' agree.
        Me.modo = If(modo, "SURTIR").ToUpperInvariant()
        Text = If(Me.modo = "FACTURAR", "Ventas pendientes de facturar", "Ventas pendientes de surtir")
        Size = New Size(1200, 720)
        StartPosition = FormStartPosition.CenterScreen
        UiHelpers.AgregarCampo(Me, "Cliente", 16, 16, cboCliente, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 480, .Top = 14, .Width = 120, .Height = 28}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 608, .Top = 14, .Width = 120, .Height = 28}
        AddHandler btnConsultar.Click, Sub() Consultar()
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(grid, Text, cboCliente.Text, Nothing, Nothing)
        ' Double-clicking a header gives RowIndex -1, which AbrirDocumento ignores.
        AddHandler grid.CellDoubleClick, Sub(s, e) AbrirDocumento(e.RowIndex)
        ' The grid starts at y = 56 and leaves 44 px at the bottom for lblConteo, which sits 36 px
        ' above the bottom edge.
        grid.SetBounds(16, 56, ClientSize.Width - 32, ClientSize.Height - 100)
        lblConteo.SetBounds(16, ClientSize.Height - 36, ClientSize.Width - 32, 24)
        Controls.AddRange({btnConsultar, btnImprimir, grid, lblConteo})
        ' If the clients cannot be read, the form still opens and the error shows in lblConteo.
        ' SelectedValue then stays Nothing, so the first query runs for all clients.
        Try
            Dim clientes = ClienteApi.ObtenerClientesParaCombo()
            Dim todos = clientes.NewRow()
            ' Columns are used by position: column 0 is taken as the id and column 1 as the
            ' display text, whatever the API names them.
            todos(0) = DBNull.Value
            todos(1) = "(Todos)"
            clientes.Rows.InsertAt(todos, 0)
            cboCliente.DisplayMember = clientes.Columns(1).ColumnName
            cboCliente.ValueMember = clientes.Columns(0).ColumnName
            cboCliente.DataSource = clientes
        Catch ex As Exception
            lblConteo.Text = "No se pudieron leer los clientes: " & ex.Message
        End Try
        TemaVisual.AplicarTema(Me)
        Consultar()
    End Sub

    Private Sub Consultar()
        Dim clienteId As Integer? = Nothing
        If cboCliente.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboCliente.SelectedValue) Then clienteId = CInt(cboCliente.SelectedValue)
        Try
            ' For example, FACTURAR with client 42 gives
            ' "/api/ventas/reportes/pendientes?modo=FACTURAR&clienteId=42". With no client, the
            ' clienteId parameter is left out.
            Dim ruta = $"/api/ventas/reportes/pendientes?modo={modo}" & If(clienteId.HasValue, $"&clienteId={clienteId.Value}", "")
            Dim tabla = ClienteApi.ApiTabla(ruta)
            grid.DataSource = tabla
            ' The id column is hidden but kept, because AbrirDocumento reads it to open the
            ' document.
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            lblConteo.Text = tabla.Rows.Count & " documento(s)"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AbrirDocumento(fila As Integer)
        If fila < 0 OrElse Not grid.Columns.Contains("id") Then Return
        ' The id is read as Int64 and the document opens as a modal dialog, which Using disposes
        ' when it closes.
        Using f As New DocumentoVentaConsultaForm(Convert.ToInt64(grid.Rows(fila).Cells("id").Value))
            f.ShowDialog(Me)
        End Using
    End Sub

End Class
