''' <summary>
''' Windows Forms query screen for cash-register movements, filtered by branch, movement type,
''' direction (INGRESO/EGRESO), register and date range, with results in a read-only grid and
''' income, expense and net totals above it. The constructor builds the controls, loads branches,
''' then registers for the selected branch, then types, and only then runs a first search, because
''' CargarCajas reads the branch combo and Buscar reads every filter. The register catalog is
''' fetched once and kept in cajasCatalogo, so a branch change only refilters it. Double-click or
''' Enter on a row shows the linked document's ticket text in a modal window.
''' </summary>
Public Class ConsultaMovimientosCajaForm : Inherits Form

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboTipo As New ComboBox()
    Private ReadOnly cboNaturaleza As New ComboBox()
    Private ReadOnly cboCaja As New ComboBox()
    ''' <summary>
    ''' Register catalog, fetched on the first CargarCajas call and reused on every later branch
    ''' change without asking the API again.
    ''' </summary>
    Private cajasCatalogo As DataTable
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTotales As New Label()

    Public Sub New()
        Text = "Consulta de movimientos de caja"
        Width = 960
        Height = 640

        ' Columnas visibles y opcionales del selector de columnas de la grilla.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 110),
            SelectorColumnasGrid.ColumnaVisible("tipo_movimiento", "Tipo", 130),
            SelectorColumnasGrid.ColumnaVisible("naturaleza", "Naturaleza", 85),
            SelectorColumnasGrid.ColumnaVisible("importe", "Importe", 95),
            SelectorColumnasGrid.ColumnaVisible("concepto", "Concepto", 180),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Usuario", 110),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio doc.", 80),
            SelectorColumnasGrid.ColumnaOpcional("sucursal", "Sucursal", 120))

        Construir()
        PanelModulo.MostrarResumen(grid, "tipo_movimiento", "importe")
        CargarSucursales()
        CargarCajas()
        ' SelectionChangeCommitted fires only when the user picks a branch, so binding the branch
        ' list does not reload registers; picking a branch refreshes the register list but does
        ' not rerun the search.
        AddHandler cboSucursal.SelectionChangeCommitted, Sub() CargarCajas()
        CargarTipos()
        ' First search uses the defaults: every filter at its "all" entry and the last seven days
        ' through today.
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Sucursal", 20, 20, cboSucursal, 185, 24, 65, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        UiHelpers.AgregarCampo(Me, "Tipo", 280, 20, cboTipo, 170, 24, 40, Nothing)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList

        Controls.Add(New Label() With {.Text = "Naturaleza", .Left = 500, .Top = 20, .Width = 70})
        cboNaturaleza.SetBounds(575, 17, 130, 24)
        cboNaturaleza.DropDownStyle = ComboBoxStyle.DropDownList
        cboNaturaleza.Items.AddRange(New Object() {"(todas)", "INGRESO", "EGRESO"})
        cboNaturaleza.SelectedIndex = 0
        Controls.Add(cboNaturaleza)

        Controls.Add(New Label() With {.Text = "Caja", .Left = 720, .Top = 20, .Width = 40})
        cboCaja.SetBounds(762, 17, 178, 24)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboCaja)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 20, .Top = 56, .Width = 50})
        dtpDesde.SetBounds(70, 53, 120, 24)
        ' Default range covers the week before today; Buscar drops the time part of both pickers.
        dtpDesde.Value = Date.Today.AddDays(-7)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 205, .Top = 56, .Width = 50})
        dtpHasta.SetBounds(255, 53, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 395, .Top = 52, .Width = 100}
        AddHandler btnBuscar.Click, Sub() Buscar()
        Controls.Add(btnBuscar)

        ' Resumen de totales arriba de la grilla.
        lblTotales.SetBounds(290, 91, 650, 20)
        ' Anchored left and right so the totals line stretches with the form width.
        lblTotales.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotales)

        ' Filtro por columna arriba de la grilla.
        FiltrosColumna.Agregar(Me, grid, 20, 88,
            ("usuario", "Usuario"))

        grid.SetBounds(20, 120, 920, 470)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        ' Doble-clic / Enter sobre un movimiento: si tiene documento asociado, se abre su ticket.
        AddHandler grid.CellDoubleClick, AddressOf VerTicket
        AddHandler grid.KeyDown, AddressOf GridKeyDown
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter passes no event args; VerTicket uses only the grid's current row.
        If e.KeyCode = Keys.Enter Then VerTicket(sender, Nothing)
    End Sub

    Private Sub VerTicket(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        ' Without a documento_id column in the result there is nothing to open, so the key or
        ' click is ignored.
        If Not grid.Columns.Contains("documento_id") Then Exit Sub

        Dim valor = grid.CurrentRow.Cells("documento_id").Value
        If valor Is Nothing OrElse IsDBNull(valor) Then
            MessageBox.Show("Este movimiento no tiene un documento/ticket asociado.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Convert.ToInt64 accepts the id whether the table column is Integer or Long.
        Dim idDocumento = Convert.ToInt64(valor)

        Dim texto As String
        ' A failure building the ticket text is shown as a warning and no ticket window opens.
        Try
            texto = ClienteApi.ConstruirTextoTicket(idDocumento, Nothing, False)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' ShowDialog does not dispose the form, so the Using block releases the ticket window and
        ' its textbox once it closes.
        Using ventana As New Form()
            ventana.Text = "Ticket"
            ventana.Width = 420
            ventana.Height = 600
            ventana.StartPosition = FormStartPosition.CenterParent

            Dim txt As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
            txt.Dock = DockStyle.Fill
            txt.Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 10)
            txt.Text = texto.Replace(Environment.NewLine, vbCrLf)
            ventana.Controls.Add(txt)

            ventana.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CargarSucursales()
        Dim dtSuc As New DataTable()
        dtSuc.Columns.Add("id", GetType(Integer))
        dtSuc.Columns.Add("nombre", GetType(String))
        ' Row with id 0 means every branch the user may see; Buscar turns 0 into no branch filter.
        dtSuc.Rows.Add(0, "Todas (con acceso)")
        Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        For Each row As DataRow In catalogo.Rows
            ' Only branches accepted by Sesion.PuedeVerSucursal are listed, so the dropdown never
            ' offers a branch outside the user's access.
            If Sesion.PuedeVerSucursal(row("id")) Then dtSuc.Rows.Add(Convert.ToInt32(row("id")), row("nombre").ToString())
        Next
        cboSucursal.DataSource = dtSuc
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub CargarCajas()
        If cajasCatalogo Is Nothing Then
            cajasCatalogo = ClienteApi.ObtenerCajasCatalogo()
        End If

        ' Registers are matched to the branch by name, not id, because catalog rows carry the
        ' branch name in "sucursal". An id of 0, no value, or a DataRowView (seen while binding
        ' before ValueMember applies) gives an empty name, meaning no filter; picking "Centro"
        ' keeps only rows whose sucursal equals "centro" ignoring case.
        Dim sucursalNombre As String = If(
            cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView OrElse CInt(cboSucursal.SelectedValue) = 0,
            "", cboSucursal.Text)

        Dim dtCaja As New DataTable()
        dtCaja.Columns.Add("id", GetType(Integer))
        dtCaja.Columns.Add("nombre", GetType(String))
        ' Id 0 stands for all registers; Buscar maps 0 to no register filter.
        dtCaja.Rows.Add(0, "(todas)")
        For Each row As DataRow In cajasCatalogo.Rows
            If sucursalNombre = "" OrElse String.Equals(row("sucursal").ToString(), sucursalNombre, StringComparison.OrdinalIgnoreCase) Then
                dtCaja.Rows.Add(Convert.ToInt32(row("id")), row("descripcion").ToString())
            End If
        Next

        ' Rebinding puts the selection back on the first row, "(todas)", so a register from the
        ' previous branch never stays selected.
        cboCaja.DataSource = dtCaja
        cboCaja.DisplayMember = "nombre"
        cboCaja.ValueMember = "id"
    End Sub

    Private Sub CargarTipos()
        cboTipo.Items.Add("(todos)")
        ' These strings are sent unchanged to the API as the type filter, so they must match its
        ' movement type codes.
        cboTipo.Items.AddRange(New Object() {
            "FONDO_INICIAL", "VENTA_EFECTIVO", "COBRO_EFECTIVO", "DEPOSITO",
            "RETIRO", "GASTO", "PAGO_CXP", "TRASPASO", "LIQUIDACION_CAJA",
            "CANCELACION_EFECTIVO"})
        cboTipo.SelectedIndex = 0
    End Sub

    Private Sub Buscar()
        ' Same guard as in CargarCajas: no value, a DataRowView or id 0 all end up as no branch
        ' filter.
        Dim sucursalId As Integer = If(
            cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView,
            0, CInt(cboSucursal.SelectedValue))
        ' Placeholder entries become Nothing so the API applies no type or direction filter.
        Dim tipo As String = If(cboTipo.Text = "(todos)", Nothing, cboTipo.Text)
        Dim naturaleza As String = If(cboNaturaleza.Text = "(todas)", Nothing, cboNaturaleza.Text)
        Dim cajaId As Integer = If(
            cboCaja.SelectedValue Is Nothing OrElse TypeOf cboCaja.SelectedValue Is DataRowView,
            0, CInt(cboCaja.SelectedValue))

        ' Only the date part of each picker is sent; the code does not check that Desde is on or
        ' before Hasta.
        Dim dt = ClienteApi.ObtenerMovimientosCaja(If(sucursalId > 0, sucursalId, CType(Nothing, Integer?)), tipo, naturaleza, dtpDesde.Value.Date, dtpHasta.Value.Date, If(cajaId > 0, cajaId, CType(Nothing, Integer?)))
        grid.DataSource = dt

        ' Binding a new DataTable regenerates the grid columns, so headers and widths are set
        ' again after every search; columns absent from the result are skipped.
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("sucursal", "Sucursal", 120)
        ConfigurarColumna("caja", "Caja", 110)
        ConfigurarColumna("tipo_movimiento", "Tipo", 130)
        ConfigurarColumna("naturaleza", "Naturaleza", 85)
        ConfigurarColumna("importe", "Importe", 95)
        ConfigurarColumna("concepto", "Concepto", 180)
        ConfigurarColumna("usuario", "Usuario", 110)
        ConfigurarColumna("folio", "Folio doc.", 80)
        ' documento_id stays in the grid, hidden, because VerTicket reads it from the current row.
        If grid.Columns.Contains("documento_id") Then grid.Columns("documento_id").Visible = False
        If grid.Columns.Contains("importe") Then grid.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Totales en el resumen, fuera de la grilla.
        Dim ingresos As Decimal = dt.AsEnumerable().Where(Function(r) r.Field(Of String)("naturaleza") = "INGRESO").Sum(Function(r) r.Field(Of Decimal)("importe"))
        Dim egresos As Decimal = dt.AsEnumerable().Where(Function(r) r.Field(Of String)("naturaleza") = "EGRESO").Sum(Function(r) r.Field(Of Decimal)("importe"))
        lblTotales.Text = dt.Rows.Count.ToString("#,0", FormatoPos.Proveedor) & " movimientos · " &
            "Ingresos " & FormatoPos.Moneda(ingresos) & " · Egresos " & FormatoPos.Moneda(egresos) &
            " · Neto " & FormatoPos.Moneda(ingresos - egresos)
    End Sub

    ''' <summary>
    ''' Helper that does nothing when the column is not in the current result, so optional columns
    ''' such as sucursal may be missing safely.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
