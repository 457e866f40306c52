''' <summary>
''' Lists production orders by status and date range, shows the inputs of the selected order, and
''' lets the user finish, cancel or reprint it. Buscar binds the list and then calls CargarDetalle
''' directly. That call loads the detail and sets which action buttons are enabled from the current
''' row's status. Finishing and cancelling both call the server and then rerun Buscar, so the grid,
''' detail and button state are rebuilt after every change.
''' </summary>
Public Class ConsultaOrdenesProduccionForm

    Sub New()
        Text = "Consulta de ordenes de produccion"
        Width = 1010
        Height = 670
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Estatus", 20, 20, cboEstatus, 150, 24, 60, Nothing)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange({"(todos)", "ABIERTA", "TERMINADA", "CANCELADA"})
        cboEstatus.SelectedIndex = 0

        UiHelpers.AgregarCampo(Me, "Desde", 270, 20, dtpDesde, 120, 24, 55, Nothing)
        dtpDesde.Value = Date.Today.AddMonths(-1)
        UiHelpers.AgregarCampo(Me, "Hasta", 490, 20, dtpHasta, 120, 24, 55, Nothing)
        dtpHasta.Value = Date.Today

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 690, .Top = 17, .Width = 100, .Height = 26}
        AddHandler btnBuscar.Click, Sub() Buscar()
        Controls.Add(btnBuscar)

        UiHelpers.AgregarCampo(Me, "Motivo cancelacion", 20, 58, txtMotivo, 300, 24, 130, Nothing)
        Dim btnCancelar As New Button() With {.Text = "Cancelar orden", .Left = 470, .Top = 55, .Width = 140, .Height = 28}
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        Controls.Add(btnCancelar)

        ' The Enabled state of btnTerminar and btnReimprimir is driven by CargarDetalle from the
        ' selected order's status.
        btnTerminar.Left = 620 : btnTerminar.Top = 55
        AddHandler btnTerminar.Click, AddressOf TerminarClick
        Controls.Add(btnTerminar)

        btnReimprimir.Left = 770 : btnReimprimir.Top = 55
        AddHandler btnReimprimir.Click, AddressOf ReimprimirClick
        Controls.Add(btnReimprimir)

        grid.SetBounds(20, 100, 940, 260)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        Controls.Add(grid)

        Controls.Add(New Label() With {.AutoSize = True, .Text = "Detalle (insumos)", .Left = 20, .Top = 372,
                     .Font = New Drawing.Font(Font.FontFamily, 9.0!, Drawing.FontStyle.Bold)})

        gridDetalle.SetBounds(20, 400, 940, 180)
        gridDetalle.ReadOnly = True
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(gridDetalle)
    End Sub

    Private Sub Buscar()
        Dim estatus = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        ' .Date drops any time of day from the pickers, so the server receives plain calendar
        ' dates. The first argument is always passed as Nothing.
        Dim tabla = ClienteApi.ObtenerOrdenesProduccion(Nothing, estatus, dtpDesde.Value.Date, dtpHasta.Value.Date)
        grid.DataSource = tabla
        ' The id column is hidden but still read by CargarDetalle and the button handlers.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna(grid, "fecha", "Fecha", 130)
        ConfigurarColumna(grid, "codigo_articulo", "Codigo", 90)
        ConfigurarColumna(grid, "descripcion_articulo", "Producto", 220)
        ConfigurarColumna(grid, "cantidad_planeada", "Cantidad", 90)
        ConfigurarColumna(grid, "unidad", "Unidad", 70)
        ConfigurarColumna(grid, "almacen_materia_prima", "Almacen MP", 130)
        ConfigurarColumna(grid, "almacen_producto_terminado", "Almacen PT", 130)
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 200)
        ' The detail is reset and Terminar is disabled, then CargarDetalle is called directly.
        ' This keeps the buttons in step with the newly bound rows even when no selection event
        ' fires. If the result is empty, CurrentRow is Nothing and the guard clears the detail.
        gridDetalle.DataSource = Nothing
        btnTerminar.Enabled = False
        CargarDetalle(grid, EventArgs.Empty)
    End Sub

    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            gridDetalle.DataSource = Nothing
            btnTerminar.Enabled = False
            Return
        End If
        ' The order id is read as Int32 here and in every handler in this form.
        Dim od = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim tabla = ClienteApi.ObtenerDetalleOrdenProduccion(od)
        gridDetalle.DataSource = tabla
        ConfigurarColumna(gridDetalle, "renglon", "#", 40)
        ConfigurarColumna(gridDetalle, "codigo_insumo", "Codigo", 90)
        ConfigurarColumna(gridDetalle, "descripcion_insumo", "Insumo", 280)
        ConfigurarColumna(gridDetalle, "cantidad_requerida", "Requerida", 100)
        ConfigurarColumna(gridDetalle, "unidad", "Unidad", 70)
        ConfigurarColumna(gridDetalle, "costo_unitario", "Costo", 90)
        ConfigurarColumna(gridDetalle, "cantidad_consumida", "Consumida", 100)
        ' With status "ABIERTA", only Terminar is enabled. With "TERMINADA", only Reimprimir is
        ' enabled. With "CANCELADA", both are off.
        btnTerminar.Enabled = grid.CurrentRow.Cells("estatus").Value?.ToString() = "ABIERTA"
        btnReimprimir.Enabled = grid.CurrentRow.Cells("estatus").Value?.ToString() = "TERMINADA"
    End Sub

    Private Sub ReimprimirClick(sender As Object, e As EventArgs)
        ' With no selection this returns silently, with no warning.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim ordenId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        ' An empty string means printing succeeded, so only a non-empty result is shown to the
        ' user.
        Dim resultadoTicket = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeOrigen("orden-produccion", ordenId))
        If resultadoTicket <> "" Then
            MessageBox.Show(resultadoTicket, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        ' Both statements after the colon belong to the single-line If, so a column absent from
        ' the result is skipped.
        If g.Columns.Contains(nombre) Then g.Columns(nombre).HeaderText = encabezado : g.Columns(nombre).Width = ancho
    End Sub

    Private Sub TerminarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una orden.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The status is rechecked from the row itself rather than relying on the button's Enabled
        ' state.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() <> "ABIERTA" Then
            MessageBox.Show("Solo se pueden terminar ordenes en estatus ABIERTA.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Any answer other than Yes leaves without calling the server.
        If MessageBox.Show("¿Terminar esta orden? Se consumira la materia prima y se registrara el producto terminado.",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Try
            Dim ordenId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
            ClienteApi.TerminarOrden(ordenId, Sesion.UsuarioActualID)
            ' Printing runs only after TerminarOrden has returned. Its outcome is appended to the
            ' success message instead of raising.
            Dim resultadoTicket = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeOrigen("orden-produccion", ordenId))
            MessageBox.Show("Orden terminada." & resultadoTicket, Text, MessageBoxButtons.OK,
                            If(resultadoTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Only orders already marked "CANCELADA" are blocked here, and any other status goes to the
    ''' server. Unlike finishing, this asks for no confirmation and prints no ticket.
    ''' </summary>
    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una orden.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADA" Then
            MessageBox.Show("Esa orden ya esta cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A reason made only of spaces counts as missing, and the one sent to the server is
        ' trimmed.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            ClienteApi.CancelarOrden(Convert.ToInt32(grid.CurrentRow.Cells("id").Value), Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            MessageBox.Show("Orden cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The reason is cleared only after a successful call. On failure it stays in the box
            ' so the user can retry.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
