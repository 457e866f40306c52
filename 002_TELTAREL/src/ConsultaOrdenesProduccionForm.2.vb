''' <summary>
''' Lists production orders by status and date range, shows the input lines of the selected order,
''' and lets the user finish an open order or cancel an order with a reason. Buscar binds the order
''' list and then calls CargarDetalle directly. CargarDetalle loads the lines of the current row and
''' turns the finish button on only for an ABIERTA order. TerminarClick asks for confirmation and
''' tries to print tickets; CancelarClick requires a reason. Both run Buscar again after the API
''' call succeeds, which rebuilds the detail and the button state.
''' </summary>
Public Class ConsultaOrdenesProduccionForm
    Inherits Form

    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly gridDetalle As New DataGridView
    Private ReadOnly txtMotivo As New TextBox
    ''' <summary>
    ''' btnTerminar is kept as a field because Buscar and CargarDetalle change its Enabled state; it
    ''' starts disabled until a row in ABIERTA status is selected.
    ''' </summary>
    Private ReadOnly btnTerminar As New Button With {.Text = "Terminar orden", .Width = 140, .Height = 28, .Enabled = False}

    Public Sub New()
        Me.Text = "Consulta de ordenes de produccion"
        Me.Width = 1010
        Me.Height = 670
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Estatus", 20, 20, cboEstatus, 150, 24, 60, Nothing)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "ABIERTA", "TERMINADA", "CANCELADA"})
        cboEstatus.SelectedIndex = 0

        UiHelpers.AgregarCampo(Me, "Desde", 270, 20, dtpDesde, 120, 24, 55, Nothing)
        dtpDesde.Value = Date.Today.AddMonths(-1)
        UiHelpers.AgregarCampo(Me, "Hasta", 490, 20, dtpHasta, 120, 24, 55, Nothing)
        dtpHasta.Value = Date.Today

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 690, .Top = 17, .Width = 100, .Height = 26}
        AddHandler btnBuscar.Click, Sub() Buscar()
        Me.Controls.Add(btnBuscar)

        UiHelpers.AgregarCampo(Me, "Motivo cancelacion", 20, 58, txtMotivo, 300, 24, 130, Nothing)

        Dim btnCancelar As New Button With {.Text = "Cancelar orden", .Left = 470, .Top = 55, .Width = 140, .Height = 28}
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        Me.Controls.Add(btnCancelar)

        btnTerminar.Left = 620
        btnTerminar.Top = 55
        AddHandler btnTerminar.Click, AddressOf TerminarClick
        Me.Controls.Add(btnTerminar)

        grid.SetBounds(20, 100, 940, 260)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        Me.Controls.Add(grid)

        Me.Controls.Add(New Label With {.AutoSize = True, .Text = "Detalle (insumos)", .Left = 20,
                                        .Top = 372, .Font = New Drawing.Font(Me.Font.FontFamily, 9.0F, Drawing.FontStyle.Bold)})
        gridDetalle.SetBounds(20, 400, 940, 180)
        gridDetalle.ReadOnly = True
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(gridDetalle)
    End Sub

    Private Sub Buscar()
        Dim estatus = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        ' Only the date part of each picker is sent, so the time of day the picker holds does not
        ' narrow the range.
        Dim tabla = ClienteApi.ObtenerOrdenesProduccion(Nothing, estatus, dtpDesde.Value.Date, dtpHasta.Value.Date)
        grid.DataSource = tabla
        ' The "id" column is hidden but stays in the grid, because CargarDetalle and both click
        ' handlers read the order id from it.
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
        gridDetalle.DataSource = Nothing
        ' Binding a new result resets the selection, so the detail and Terminar are set again
        ' from the row now selected.
        btnTerminar.Enabled = False
        CargarDetalle(grid, EventArgs.Empty)
    End Sub

    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        ' With no valid current row, the detail is cleared and Terminar is disabled, so stale
        ' lines or a stale button state cannot outlive an empty result.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            gridDetalle.DataSource = Nothing
            btnTerminar.Enabled = False
            Return
        End If
        Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim detalle = ClienteApi.ObtenerDetalleOrdenProduccion(idOrden)
        gridDetalle.DataSource = detalle
        ConfigurarColumna(gridDetalle, "renglon", "#", 40)
        ConfigurarColumna(gridDetalle, "codigo_insumo", "Codigo", 90)
        ConfigurarColumna(gridDetalle, "descripcion_insumo", "Insumo", 280)
        ConfigurarColumna(gridDetalle, "cantidad_requerida", "Requerida", 100)
        ConfigurarColumna(gridDetalle, "unidad", "Unidad", 70)
        ConfigurarColumna(gridDetalle, "costo_unitario", "Costo", 90)
        ConfigurarColumna(gridDetalle, "cantidad_consumida", "Consumida", 100)
        ' Terminar is enabled only when the status is exactly "ABIERTA"; a null status gives
        ' Nothing, which does not match, so the button stays off.
        btnTerminar.Enabled = (grid.CurrentRow.Cells("estatus").Value?.ToString() = "ABIERTA")
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub TerminarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una orden.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The status is checked again here, separately from the button's Enabled state, before
        ' anything is sent to the API.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() <> "ABIERTA" Then
            MessageBox.Show("Solo se pueden terminar ordenes en estatus ABIERTA.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Any answer other than Yes leaves the order untouched.
        If MessageBox.Show("¿Terminar esta orden? Se consumira la materia prima y se registrara el producto terminado.",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
            ClienteApi.TerminarOrden(idOrden, Sesion.UsuarioActualID)
            ' The tickets for source "orden-produccion" are printed inside IntentarAccion, whose
            ' returned text is empty on success. A non-empty text is appended to the message and
            ' switches the icon to Warning, while the order stays finished.
            Dim mensajeImg = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeOrigen("orden-produccion", idOrden))
            MessageBox.Show("Orden terminada." & mensajeImg, Me.Text, MessageBoxButtons.OK,
                            If(mensajeImg = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una orden.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Only an order already in CANCELADA is rejected here. ABIERTA and TERMINADA orders go on
        ' to the reason check and the API call, whose result decides the outcome.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADA" Then
            MessageBox.Show("Esa orden ya esta cancelada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
            ClienteApi.CancelarOrden(idOrden, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            ' Unlike finishing an order, cancelling one prints no tickets.
            MessageBox.Show("Orden cancelada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
