''' <summary>
''' Lists inventory documents filtered by warehouse, status and date range, shows the lines of the
''' selected document in a second grid, and lets the user cancel a document after giving a reason.
''' The constructor builds the controls, fills the warehouse list and runs a first search, so the
''' grid is populated when the form opens. Buscar rebinds the main grid, and its SelectionChanged
''' event runs CargarDetalle, which fetches the lines for the current row's "id". CancelarClick
''' checks the selection, status and reason, calls the API, tries to print a ticket and then runs
''' Buscar again. ConfigurarColumna only changes headers and widths of columns the returned table
''' actually has.
''' </summary>
Public Class ConsultaMovimientosInventarioForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly gridDetalle As New DataGridView
    Private ReadOnly txtMotivo As New TextBox

    Public Sub New()
        Me.Text = "Consulta de movimientos de inventario"
        Me.Width = 980
        Me.Height = 680

        ' Columnas visibles por defecto.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 80),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 220),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen", 150),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo hizo", 120))

        ' Construir and CargarAlmacenes must run before Buscar, because Buscar reads the status
        ' and warehouse combos and the date pickers to build its query.
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "total")
        CargarAlmacenes()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Almacen", .Left = 20, .Top = 20, .Width = 60})
        cboAlmacen.SetBounds(90, 17, 220, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboAlmacen)

        Me.Controls.Add(New Label With {.Text = "Estatus", .Left = 330, .Top = 20, .Width = 55})
        cboEstatus.SetBounds(390, 17, 150, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "LIQUIDADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Me.Controls.Add(cboEstatus)

        Me.Controls.Add(New Label With {.Text = "Desde", .Left = 560, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(610, 17, 120, 24)
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Me.Controls.Add(dtpDesde)

        Me.Controls.Add(New Label With {.Text = "Hasta", .Left = 740, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(790, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Me.Controls.Add(dtpHasta)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 20, .Top = 52, .Width = 100}
        AddHandler btnBuscar.Click, Sub() Buscar()
        Me.Controls.Add(btnBuscar)

        ' Filtros sobre las columnas de texto de la rejilla.
        FiltrosColumna.Agregar(Me, grid, 140, 55,
                               ("usuario", "Lo hizo"))

        Me.Controls.Add(New Label With {.Text = "Motivo de cancelacion", .Left = 560, .Top = 52, .Width = 140})
        txtMotivo.SetBounds(560, 74, 210, 24)
        Me.Controls.Add(txtMotivo)

        Dim btnCancelar As New Button With {.Text = "Cancelar movimiento", .Left = 780, .Top = 52, .Width = 160, .Height = 46}
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        Me.Controls.Add(btnCancelar)

        grid.SetBounds(20, 110, 920, 240)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        Me.Controls.Add(grid)

        Me.Controls.Add(New Label With {.Text = "Detalle", .Left = 20, .Top = 378, .Font = New Drawing.Font(Me.Font.FontFamily, 9.0F, Drawing.FontStyle.Bold)})
        gridDetalle.SetBounds(20, 400, 920, 200)
        gridDetalle.ReadOnly = True
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(gridDetalle)
    End Sub

    Private Sub CargarAlmacenes()
        Dim dt = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        ' Armar una tabla filtrada por los almacenes asignados al usuario.
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("etiqueta", GetType(String))
        For Each fila As DataRow In dt.Rows
            ' Each label joins name and code, e.g. nombre "Central" and codigo "A1" become
            ' "Central (A1)", while the integer id becomes the combo's value.
            tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString() & " (" & fila("codigo").ToString() & ")")
        Next
        tabla = Sesion.FiltrarAlmacenesPermitidos(tabla, "id")
        Dim filaTodos = tabla.NewRow()
        ' A DBNull id marks the "all warehouses" choice; Buscar turns it into Nothing, so no
        ' warehouse filter is sent.
        filaTodos("id") = DBNull.Value
        filaTodos("etiqueta") = "(todos)"
        tabla.Rows.InsertAt(filaTodos, 0)
        ' DisplayMember and ValueMember are set before DataSource, so the binding uses the label
        ' and id columns as soon as it is attached.
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = tabla
    End Sub

    Private Sub Buscar()
        Dim idAlmacen As Integer?
        If cboAlmacen.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboAlmacen.SelectedValue) Then
            idAlmacen = CInt(cboAlmacen.SelectedValue)
        Else
            idAlmacen = Nothing
        End If
        Dim estatus = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        Dim tabla = ClienteApi.ObtenerDocumentosInventario(idAlmacen, dtpDesde.Value, dtpHasta.Value, estatus)
        ' The old detail lines belong to the previous result, so they are cleared before the new
        ' list is bound. Rebinding can fire SelectionChanged, which loads the detail again for the
        ' new current row.
        gridDetalle.DataSource = Nothing
        grid.DataSource = tabla
        ' The grid's columns are generated from the returned table on each bind, so headers and
        ' widths must be set again after every search.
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
        ' CurrentRow is Nothing when the result is empty or while the grid is being rebound; in
        ' that case the detail is left as it is.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            Return
        End If
        ' Every selection change makes one API call for the lines of the document whose "id" is in
        ' the current row.
        Dim idDoc As Long = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim detalle = ClienteApi.ObtenerDetalleDocumentoInventario(idDoc)
        gridDetalle.DataSource = detalle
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

    ''' <summary>
    ''' Columns that the returned table lacks are skipped, so a missing field leaves that column
    ''' unconfigured instead of raising an error.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un movimiento.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The ?. operator turns a null cell into Nothing, which does not equal "CANCELADO", so a
        ' row with no status gets past this check.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese movimiento ya esta cancelado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The checks run in order (selection, status, reason), and each one stops with a warning
        ' before any call to the API.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            ' The id conversion is inside the Try, so a bad value appears as an error message and
            ' does not escape the handler.
            Dim idDoc As Long = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
            ClienteApi.CancelarMovimiento(idDoc, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            ' Printing is only attempted after the cancellation call returns. An empty result
            ' means nothing went wrong, which shows the Information icon. Any other text is
            ' appended to "Movimiento cancelado." and switches the icon to Warning, though the
            ' cancellation itself stands.
            Dim resultado = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(idDoc, Nothing, False))
            MessageBox.Show("Movimiento cancelado." & resultado, Me.Text, MessageBoxButtons.OK,
                            If(resultado = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' The reason is cleared so it cannot be reused by accident, and the search runs again
            ' so the grid shows the new status.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
