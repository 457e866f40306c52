''' <summary>
''' Consulta de las devoluciones de todas las cajas con opcion de cancelar
''' una devolucion (el motivo queda en la bitacora, la mercancia vuelve a
''' salir del almacen y el dinero se revierte).
''' </summary>
Public Class ConsultaDevolucionesVentaForm
    Inherits Form

    ''' <summary>
    ''' Lists the cash registers found in the loaded data, with "(todas)" always at index 0, so an
    ''' index above 0 means one register is chosen.
    ''' </summary>
    Private ReadOnly cboCaja As New ComboBox()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar devolución", .Width = 170, .Height = 30}
    ''' <summary>
    ''' Full result of the last query; Filtrar only lays a DataView over it, so changing the
    ''' register or status filter never calls the backend again. It stays Nothing until Buscar first
    ''' runs.
    ''' </summary>
    Private todas As DataTable

    ''' <summary>
    ''' Each tuple is (data column, header text, width in pixels); Filtrar reapplies header and
    ''' width to whichever of these columns the bound data contains.
    ''' </summary>
    Private Shared ReadOnly Columnas As (String, String, Integer)() = {
        ("fecha", "Fecha", 130), ("folio_texto", "Devolución", 90), ("ticket", "Ticket", 80),
        ("caja", "Caja", 60), ("cajero", "Cajero", 110), ("motivo", "Motivo", 200),
        ("cantidad", "Cantidad", 80), ("articulos", "Artículos", 260), ("importe", "Importe", 100),
        ("forma", "Forma", 80), ("estatus", "Estatus", 90), ("cliente", "Cliente", 140),
        ("sucursal", "Sucursal", 110)
    }

    Public Sub New()
        Text = "Devoluciones de las cajas"
        ' Caps the size at the screen's working area minus 10 pixels, so on a screen 1024 pixels
        ' wide the form is 1014 wide instead of 1200.
        Width = Math.Min(1200, Screen.PrimaryScreen.WorkingArea.Width - 10)
        Height = Math.Min(640, Screen.PrimaryScreen.WorkingArea.Height - 10)
        StartPosition = FormStartPosition.CenterParent

        SelectorColumnasGrid.Declarar(grid, Columnas.Select(
            Function(c) SelectorColumnasGrid.ColumnaVisible(c.Item1, c.Item2, c.Item3)).ToArray())
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "importe")
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox() With {.Text = "Consulta", .Left = 20, .Top = 10, .Width = 860, .Height = 58}
        filtros.Controls.Add(New Label() With {.Text = "Desde", .Left = 10, .Top = 25, .Width = 45})
        dtpDesde.SetBounds(55, 22, 150, 24)
        dtpDesde.Value = Date.Today.AddDays(-7)
        filtros.Controls.Add(dtpDesde)
        filtros.Controls.Add(New Label() With {.Text = "Hasta", .Left = 215, .Top = 25, .Width = 45})
        dtpHasta.SetBounds(260, 22, 150, 24)
        dtpHasta.Value = Date.Today
        filtros.Controls.Add(dtpHasta)
        filtros.Controls.Add(New Label() With {.Text = "Caja", .Left = 420, .Top = 25, .Width = 40})
        cboCaja.SetBounds(462, 22, 110, 24)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        filtros.Controls.Add(cboCaja)
        ' When FiltroSucursal.Llenar returns True the branch inserts the branch selector and every
        ' later control moves right by 240, so the Estatus label goes from 580 to 820 and the
        ' group box widens from 860 to 1100.
        Dim desplazoSucursal As Integer = 0
        If FiltroSucursal.Llenar(cboSucursal) Then
            desplazoSucursal = 240
            filtros.Width += desplazoSucursal
            filtros.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 580, .Top = 25, .Width = 60})
            cboSucursal.SetBounds(642, 22, 170, 24)
            filtros.Controls.Add(cboSucursal)
            ' A branch change requeries the backend, like the dates and the Buscar button, because
            ' the branch is a query parameter and not a local filter.
            AddHandler cboSucursal.SelectionChangeCommitted, Sub() Buscar()
        End If
        filtros.Controls.Add(New Label() With {.Text = "Estatus", .Left = 580 + desplazoSucursal, .Top = 25, .Width = 55})
        cboEstatus.SetBounds(636 + desplazoSucursal, 22, 120, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "Vigentes", "CANCELADO"})
        cboEstatus.SelectedIndex = 1
        AddHandler cboEstatus.SelectedIndexChanged, Sub() Filtrar()
        ' Register and status only refilter the loaded table, so they need no round trip.
        AddHandler cboCaja.SelectedIndexChanged, Sub() Filtrar()
        filtros.Controls.Add(cboEstatus)
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 765 + desplazoSucursal, .Top = 20, .Width = 80, .Height = 30}
        AddHandler btnBuscar.Click, Sub() Buscar()
        filtros.Controls.Add(btnBuscar)
        Controls.Add(filtros)

        ' Without the posCancelarDevolucion permission the cancel button is never added and the
        ' grid moves up into its place.
        Dim topeGrilla As Integer = filtros.Bottom + 6
        If Sesion.TienePermiso("posCancelarDevolucion") Then
            btnCancelar.SetBounds(20, filtros.Bottom + 6, 170, 30)
            AddHandler btnCancelar.Click, AddressOf CancelarClick
            Controls.Add(btnCancelar)
            topeGrilla = btnCancelar.Bottom + 6
        End If

        ' The grid fills the client area below the controls with a 20 pixel margin on each side
        ' and 40 at the bottom; its anchors make it grow with the form.
        grid.SetBounds(20, topeGrilla, ClientSize.Width - 40, ClientSize.Height - topeGrilla - 40)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Vuelve a traer las devoluciones del rango al backend (cambió
    ''' fechas o sucursal) y rellena el selector de cajas con las que
    ''' existen en los datos. Enseguida aplica los filtros (caja y estatus)
    ''' con <see cref="Filtrar"/>.
    ''' </summary>
    Private Sub Buscar()
        ' With no branch id the call passes 0 as the branch. Only the date part of each picker is
        ' sent.
        todas = ClienteApi.ConsultarDevolucionesVenta(dtpDesde.Value.Date, dtpHasta.Value.Date, FiltroSucursal.IdDe(cboSucursal).GetValueOrDefault())
        ' Keeps the register that was chosen so it can be restored if it still appears in the new
        ' results; otherwise the selection falls back to "(todas)".
        Dim caja = cboCaja.Text
        cboCaja.Items.Clear()
        cboCaja.Items.Add("(todas)")
        ' Empty register values are skipped, and the rest are deduplicated and sorted as text, so
        ' "10" comes before "2".
        For Each valor As String In todas.AsEnumerable().Select(Function(f) Convert.ToString(f("caja"))).Where(Function(x) x <> "").Distinct().OrderBy(Function(x) x)
            cboCaja.Items.Add(valor)
        Next
        Dim indice = cboCaja.Items.IndexOf(caja)
        cboCaja.SelectedIndex = If(indice >= 0, indice, 0)
        Filtrar()
    End Sub

    ''' <summary>
    ''' Aplica los filtros de caja y estatus sobre la tabla grande y habilita
    ''' el botón para cancelar solo si hay al menos una devolución mostrada.
    ''' </summary>
    Private Sub Filtrar()
        If todas Is Nothing Then Return
        Dim vista As New DataView(todas)
        Dim filtros As New List(Of String)
        ' Single quotes are doubled for the DataView expression, so register C'1 yields caja =
        ' 'C''1'.
        If cboCaja.SelectedIndex > 0 Then filtros.Add("caja = '" & cboCaja.Text.Replace("'", "''") & "'")
        If cboEstatus.Text = "Vigentes" Then filtros.Add("estatus <> 'CANCELADO'")
        If cboEstatus.Text = "CANCELADO" Then filtros.Add("estatus = 'CANCELADO'")
        ' With an empty list the filter is the empty string and every row shows; register 2 with
        ' "Vigentes" gives caja = '2' AND estatus <> 'CANCELADO'.
        vista.RowFilter = String.Join(" AND ", filtros)
        grid.DataSource = vista
        ' The id column stays in the data because CancelarClick reads it from the selected row; it
        ' is only hidden from view.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        For Each c In Columnas
            If grid.Columns.Contains(c.Item1) Then
                grid.Columns(c.Item1).HeaderText = c.Item2
                grid.Columns(c.Item1).Width = c.Item3
            End If
        Next
        ' The button is also updated when it was never placed on the form, and it does not depend
        ' on the selected row's status.
        btnCancelar.Enabled = vista.Count > 0
    End Sub

    ''' <summary>
    ''' Revisa que haya una devolución seleccionada y que no esté ya cancelada;
    ''' tras confirmar y pedir el motivo la cancela vía
    ''' <see cref="ClienteApi.CancelarDevolucionVenta"/> y vuelve a consultar.
    ''' </summary>
    Private Sub CancelarClick(sender As Object, e As EventArgs)
        ' CurrentRow is Nothing when the grid has no rows, and the TryCast then yields Nothing,
        ' which the next check catches.
        Dim devolucion = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        If devolucion Is Nothing Then
            MessageBox.Show("Selecciona la devolución que quieres cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim idMovimiento As Long = Convert.ToInt64(devolucion.Row("id"))
        Dim folio As String = Convert.ToString(devolucion.Row("folio_texto"))
        If Convert.ToString(devolucion.Row("estatus")) = "CANCELADO" Then
            MessageBox.Show("Esa devolución ya estaba cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The default button is No (Button2), so pressing Enter does not cancel the return.
        If MessageBox.Show("¿Cancelar la devolución " & folio & " del ticket " & Convert.ToString(devolucion.Row("ticket")) & " (caja " & Convert.ToString(devolucion.Row("caja")) & ") por " & FormatoPos.Moneda(Convert.ToDecimal(devolucion.Row("importe"))) & "?" & Environment.NewLine & Environment.NewLine & "La mercancía vuelve a salir del almacén y el dinero se revierte.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim motivo As String = InputBox("¿Por qué se cancela la devolución " & folio & "? (obligatorio, queda en la bitácora)", "Cancelar devolución")
        ' InputBox returns an empty string when the user presses Cancel, so closing the prompt is
        ' handled like a blank reason.
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Debes indicar un motivo para cancelar la devolución.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ClienteApi.CancelarDevolucionVenta(idMovimiento, motivo, Nothing)
            MessageBox.Show("Devolución cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' A new query after success shows the row's new status; on an exception the message is
            ' shown and the grid keeps its old data.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
