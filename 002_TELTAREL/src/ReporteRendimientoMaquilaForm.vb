''' <summary>
''' Rendimiento de maquila: por cada recepcion aplicada del periodo, lo que el maquilador declaro haber consumido de
''' cada insumo contra lo teorico de la receta, con la diferencia y su desviacion (GET /api/maquila/reporte-rendimiento).
''' </summary>
Public Class ReporteRendimientoMaquilaForm
    Inherits Form

    Private ReadOnly cboMaquilador As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtProducto As New TextBox
    ''' <summary>
    ''' The default period runs from one month ago to today. The constructor runs no search, so the
    ''' grid stays empty until Buscar.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = Date.Today.AddMonths(-1)}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = Date.Today}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar", .Width = 130, .Height = 32}
    Private ReadOnly btnImprimir As New Button With {.Text = "Imprimir", .Width = 130, .Height = 32}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblTotal As New Label With {.Font = New Font(Control.DefaultFont.FontFamily, 11, FontStyle.Bold)}

    Public Sub New()
        Text = "Rendimiento de maquila"
        Width = 1400
        Height = 820
        StartPosition = FormStartPosition.CenterScreen
        Dim filtros As New GroupBox With {.Text = "Filtros", .Left = 16, .Top = 12, .Height = 100, .Width = ClientSize.Width - 32,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(filtros)
        UiHelpers.AgregarCampo(filtros, "Maquilador", 16, 30, cboMaquilador, 320, 24, 90)
        UiHelpers.AgregarCampo(filtros, "Producto (codigo)", 460, 30, txtProducto, 160)
        UiHelpers.AgregarCampo(filtros, "Desde", 16, 66, dtpDesde, 130, 24, 90)
        UiHelpers.AgregarCampo(filtros, "Hasta", 260, 66, dtpHasta, 130)
        btnBuscar.Location = New Point(760, 26) : btnImprimir.Location = New Point(900, 26)
        filtros.Controls.AddRange({btnBuscar, btnImprimir})
        grid.SetBounds(16, 124, ClientSize.Width - 32, ClientSize.Height - 124 - 60)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ConfigurarGridLectura(grid)
        lblTotal.SetBounds(16, ClientSize.Height - 44, ClientSize.Width - 32, 26)
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({grid, lblTotal})
        AddHandler btnBuscar.Click, Sub() Buscar()
        ' The subtitle includes lblTotal.Text as it is when printed, so the last search's summary
        ' goes onto the page.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, Text, dtpDesde.Value.ToShortDateString() & " al " & dtpHasta.Value.ToShortDateString() & "   " & lblTotal.Text, Nothing, Nothing)
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Rows.Add(0, "(todos)")
        For Each r As DataRow In ClienteApi.ObtenerMaquiladoresParaCombo().Rows
            dt.Rows.Add(Convert.ToInt32(r("id")), r("descripcion").ToString())
        Next
        cboMaquilador.DataSource = dt
        cboMaquilador.DisplayMember = "descripcion"
        cboMaquilador.ValueMember = "id"
        SeleccionarEnCombo(cboMaquilador, 0)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Buscar()
        ' Only the dates are compared, not the times, so a one-day range (Desde = Hasta) is
        ' allowed.
        If dtpDesde.Value.Date > dtpHasta.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser posterior a la final.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            Dim articuloId As Integer? = Nothing
            ' The product code is optional. A code with no exact match stops the search before the
            ' report is requested.
            If txtProducto.Text.Trim() <> "" Then
                articuloId = ClienteApi.BuscarArticuloExacto(txtProducto.Text.Trim())
                If Not articuloId.HasValue Then
                    MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
                End If
            End If
            Dim maquilador = ValorCombo(cboMaquilador)
            ' Both the sentinel 0 and an empty selection are sent as Nothing, which means all
            ' maquiladores.
            Dim datos = ClienteApi.ObtenerReporteRendimientoMaquila(If(maquilador.GetValueOrDefault() > 0, maquilador, Nothing), articuloId,
                                                                    dtpDesde.Value, dtpHasta.Value)
            grid.DataSource = datos
            ' recepcion_id is hidden but stays in the table, where the reception count reads it.
            OcultarColumnas(grid, {"recepcion_id"})
            ' Each tuple pairs a column name with its on-screen header; Encabezado receives every
            ' pair.
            For Each e In {("codigo_producto", "Cod. producto"), ("cantidad_recibida", "Recibido"), ("codigo_insumo", "Cod. insumo"),
                           ("descripcion_insumo", "Insumo"), ("cantidad_teorica", "Teorico"), ("cantidad_declarada", "Declarado"),
                           ("desviacion_pct", "Desviacion %"), ("costo_unitario", "Costo insumo"), ("costo_unitario_pt", "Costo producto")}
                Encabezado(grid, e.Item1, e.Item2)
            Next
            FormatoNumerico(grid, {"cantidad_recibida", "cantidad_teorica", "cantidad_declarada", "diferencia", "desviacion_pct", "costo_unitario", "importe", "costo_unitario_pt"})
            ' Null importes are skipped instead of counted. For example, 120.50, null and 30.00
            ' add up to 150.50.
            Dim importe = datos.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("importe"))).Sum(Function(r) Convert.ToDecimal(r("importe")))
            ' There is one row per input, so the receptions are counted as distinct recepcion_id
            ' values. For example, two receptions with three inputs each give "2 recepcion(es), 6
            ' insumo(s)".
            Dim recepciones = datos.Rows.Cast(Of DataRow)().Select(Function(r) r("recepcion_id")).Distinct().Count()
            lblTotal.Text = recepciones & " recepcion(es), " & datos.Rows.Count & " insumo(s)   |   importe consumido: " & FormatoPos.MonedaConSigno(importe)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
