''' <summary>
''' Reporte de ventas a nivel articulo: la misma informacion
''' de "Ventas por producto" (kilos y bultos), pero por renglon de venta.
''' Arma el reporte comun: el DataTable crudo de la API, las
''' equivalencias del producto, los filtros por columna con casillas, los totales
''' vivos y las disposiciones de impresion del grid.
''' </summary>
Public Class ReporteVentasArticuloForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtFiltro As New TextBox()
    ''' <summary>
    ''' Switches between the detail grid and the per-article grid; chkJuntar is only shown, and only
    ''' read by Titulo and Pintar, while this box is checked.
    ''' </summary>
    Private ReadOnly chkPorArticulo As New CheckBox() With {.Name = "chkPorArticulo", .Text = "Por articulo", .AutoSize = True}
    Private ReadOnly chkJuntar As New CheckBox() With {.Name = "chkJuntar", .Text = "Juntar kilo y bulto del mismo producto", .AutoSize = True, .Visible = False}
    Private ReadOnly grpFiltros As New GroupBox()
    ''' <summary>
    ''' Both grids take the same bounds, and Pintar keeps exactly one of them visible.
    ''' </summary>
    Private ReadOnly grid As New DataGridView() With {.Name = "gridDetalle"}
    Private ReadOnly gridArticulo As New DataGridView() With {.Name = "gridArticulo"}
    Private ReadOnly lblConteo As New Label() With {.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold), .AutoSize = False}
    Private ReadOnly tip As New ToolTip()

    ' Datos actuales (crudos + equivalencias) sobre los que las vistas filtran.
    Private _detalle As DataTable

    Public Sub New()
        Text = "Ventas por articulo"
        Width = 1500
        Height = 880
        ' Se elige al iniciar: nunca mas grande que la pantalla.
        Dim wa = Screen.PrimaryScreen.WorkingArea
        ' On a 1366x728 working area the minimum becomes 1000x620 and the window shrinks from
        ' 1500x880 to 1366x728.
        MinimumSize = New Drawing.Size(Math.Min(1000, wa.Width), Math.Min(620, wa.Height))
        Width = Math.Min(Width, wa.Width)
        Height = Math.Min(Height, wa.Height)
        StartPosition = FormStartPosition.CenterScreen

        ConteoGrid.NoAplica(Me)

        ' Misma definicion de columnas que el reporte "Ventas por producto".
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 120),
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 90),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Descripcion", 220),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 110),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 70),
            SelectorColumnasGrid.ColumnaVisible("cliente", "Cliente", 170),
            SelectorColumnasGrid.ColumnaVisible("cantidad", "Cantidad", 80),
            SelectorColumnasGrid.ColumnaVisible("unidad", "Unidad", 60),
            SelectorColumnasGrid.ColumnaVisible("cantidad_real", "Cant. real", 90),
            SelectorColumnasGrid.ColumnaVisible("unidad_real", "U. real", 55),
            SelectorColumnasGrid.ColumnaVisible("precio_real", "$ / U. real", 85),
            SelectorColumnasGrid.ColumnaVisible("costo_real", "Costo c/imp / U. real", 120),
            SelectorColumnasGrid.ColumnaVisible("cantidad_secundaria", "Cant. secundaria", 100),
            SelectorColumnasGrid.ColumnaVisible("unidad_secundaria", "U. sec.", 60),
            SelectorColumnasGrid.ColumnaOpcional("precio_secundaria", "$ / U. sec.", 85),
            SelectorColumnasGrid.ColumnaOpcional("costo_secundaria", "Costo c/imp / U. sec.", 120),
            SelectorColumnasGrid.ColumnaVisible("toneladas", "Toneladas", 85),
            SelectorColumnasGrid.ColumnaVisible("precio_unitario", "Precio", 85),
            SelectorColumnasGrid.ColumnaVisible("total_linea", "Importe", 95),
            SelectorColumnasGrid.ColumnaVisible("costo_unitario", "Costo", 85),
            SelectorColumnasGrid.ColumnaVisible("utilidad", "Utilidad", 90),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo vendio", 120),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 60),
            SelectorColumnasGrid.ColumnaOpcional("sucursal", "Sucursal", 130),
            SelectorColumnasGrid.ColumnaOpcional("linea", "Linea", 130),
            SelectorColumnasGrid.ColumnaOpcional("grupo", "Grupo", 120),
            SelectorColumnasGrid.ColumnaOpcional("cantidad_base", "Cant. base", 85),
            SelectorColumnasGrid.ColumnaOpcional("unidad_base", "Unidad base", 70),
            SelectorColumnasGrid.ColumnaOpcional("importe_base", "Importe sin imp.", 105),
            SelectorColumnasGrid.ColumnaOpcional("costo_total", "Costo total", 95),
            SelectorColumnasGrid.ColumnaOpcional("costo_neto", "Costo con imp.", 100),
            SelectorColumnasGrid.ColumnaOpcional("producto", "Producto", 180))
        ' producto_id is kept out of the column selector, and Consultar also hides it in the grid.
        SelectorColumnasGrid.NuncaOfrecer(grid, "producto_id")

        ' Vista por articulo (resumen del renglon): la MISMA definicion que el
        ' reporte "Ventas por producto", para que ambos lleven los mismos datos y
        ' las mismas nomenclaturas.
        SelectorColumnasGrid.Declarar(gridArticulo,
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 90),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Descripcion", 260),
            SelectorColumnasGrid.ColumnaVisible("cantidad_real", "Cant. real", 95),
            SelectorColumnasGrid.ColumnaVisible("unidad_real", "U. real", 55),
            SelectorColumnasGrid.ColumnaVisible("precio_real", "$ / U. real", 85),
            SelectorColumnasGrid.ColumnaVisible("costo_real", "Costo c/imp / U. real", 120),
            SelectorColumnasGrid.ColumnaVisible("toneladas", "Toneladas", 85),
            SelectorColumnasGrid.ColumnaVisible("cantidad_secundaria", "Cant. secundaria", 100),
            SelectorColumnasGrid.ColumnaVisible("unidad_secundaria", "U. sec.", 60),
            SelectorColumnasGrid.ColumnaVisible("precio_secundaria", "$ / U. sec.", 85),
            SelectorColumnasGrid.ColumnaVisible("costo_secundaria", "Costo c/imp / U. sec.", 120),
            SelectorColumnasGrid.ColumnaVisible("renglones", "Renglones", 75),
            SelectorColumnasGrid.ColumnaVisible("total_linea", "Importe", 105),
            SelectorColumnasGrid.ColumnaVisible("costo_total", "Costo", 100),
            SelectorColumnasGrid.ColumnaVisible("utilidad", "Utilidad", 100),
            SelectorColumnasGrid.ColumnaVisible("margen_pct", "Margen %", 75),
            SelectorColumnasGrid.ColumnaVisible("pct_venta", "% de la venta", 90),
            SelectorColumnasGrid.ColumnaVisible("pct_utilidad", "% de la utilidad", 100),
            SelectorColumnasGrid.ColumnaOpcional("linea", "Linea", 130),
            SelectorColumnasGrid.ColumnaOpcional("importe_base", "Importe sin imp.", 105))

        ' Construir sets the default dates and creates the filter boxes before the first query
        ' fills the grid; the theme goes last so it reaches every control.
        Construir()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        ' The group is sized from the client width at build time; the anchors stretch it when the
        ' form is resized.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 128)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y = 28
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The default period is three months back through today.
        dtpDesde.Value = Date.Today.AddMonths(-3)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 230, y, dtpHasta, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Codigo o descripcion", 444, y, txtFiltro, 200, 24, 140, Nothing)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Enter runs the query, and SuppressKeyPress keeps
                                              ' that keystroke from being passed on to the text
                                              ' box.
                                              e.SuppressKeyPress = True
                                              Consultar(Nothing, EventArgs.Empty)
                                          End If
                                      End Sub

        Dim btn As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Placed 136 px from the group's right edge and anchored right, so it follows the edge
        ' when the form widens.
        btn.Location = New Drawing.Point(grpFiltros.Width - 136, y - 4)
        btn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btn.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btn)

        ' Filtros por columna: casillas tipo Access, valores tomados del resultado.
        FiltrosColumna.Agregar(grpFiltros, grid, 16, y + 32,
                               VentasPorArticuloDefinicion.Filtros(0),
                               VentasPorArticuloDefinicion.Filtros(1),
                               VentasPorArticuloDefinicion.Filtros(2),
                               VentasPorArticuloDefinicion.Filtros(3))
        Dim fila2 = FiltrosColumna.Agregar(grpFiltros, grid, 16, y + 64,
                                           VentasPorArticuloDefinicion.Filtros(4),
                                           VentasPorArticuloDefinicion.Filtros(5))
        ' The second filter row's return value is used as the horizontal offset, so the checkbox
        ' sits 10 px past it; if fila2 is 500 the checkbox lands at x = 526.
        chkPorArticulo.Location = New Drawing.Point(16 + fila2 + 10, y + 66)
        AddHandler chkPorArticulo.CheckedChanged, Sub()
                                                      ' Unchecking only hides chkJuntar; its checked state
                                                      ' remains and applies again the next time the
                                                      ' per-article view is shown.
                                                      chkJuntar.Visible = chkPorArticulo.Checked
                                                      Pintar()
                                                  End Sub
        grpFiltros.Controls.Add(chkPorArticulo)
        chkJuntar.Location = New Drawing.Point(chkPorArticulo.Left + 120, y + 66)
        AddHandler chkJuntar.CheckedChanged, Sub() Pintar()
        grpFiltros.Controls.Add(chkJuntar)

        Dim rejillaTop = grpFiltros.Bottom + 10
        For Each g In {grid, gridArticulo}
            ' The grids stop 50 px above the bottom, leaving a strip for the count label and the
            ' export buttons.
            g.SetBounds(16, rejillaTop, ClientSize.Width - 32, ClientSize.Height - rejillaTop - 50)
            g.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            g.ReadOnly = True
            g.AllowUserToAddRows = False
            g.RowHeadersVisible = False
            g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
            Controls.Add(g)
        Next
        gridArticulo.Visible = False

        ' The label leaves 288 px on the right, which is the three buttons at 96 px apart.
        lblConteo.SetBounds(16, ClientSize.Height - 46, ClientSize.Width - 32 - 288, 42)
        lblConteo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblConteo)

        ' Imprimir / Excel / PDF del grid activo (la vista lleva su propio
        ' subtitulo con los filtros, via SubtituloActual). Se acomodan abajo a la derecha.
        Dim bx = ClientSize.Width - 16 - 288 + 6
        ' Each action calls RejillaVisible, Titulo, SubtituloActual and Totales at click time, so
        ' the output follows the current view and filters.
        For Each accion In {("Imprimir", New Action(Sub() ImprimirGrid(RejillaVisible(), Titulo(), SubtituloActual(), Nothing, Totales()))),
                            ("Excel", New Action(Sub() ExportarGridExcel(RejillaVisible(), Titulo(), SubtituloActual(), Totales()))),
                            ("PDF", New Action(Sub() ExportarGridPdf(RejillaVisible(), Titulo(), SubtituloActual(), Totales())))}
            ' The handler invokes the action stored for this button, so each button runs only its
            ' own export.
            Dim ba As Action = accion.Item2
            Dim b As New Button() With {.Name = "btn" & accion.Item1 & "Listado", .Text = accion.Item1}
            b.SetBounds(bx, ClientSize.Height - 40, 90, 32)
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            AddHandler b.Click, Sub()
                                    ' With nothing in the visible grid the button does nothing.
                                    If RejillaVisible().Rows.Count = 0 Then Return
                                    ba.Invoke()
                                End Sub
            Controls.Add(b)
            bx += 96
        Next
    End Sub

    ' Vista activa (por articulo o detalle completo) y su titulo.
    Private Function RejillaVisible() As DataGridView
        Return If(chkPorArticulo.Checked, gridArticulo, grid)
    End Function

    Private Function Titulo() As String
        If Not chkPorArticulo.Checked Then Return "Ventas por articulo"
        Return If(chkJuntar.Checked, "Ventas por producto (kilo y bulto juntos)", "Ventas por articulo (totales por articulo)")
    End Function

    ' Renglones TOTAL de los filtros activos.
    Private Function Totales() As List(Of Dictionary(Of String, Object))
        If _detalle Is Nothing Then Return Nothing
        ' Before the first query this returns Nothing. The totals always come from the filtered
        ' detail view, even when the per-article grid is the one being exported.
        Return VentasPorArticuloDefinicion.RenglonesDeTotal(_detalle.DefaultView)
    End Function

    ' Subtitulo: periodo + busqueda + filtros activos + suma de las vistas.
    Private Function SubtituloActual() As String
        Dim partes As New List(Of String) From {$"Del {dtpDesde.Value.ToString(FormatoFecha)} al {dtpHasta.Value.ToString(FormatoFecha)}"}
        If Not String.IsNullOrWhiteSpace(txtFiltro.Text) Then partes.Add("Articulo: " & txtFiltro.Text.Trim())
        For Each info In VentasPorArticuloDefinicion.Filtros
            ' The filter box is found by the name "cboFiltro_" plus the filter key; if it is
            ' absent, the ?. and If turn it into an empty string. Values beginning with "(" are
            ' left out of the subtitle.
            Dim v = If(grpFiltros.Controls("cboFiltro_" & info.Item1)?.Text, "")
            If v <> "" AndAlso Not v.StartsWith("(") Then partes.Add($"{info.Item2}: {v}")
        Next
        ' This line is always part of the subtitle, whatever the filters.
        partes.Add("Solo salidas reales de almacen")
        If _detalle IsNot Nothing Then partes.Add(VentasPorArticuloDefinicion.TextoSumas(_detalle.DefaultView))
        Return String.Join("   -   ", partes)
    End Function

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim dt As DataTable
        Try
            ' Only the date parts are sent. On an error the message is shown and the method
            ' returns before _detalle is touched, so the previous data stays on screen.
            dt = ClienteApi.ObtenerReporteVentasPorArticulo(dtpDesde.Value.Date, dtpHasta.Value.Date, txtFiltro.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The handler is removed from the old table's view before it is replaced, so that view no
        ' longer triggers Pintar and handlers do not pile up across queries.
        If _detalle IsNot Nothing Then RemoveHandler _detalle.DefaultView.ListChanged, AddressOf AlFiltrar
        ' The equivalence columns are added before binding, so the grid and the filters see them
        ' from the start.
        VentasPorArticuloDefinicion.AgregarEquivalencias(dt)
        _detalle = dt
        grid.DataSource = dt
        Formatear(grid)
        If grid.Columns.Contains("fecha") Then grid.Columns("fecha").DefaultCellStyle.Format = FormatoFechaHora
        If grid.Columns.Contains("producto_id") Then grid.Columns("producto_id").Visible = False
        AddHandler dt.DefaultView.ListChanged, AddressOf AlFiltrar
        ' Pintar is called directly because binding a new table does not go through AlFiltrar.
        Pintar()
    End Sub

    ' Alcanza a todos los filtros por columna.
    Private Sub AlFiltrar(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        ' Only Reset changes trigger a repaint; other change types are ignored.
        If e.ListChangedType = System.ComponentModel.ListChangedType.Reset Then Pintar()
    End Sub

    ''' <summary>
    ''' Refresca la rejilla visible (detalle o por articulo) y el conteo de renglones
    ''' y totales de los datos que quedan DESPUES de los filtros por columna.
    ''' </summary>
    Private Sub Pintar()
        If _detalle Is Nothing Then Return
        grid.Visible = Not chkPorArticulo.Checked
        gridArticulo.Visible = chkPorArticulo.Checked
        ' The number of rows that pass the column filters.
        Dim filas = _detalle.DefaultView.Count
        Dim texto As String
        If chkPorArticulo.Checked Then
            ' The per-article table is rebuilt from the filtered view on every repaint and bound
            ' again, so it always matches the current filters and the state of chkJuntar.
            Dim resumen = VentasPorArticuloDefinicion.AgruparPorArticulo(_detalle.DefaultView, chkJuntar.Checked)
            gridArticulo.DataSource = resumen
            Formatear(gridArticulo)
            texto = $"Mostrando: {resumen.Rows.Count:N0} {If(chkJuntar.Checked, "productos", "articulos")} ({filas:N0} renglones de venta)"
        ElseIf filas <> _detalle.Rows.Count Then
            ' For example, "Mostrando: 1,200 de 1,500 renglones de venta"; N0 uses the separators
            ' of the current culture.
            texto = $"Mostrando: {filas:N0} de {_detalle.Rows.Count:N0} renglones de venta"
        Else
            texto = $"Mostrando: {filas:N0} renglones de venta"
        End If
        lblConteo.Text = texto & "   -   " & VentasPorArticuloDefinicion.TextoSumas(_detalle.DefaultView)
        ' The label has a fixed size and can cut the text short, so the full text is repeated in
        ' the tooltip.
        tip.SetToolTip(lblConteo, lblConteo.Text)
    End Sub

    ''' <summary>
    ''' Used for both grids; each column is formatted only if it exists, so the same lists work for
    ''' the detail and per-article layouts.
    ''' </summary>
    Private Shared Sub Formatear(g As DataGridView)
        For Each c In {"cantidad", "cantidad_base", "cantidad_real", "cantidad_secundaria", "toneladas",
                       "precio_real", "costo_real", "precio_secundaria", "costo_secundaria", "costo_neto",
                       "precio_unitario", "costo_unitario", "total_linea", "utilidad", "importe_base", "costo_total"}
            If g.Columns.Contains(c) Then
                g.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                g.Columns(c).DefaultCellStyle.Format = FormatoGrid()
            End If
        Next
        For Each c In {"margen_pct", "pct_venta", "pct_utilidad"}
            If g.Columns.Contains(c) Then
                g.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                g.Columns(c).DefaultCellStyle.Format = "0.00"
            End If
        Next
        ' Renglones is given no format string, so it shows as a plain count.
        If g.Columns.Contains("renglones") Then g.Columns("renglones").DefaultCellStyle.Format = ""
    End Sub

End Class
