''' <summary>
''' Lists inventory documents filtered by warehouse, status and date range, shows the lines of the
''' selected document, and cancels a selected document once a reason is entered. The constructor
''' builds the controls, fills the warehouse combo and then runs the first search. That order
''' matters because Buscar reads the combo's selected value. Each selection change in the main grid
''' makes CargarDetalle fetch that document's lines by its "id" cell. A successful cancellation
''' prints a ticket when it can, clears the reason and reruns Buscar, which also empties the detail
''' grid.
''' </summary>
Public Class ConsultaMovimientosInventarioForm

    Sub New()
        Text = "Consulta de movimientos de inventario"
        Width = 980
        Height = 680

        SelectorColumnasGrid.Declarar(grid, {
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 80),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 220),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen", 150),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo hizo", 120)})

        Construir()

        PanelModulo.MostrarResumen(grid, "estatus", "total")
        CargarAlmacenes()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Almacen", .Left = 20, .Top = 20, .Width = 60})
        cboAlmacen.SetBounds(90, 17, 220, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAlmacen)

        Controls.Add(New Label() With {.Text = "Estatus", .Left = 330, .Top = 20, .Width = 55})
        cboEstatus.SetBounds(390, 17, 150, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange({"(todos)", "LIQUIDADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Controls.Add(cboEstatus)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 560, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(610, 17, 120, 24)
        ' The default range runs from one month ago to today.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label() With {.Text = "Hasta", .Left = 740, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(790, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 20, .Top = 52, .Width = 100}
        ' The click is wrapped in a lambda because Buscar takes no sender or event arguments.
        AddHandler btnBuscar.Click, Sub() Buscar()
        Controls.Add(btnBuscar)

        FiltrosColumna.Agregar(Me, grid, 140, 55,
            ("tipo", "Tipo"), ("usuario", "Lo hizo"))

        Controls.Add(New Label() With {.Text = "Motivo de cancelacion", .Left = 640, .Top = 52, .Width = 140})
        txtMotivo.SetBounds(640, 74, 130, 24)
        Controls.Add(txtMotivo)

        Dim btnCancelar As New Button() With {.Text = "Cancelar movimiento", .Left = 780, .Top = 52, .Width = 160, .Height = 46}
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        Controls.Add(btnCancelar)

        grid.SetBounds(20, 110, 920, 240)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Every selection change asks the server for the current row's lines, so moving through
        ' the list costs one call per row.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        Controls.Add(grid)

        Controls.Add(New Label() With {.Text = "Detalle", .Left = 20, .Top = 378,
                     .Font = New Drawing.Font(Font.FontFamily, 9.0!, Drawing.FontStyle.Bold)})
        gridDetalle.SetBounds(20, 400, 920, 200)
        gridDetalle.ReadOnly = True
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(gridDetalle)
    End Sub

    Private Sub CargarAlmacenes()
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim vista As New DataTable()
        vista.Columns.Add("id", GetType(Integer))
        vista.Columns.Add("etiqueta", GetType(String))
        For Each fila As DataRow In tabla.Rows
            vista.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString() & " (" & fila("codigo").ToString() & ")")
        Next
        ' Filtering runs before the blank row is inserted, so the DBNull id never reaches the
        ' permission filter.
        vista = Sesion.FiltrarAlmacenesPermitidos(vista, "id")
        Dim vacio = vista.NewRow()
        vacio("id") = DBNull.Value
        vacio("etiqueta") = "(todos)"
        vista.Rows.InsertAt(vacio, 0)
        ' DisplayMember and ValueMember are set before DataSource, so the binding picks up both
        ' from the start.
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = vista
    End Sub

    Private Sub Buscar()
        Dim almacenId As Integer? = Nothing
        If cboAlmacen.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboAlmacen.SelectedValue) Then
            almacenId = CInt(cboAlmacen.SelectedValue)
        End If
        Dim estatus = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        Dim tabla = ClienteApi.ObtenerDocumentosInventario(almacenId, dtpDesde.Value, dtpHasta.Value, estatus)
        ' The old detail is cleared because the previously selected document may not be in the new
        ' result.
        gridDetalle.DataSource = Nothing
        grid.DataSource = tabla
        ConfigurarColumna(grid, "id", "ID", 60)
        ConfigurarColumna(grid, "tipo", "Tipo", 220)
        ConfigurarColumna(grid, "folio", "Folio", 80)
        ConfigurarColumna(grid, "fecha", "Fecha", 130)
        ConfigurarColumna(grid, "almacen", "Almacen", 150)
        ConfigurarColumna(grid, "total", "Total", 100)
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 250)
        ConfigurarColumna(grid, "usuario", "Lo hizo", 120)
    End Sub

    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        ' Guards the case of an empty grid, where CurrentRow is Nothing.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim documentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim tabla = ClienteApi.ObtenerDetalleDocumentoInventario(documentoId)
        gridDetalle.DataSource = tabla
        ConfigurarColumna(gridDetalle, "renglon", "#", 40)
        ConfigurarColumna(gridDetalle, "codigo_articulo", "Codigo", 110)
        ConfigurarColumna(gridDetalle, "descripcion_articulo", "Descripcion", 320)
        ConfigurarColumna(gridDetalle, "cantidad", "Cantidad", 100)
        ConfigurarColumna(gridDetalle, "costo_unitario", "Costo neto", 100)
        ConfigurarColumna(gridDetalle, "total_linea", "Importe", 100)
        ConfigurarColumna(gridDetalle, "unidad", "Unidad", 60)
        ConfigurarColumna(gridDetalle, "cantidad_base", "Cantidad base", 100)
        ConfigurarColumna(gridDetalle, "unidad_base", "Un. base", 60)
        ConfigurarColumna(gridDetalle, "neto_por_unidad_base", "Neto por un. base", 110)
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        ' Both statements after the colon belong to the single-line If. A column missing from the
        ' returned table is therefore skipped entirely instead of throwing.
        If g.Columns.Contains(nombre) Then g.Columns(nombre).HeaderText = encabezado : g.Columns(nombre).Width = ancho
    End Sub

    ''' <summary>
    ''' The checks run in order: a row is selected, it is not already cancelled, and a reason is
    ''' entered. Each failed check warns and stops before any server call. An exception from the
    ''' cancellation call skips printing and the refresh, and its message is shown instead.
    ''' </summary>
    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un movimiento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The ?. keeps a null status cell from throwing. Null compares as not cancelled.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese movimiento ya esta cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            Dim documentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
            ClienteApi.CancelarMovimiento(documentoId, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            ' The ticket text is passed as a deferred function, so it is built only when
            ' IntentarImprimir invokes it, after the cancellation has succeeded.
            Dim resultadoTicket = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(documentoId, Nothing, False))
            ' An empty result from printing gives "Movimiento cancelado." with an Information
            ' icon. Any other text is appended to the message and switches the icon to Warning.
            MessageBox.Show("Movimiento cancelado." & resultadoTicket, Text, MessageBoxButtons.OK,
                            If(resultadoTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' Clearing the reason stops it from being reused by accident on the next cancellation.
            ' Buscar then reloads the list so the new status shows.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
