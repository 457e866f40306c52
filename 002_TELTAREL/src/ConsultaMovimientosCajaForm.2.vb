''' <summary>
''' Consulta de movimientos de caja (Retiros, Depositos, Gastos, Pagos a proveedor) registrados
''' desde la ventana de caja, con totales de ingresos, egresos y neto.
''' </summary>
Public Class ConsultaMovimientosCajaForm
    Inherits Form

    ''' <summary>
    ''' Sucursal filter. Its list holds an id and a name, with id 0 meaning every branch the session
    ''' may see. Committing a change rebuilds the Caja list.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboTipo As New ComboBox()
    Private ReadOnly cboNaturaleza As New ComboBox()
    Private ReadOnly cboCaja As New ComboBox()
    ''' <summary>
    ''' Cash-register catalog, loaded from the API on the first CargarCajas call and reused after
    ''' that. It must supply "id", "descripcion" and "sucursal" columns.
    ''' </summary>
    Private cajasCatalogo As DataTable
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Recomputed on every Buscar from the rows that came back. It is anchored left and right so it
    ''' stretches with the form.
    ''' </summary>
    Private ReadOnly lblTotales As New Label()

    Public Sub New()
        Text = "Consulta de movimientos de caja"
        Width = 960
        Height = 640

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

        ' Order matters. CargarCajas reads the Sucursal selection, so branches load first. Buscar
        ' reads all combos, so it runs last. Without CargarTipos, cboTipo.Text would be empty and
        ' be sent as a type filter instead of Nothing.
        Construir()
        PanelModulo.MostrarResumen(grid, "tipo_movimiento", "importe")
        CargarSucursales()
        CargarCajas()
        ' SelectionChangeCommitted fires only on a user choice, so the DataSource assignments
        ' above do not re-enter CargarCajas. The grid keeps its old rows until Buscar runs again.
        AddHandler cboSucursal.SelectionChangeCommitted, Sub() CargarCajas()
        CargarTipos()
        ' The initial search uses the default window set in Construir: seven days before today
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
        dtpDesde.Value = DateTime.Today.AddDays(-7)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 205, .Top = 56, .Width = 50})
        dtpHasta.SetBounds(255, 53, 120, 24)
        dtpHasta.Value = DateTime.Today
        Controls.Add(dtpHasta)
        Dim btnBuscar = New Button() With {.Text = "Buscar", .Left = 395, .Top = 52, .Width = 100}
        AddHandler btnBuscar.Click, Sub() Buscar()
        Controls.Add(btnBuscar)
        lblTotales.SetBounds(290, 91, 650, 20)
        lblTotales.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotales)

        FiltrosColumna.Agregar(Me, grid, 20, 88, ("usuario", "Usuario"))
        grid.SetBounds(20, 120, 920, 470)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        ' Double-click and Enter (through GridKeyDown) share one handler. VerTicket never reads
        ' its EventArgs, so passing Nothing is fine.
        AddHandler grid.CellDoubleClick, AddressOf VerTicket
        AddHandler grid.KeyDown, AddressOf GridKeyDown
    End Sub

    ' La columna ocultable "documento_id" lleva el id del documento/ticket asociado
    ' (cobros, gastos, pagos a proveedor, etc.). Enter o doble clic muestran el
    ' ticket del documento en una ventana de solo lectura, fiel a ConstruirTextoTicket.
    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then VerTicket(sender, Nothing)
    End Sub

    Private Sub VerTicket(sender As Object, e As EventArgs)
        ' Enter and double-click both end here. The method does nothing if there is no current
        ' row, if the row is the blank new-row placeholder, or if the bound data has no
        ' "documento_id" column.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow OrElse Not grid.Columns.Contains("documento_id") Then Return
        Dim docId = grid.CurrentRow.Cells("documento_id").Value
        ' A null or DBNull id means the movement was recorded without a linked document.
        If docId Is Nothing OrElse IsDBNull(docId) Then
            MessageBox.Show("Este movimiento no tiene un documento/ticket asociado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim idDoc = Convert.ToInt64(docId)
        Dim texto As String
        Try
            ' An exception while building the ticket text is shown as a warning, and no window
            ' opens.
            texto = ClienteApi.ConstruirTextoTicket(idDoc, Nothing, False)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Using disposes the modal viewer once the user closes it.
        Using ventana As New Form()
            ventana.Text = "Ticket"
            ventana.Width = 420
            ventana.Height = 600
            ventana.StartPosition = FormStartPosition.CenterParent
            Dim visor As New TextBox() With {.Multiline = True}
            visor.ReadOnly = True
            visor.ScrollBars = ScrollBars.Vertical
            visor.Dock = DockStyle.Fill
            ' A monospaced font keeps the fixed-width columns of the ticket text aligned.
            visor.Font = New Font(FontFamily.GenericMonospace, 10)
            ' A multiline TextBox breaks lines only on CR+LF, so line ends are normalized before
            ' display.
            visor.Text = texto.Replace(Environment.NewLine, vbCrLf)
            ventana.Controls.Add(visor)
            ventana.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CargarSucursales()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        ' Sentinel row with id 0. Buscar turns 0 into a null branch filter, and CargarCajas turns
        ' it into "no branch filter".
        dt.Rows.Add(0, "Todas (con acceso)")
        Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        For Each r As DataRow In catalogo.Rows
            ' Only branches the session is allowed to see are added, so "Todas (con acceso)"
            ' covers exactly this list.
            If Sesion.PuedeVerSucursal(r("id")) Then dt.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString)
        Next
        ' DataSource is assigned before ValueMember. Until ValueMember is set, SelectedValue can
        ' be a DataRowView, which is why callers test for that type before CInt.
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    ' "Caja" es el nombre del punto de venta (cajas.descripcion) y el combo filtra por la
    ' sucursal elegida.
    Private Sub CargarCajas()
        If cajasCatalogo Is Nothing Then
            cajasCatalogo = ClienteApi.ObtenerCajasCatalogo()
        End If
        ' Cajas are matched on the branch name shown in the combo, not its id. An empty filter
        ' keeps every caja. For example, choosing branch "Centro" keeps cajas whose "sucursal"
        ' column reads "centro" in any letter case.
        Dim filtroSucursal As String = If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView OrElse CInt(cboSucursal.SelectedValue) = 0, "", cboSucursal.Text)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        ' With sentinel id 0, Buscar sends no caja filter.
        dt.Rows.Add(0, "(todas)")
        For Each r As DataRow In cajasCatalogo.Rows
            If filtroSucursal = "" OrElse String.Equals(r("sucursal").ToString(), filtroSucursal, StringComparison.OrdinalIgnoreCase) Then
                dt.Rows.Add(Convert.ToInt32(r("id")), r("descripcion").ToString)
            End If
        Next
        ' Rebinding replaces the list, so a caja chosen under the previous branch is not kept.
        cboCaja.DataSource = dt
        cboCaja.DisplayMember = "nombre"
        cboCaja.ValueMember = "id"
    End Sub

    Private Sub CargarTipos()
        cboTipo.Items.Add("(todos)")
        ' These literal codes are sent unchanged as the type filter.
        cboTipo.Items.AddRange(New Object() {"FONDO_INICIAL", "VENTA_EFECTIVO", "COBRO_EFECTIVO", "DEPOSITO", "RETIRO", "GASTO", "PAGO_CXP", "TRASPASO", "LIQUIDACION_CAJA", "CANCELACION_EFECTIVO"})
        cboTipo.SelectedIndex = 0
    End Sub

    Private Sub Buscar()
        ' Id 0, or a selection that is not ready yet, becomes "all branches".
        Dim sucursalId As Integer = If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView, 0, CInt(cboSucursal.SelectedValue))
        Dim tipo = If(cboTipo.Text = "(todos)", Nothing, cboTipo.Text)
        Dim naturaleza = If(cboNaturaleza.Text = "(todas)", Nothing, cboNaturaleza.Text)
        Dim cajaId As Integer = If(cboCaja.SelectedValue Is Nothing OrElse TypeOf cboCaja.SelectedValue Is DataRowView, 0, CInt(cboCaja.SelectedValue))
        ' Only the date parts of the pickers are sent. The zero ids become null, so the API
        ' applies no branch or caja filter.
        Dim dt = ClienteApi.ObtenerMovimientosCaja(If(sucursalId > 0, CType(sucursalId, Integer?), Nothing), tipo, naturaleza, dtpDesde.Value.Date, dtpHasta.Value.Date, If(cajaId > 0, CType(cajaId, Integer?), Nothing))
        ' Binding a new DataTable regenerates the columns, so headers, widths, hidden state and
        ' alignment are reapplied after every search.
        grid.DataSource = dt
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("sucursal", "Sucursal", 120)
        ConfigurarColumna("caja", "Caja", 110)
        ConfigurarColumna("tipo_movimiento", "Tipo", 130)
        ConfigurarColumna("naturaleza", "Naturaleza", 85)
        ConfigurarColumna("importe", "Importe", 95)
        ConfigurarColumna("concepto", "Concepto", 180)
        ConfigurarColumna("usuario", "Usuario", 110)
        ConfigurarColumna("folio", "Folio doc.", 80)
        ' Hidden but kept in the grid, because VerTicket reads the document id from this column.
        If grid.Columns.Contains("documento_id") Then grid.Columns("documento_id").Visible = False
        If grid.Columns.Contains("importe") Then grid.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Totals are taken from the returned rows, so "importe" must be a non-null Decimal. Rows
        ' whose naturaleza is neither INGRESO nor EGRESO are counted but not summed. Example:
        ' INGRESO 500, EGRESO 120 and EGRESO 30 give Ingresos 500, Egresos 150 and Neto 350.
        Dim ingresos = dt.AsEnumerable().Where(Function(r) r.Field(Of String)("naturaleza") = "INGRESO").Sum(Function(r) r.Field(Of Decimal)("importe"))
        Dim egresos = dt.AsEnumerable().Where(Function(r) r.Field(Of String)("naturaleza") = "EGRESO").Sum(Function(r) r.Field(Of Decimal)("importe"))
        lblTotales.Text = dt.Rows.Count.ToString("#,0", FormatoPos.Proveedor) & " movimientos · Ingresos " & FormatoPos.Moneda(ingresos) & " · Egresos " & FormatoPos.Moneda(egresos) & " · Neto " & FormatoPos.Moneda(ingresos - egresos)
    End Sub

    ''' <summary>
    ''' Columns missing from the result are skipped, so this is safe to call for "sucursal" or any
    ''' other optional field.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
