''' <summary>
''' Vista de consulta y control de ordenes de taller: muestra las ordenes con
''' su ciclo de vida (abierta → asignada a servicio → aplicada u otro estado)
''' junto con las refacciones que se les han surtido al aplicarlas. Desde aqui
''' se aplica la orden (surtiendo refacciones del almacen y las cuentas por
''' pagar del servicio externo), se cambia su estatus (ej. "En servicio") o se
''' cancela por completo devolviendo todo.
''' </summary>
Public Class ConsultaOrdenesTallerForm

    ''' <summary>
    ''' Buttons built in Construir, one per non-final catalog status. ActualizarBotones enables or
    ''' disables them together, according to whether the selected order is still open.
    ''' </summary>
    Private ReadOnly botonesEstatus As New List(Of Button)
    ''' <summary>
    ''' Codes of the non-final statuses, filled in the same loop as the buttons. A selected order
    ''' counts as open only if its status text, with spaces turned into underscores, is in this
    ''' list. If the catalog cannot be read, the list stays empty and no order counts as open.
    ''' </summary>
    Private ReadOnly estatusAbiertos As New List(Of String)

    Public Sub New()
        Text = "Consulta de ordenes de taller"
        Width = 1500
        Height = 820
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1120, 640)
        ' Construir must run before Buscar, because Buscar reads the status combo and both date
        ' pickers. The theme is applied last so it reaches every control already added.
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim contenedor As New GroupBox() With {.Text = "Filtros y ciclo de la orden", .Left = 14, .Top = 10,
                                               .Width = 1452, .Height = 148,
                                               .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(contenedor)

        UiHelpers.AgregarCampo(contenedor, "Estatus", 14, 30, cboEstatus, 150, 24, 60, Nothing)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        ' "(todas)", "ABIERTAS" (cualquier estatus no final) y enseguida cada
        ' estatus del catalogo para que el filtro quede listo para
        ' seleccionarlo directamente.
        cboEstatus.Items.Add("(todas)")
        cboEstatus.Items.Add("ABIERTAS")
        Try
            ' On any failure reading the catalog, the combo falls back to three fixed codes, so
            ' the filter stays usable without the server list.
            For Each filaEst As DataRow In ClienteApi.ObtenerEstatusOrdenTaller(True).Rows
                cboEstatus.Items.Add(filaEst("codigo").ToString())
            Next
        Catch
            cboEstatus.Items.AddRange({"ABIERTA", "APLICADA", "CANCELADA"})
        End Try
        ' Index 0 is "(todas)", so the first search does not filter by status.
        cboEstatus.SelectedIndex = 0
        UiHelpers.AgregarCampo(contenedor, "Desde", 260, 30, dtpDesde, 130, 24, 55, Nothing)
        ' The default range is the last three months. For example, if today were the 15th of one
        ' month, the search would start on the 15th three months earlier.
        dtpDesde.Value = Date.Today.AddMonths(-3)
        UiHelpers.AgregarCampo(contenedor, "Hasta", 470, 30, dtpHasta, 130, 24, 55, Nothing)
        dtpHasta.Value = Date.Today

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 670, .Top = 28, .Width = 110, .Height = 28}
        AddHandler btnBuscar.Click, Sub() Buscar()
        contenedor.Controls.Add(btnBuscar)

        ' El cambio de estatus se hace con botones; los siguientes estados se
        ' toman del catalogo (es_final = Si los omite).
        Dim xb As Integer = 14
        ' The catalog is read a second time here. If it fails part way through, the buttons added
        ' before the failure remain, and the error label is drawn over the same row.
        Try
            For Each filaEst As DataRow In ClienteApi.ObtenerEstatusOrdenTaller(True).Rows
                ' Only the exact text "Si" marks a status as final; any other value creates a
                ' button.
                If filaEst("es_final").ToString() = "Si" Then Continue For
                ' Declared inside the loop, so each button's lambda captures its own code rather
                ' than the last one read.
                Dim codEstatus As String = filaEst("codigo").ToString()
                Dim btn As New Button() With {.Text = filaEst("nombre").ToString(), .Left = xb, .Top = 100, .Width = 190, .Height = 28}
                AddHandler btn.Click, Sub() CambiarEstatus(codEstatus)
                contenedor.Controls.Add(btn)
                botonesEstatus.Add(btn)
                estatusAbiertos.Add(codEstatus)
                ' Each step is 190 px of width plus an 8 px gap. The third button therefore starts
                ' at 14 + 2 × 198 = 410.
                xb += 198
            Next
        Catch ex As Exception
            contenedor.Controls.Add(New Label() With {.Text = "No se pudo leer el catalogo de estados: " & ex.Message, .Left = 14, .Top = 104, .AutoSize = True, .ForeColor = Color.DarkRed})
        End Try

        ' Aplicar sits right after the last status button. If no buttons were created, xb is still
        ' 14 and it takes the first slot.
        btnAplicar.Left = xb : btnAplicar.Top = 100
        AddHandler btnAplicar.Click, AddressOf AplicarClick
        contenedor.Controls.Add(btnAplicar)

        btnCancelar.Left = 1240 : btnCancelar.Top = 28
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        ' Visibility depends on the permission, but ActualizarBotones still sets Enabled whether
        ' or not the button is shown.
        btnCancelar.Visible = Sesion.TienePermiso("logOrdenTallerCancelar")
        contenedor.Controls.Add(btnCancelar)

        grid.SetBounds(14, 166, 1452, 260)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(grid)
        ' SelectionChanged also fires when the DataSource is replaced, so the detail follows the
        ' grid after each search.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        Controls.Add(grid)

        Controls.Add(New Label() With {.Text = "Refacciones surtidas", .Left = 14, .Top = 434, .AutoSize = True, .Font = New Font(Font.FontFamily, 9, FontStyle.Bold)})
        gridDetalle.SetBounds(14, 458, 1452, 280)
        gridDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        PrepararGrid(gridDetalle)
        Controls.Add(gridDetalle)
    End Sub

    Private Shared Sub PrepararGrid(ByVal g As DataGridView)
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        ' Automatic sizing is off so the widths set by Configurar are not overridden.
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    Private Sub Buscar()
        ' With DropDownList, Text is the selected item. Only "(todas)" becomes Nothing; "ABIERTAS"
        ' and catalog codes are sent as-is.
        Dim estatus As String = If(cboEstatus.Text = "(todas)", Nothing, cboEstatus.Text)
        ' .Date strips the time from both pickers, so the range is by whole days.
        grid.DataSource = ClienteApi.ObtenerOrdenesTaller(Nothing, estatus, dtpDesde.Value.Date, dtpHasta.Value.Date)
        ' The id column is hidden but must stay in the data, because the detail loader and the
        ' three actions read it from the current row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Configurar(grid, "fecha", "Fecha", 140)
        Configurar(grid, "placa", "Vehiculo", 120)
        Configurar(grid, "chofer", "Chofer", 200)
        Configurar(grid, "kilometraje", "Kilometraje", 110)
        Configurar(grid, "descripcion_servicio", "Servicio", 340)
        Configurar(grid, "estatus", "Estatus", 170)
        Configurar(grid, "taller_externo", "Taller externo", 200)
        Configurar(grid, "costo_servicio_externo", "Costo externo", 110)
        Configurar(grid, "pedido", "Pedido", 80)
        Configurar(grid, "fecha_aplicacion", "Aplicada", 140)
        Configurar(grid, "observaciones", "Observaciones", 260)
        ' Formats are set after each binding because the columns are generated again every time
        ' DataSource is assigned.
        If grid.Columns.Contains("costo_servicio_externo") Then grid.Columns("costo_servicio_externo").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        If grid.Columns.Contains("kilometraje") Then grid.Columns("kilometraje").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        ' Reloading the detail after the reload keeps it matched to the order that is now selected,
        ' and clears it when no row is selected.
        CargarDetalle(grid, EventArgs.Empty)
        ActualizarBotones()
    End Sub

    ''' <summary>
    ''' Also called directly from Buscar, which passes the grid as sender and EventArgs.Empty.
    ''' </summary>
    Private Sub CargarDetalle(ByVal sender As Object, ByVal e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            gridDetalle.DataSource = Nothing
            ActualizarBotones()
            Return
        End If

        ' Assumes the order query always returns an id column.
        Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        gridDetalle.DataSource = ClienteApi.ObtenerDetalleOrdenTaller(idOrden)
        Configurar(gridDetalle, "renglon", "#", 50)
        Configurar(gridDetalle, "codigo_articulo", "Codigo", 140)
        Configurar(gridDetalle, "descripcion_articulo", "Refaccion", 450)
        Configurar(gridDetalle, "cantidad", "Cantidad", 110)
        Configurar(gridDetalle, "costo_unitario", "Costo", 110)
        Configurar(gridDetalle, "vida_util", "Vida util", 90)
        Configurar(gridDetalle, "posicion_vehiculo", "Posicion en el vehiculo", 300)
        ' Only quantity and unit cost get the numeric grid format; the other detail columns keep
        ' the default.
        For Each columna As String In {"cantidad", "costo_unitario"}
            If gridDetalle.Columns.Contains(columna) Then gridDetalle.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next
        ActualizarBotones()
    End Sub

    ''' <summary>
    ''' Missing columns are skipped silently, so a query that drops a column does not throw here.
    ''' </summary>
    Private Sub Configurar(ByVal g As DataGridView, ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Function EstatusSeleccionado() As String
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return ""
        ' Display text is mapped to the catalog code form; for example "EN SERVICIO" becomes
        ' "EN_SERVICIO". A null cell yields "".
        Return If(grid.CurrentRow.Cells("estatus").Value?.ToString(), "").Replace(" ", "_")
    End Function

    Private Sub ActualizarBotones()
        Dim estatus As String = EstatusSeleccionado()
        Dim abierta As Boolean = estatusAbiertos.Contains(estatus)
        ' Cancelling is allowed for open orders and for applied ones. Any other status, such as
        ' CANCELADA, disables every action button.
        btnCancelar.Enabled = abierta OrElse estatus = "APLICADA"
        btnAplicar.Enabled = abierta
        For Each btn In botonesEstatus
            btn.Enabled = abierta
        Next
    End Sub

    Private Sub CambiarEstatus(ByVal nuevoEstatus As String)
        ' No row selected means nothing to change.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Try
            ' No observation text is sent with a status change; the fourth argument is always "".
            ClienteApi.CambiarEstatusOrdenTaller(idOrden, nuevoEstatus, Sesion.UsuarioActualID, "")
            ' Reloading refreshes the row's status, which re-runs CargarDetalle and recalculates
            ' which buttons are enabled.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AplicarClick(ByVal sender As Object, ByVal e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim placa As String = If(grid.CurrentRow.Cells("placa").Value?.ToString(), "")
        ' The default button is No (Button2), so pressing Enter does not apply the order.
        Dim resp As DialogResult = MessageBox.Show(Me, "Vas a APLICAR la orden #" & idOrden & " (" & placa & ")." & vbCrLf & vbCrLf &
                                                   "Esto saca las refacciones del almacen y, si hay servicio externo, genera su cargo de Cuentas por pagar." &
                                                   vbCrLf & vbCrLf & "¿Continuar?",
                                                   Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If resp <> DialogResult.Yes Then Return
        Try
            ClienteApi.AplicarOrdenTaller(idOrden, Sesion.UsuarioActualID)
            ' Ticket printing is wrapped so that a failure there does not undo or hide the apply.
            ' The returned text is appended to the result message.
            Dim ticket As String = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeOrigen("orden-taller", idOrden))
            ' An empty ticket result shows an information icon; any other text switches to a
            ' warning icon.
            MessageBox.Show("Orden aplicada." & ticket, Text, MessageBoxButtons.OK, If(ticket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CancelarClick(ByVal sender As Object, ByVal e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The id, plate and service are read before the dialogs, while the row is still current.
        Dim idOrden As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim placa As String = If(grid.CurrentRow.Cells("placa").Value?.ToString(), "")
        Dim servicio As String = If(grid.CurrentRow.Cells("descripcion_servicio").Value?.ToString(), "")
        Dim resp As DialogResult = MessageBox.Show(Me, "Vas a CANCELAR la orden de taller #" & idOrden &
                                                   " (" & placa & " - " & servicio & ")." & vbCrLf & vbCrLf &
                                                   "Esto devuelve las refacciones al almacen y revierte el cargo de CxP del servicio externo, si lo hubo." &
                                                   vbCrLf & vbCrLf & "¿Continuar?",
                                                   Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        ' As with applying, the default answer is No.
        If resp <> DialogResult.Yes Then Return
        ' InputBox returns an empty string when the user closes or cancels it, so that is treated
        ' the same as a blank reason.
        Dim motivo As String = InputBox("Motivo de la cancelacion:", Text)
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Se necesita el motivo para cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The reason is sent with the current user. A failure shows the error message and
            ' leaves the grid as it was.
            ClienteApi.CancelarOrdenTaller(idOrden, Sesion.UsuarioActualID, motivo)
            MessageBox.Show("Orden cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The grid is reloaded only after a successful cancel, which updates the status and
            ' the detail.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
