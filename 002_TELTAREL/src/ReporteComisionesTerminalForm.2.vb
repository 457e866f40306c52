''' <summary>
''' Comisiones de terminal: en cada cobro con tarjeta, lo que realmente
''' deposita el banco y lo que se fue en comisiones + IVA.
''' </summary>
Public Class ReporteComisionesTerminalForm
    Inherits Form

    ''' <summary>
    ''' Each name in a VB As New declaration gets its own instance, so the two pickers are separate
    ''' controls that share the short date format.
    ''' </summary>
    Private ReadOnly dtpDesde, dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Each combo is a separate instance; all five are later made DropDownList, so the user can
    ''' only pick listed entries.
    ''' </summary>
    Private ReadOnly cboSucursal, cboCaja, cboFormaPago, cboCuenta, cboModo As New ComboBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblResumen As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}
    ''' <summary>
    ''' Bold font for header rows, kept between queries and rebuilt only when the grid font's name
    ''' or size changes; the old one is disposed before it is replaced.
    ''' </summary>
    Private fuenteNegrita As Font

    Public Sub New()
        Text = "Comisiones de terminal"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run first because it creates the combos and hooks the branch-change
        ' handler that CargarSucursales relies on.
        Construir()
        CargarSucursales()
        ' The first query runs when the window is first shown, with the default filters: the
        ' first of the current month through today, mode 0, and every other filter set to "(todas)".
        AddHandler Shown, AddressOf Consultar
        ' The theme is applied last, so every control built above already exists when it runs.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        ' Sizes are taken from the client area at construction, and anchoring stretches them after
        ' that; 128 is the height of the two filter rows plus the title.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 128)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim y = 32
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y, dtpDesde, 130, 24, 70, Nothing)
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 230, y, dtpHasta, 130, 24, 70, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Sucursal", 444, y, cboSucursal, 260, 24, 95, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' Any branch change rebuilds the register list for that branch, which also resets the
        ' register selection.
        AddHandler cboSucursal.SelectedIndexChanged, AddressOf CargarCajas

        Dim y2 = 72
        UiHelpers.AgregarCampo(grpFiltros, "Caja", 16, y2, cboCaja, 220, 24, 70, Nothing)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpFiltros, "Forma de pago", 320, y2, cboFormaPago, 200, 24, 95, Nothing)
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpFiltros, "Cuenta", 660, y2, cboCuenta, 240, 24, 70, Nothing)
        cboCuenta.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpFiltros, "Ver", 990, y2, cboModo, 260, 24, 70, Nothing)
        cboModo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Item order matters: Consultar sends SelectedIndex (0 to 3) to the API as the mode
        ' number, so inserting or reordering items changes which query runs.
        cboModo.Items.AddRange({"Pago completo con su desglose", "Solo los pagos", "Solo comisiones",
                                "Pagos que no pagaron comision"})
        cboModo.SelectedIndex = 0

        Dim btn = New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Both buttons are placed from the group's right edge: 265 and 137 leave room for two
        ' 120-pixel buttons with an 8-pixel gap between them.
        btn.Location = New Point(grpFiltros.Width - 265, y - 5)
        btn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btn.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btn)
        Dim btnImp = New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImp.Location = New Point(grpFiltros.Width - 137, y - 5)
        btnImp.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The lambda calls SubtituloActual at click time, so the printed subtitle shows the
        ' filters current then, not those of the last query.
        AddHandler btnImp.Click, Sub() modImpresionGrid.ImprimirGrid(grid, "Comisiones de terminal", SubtituloActual(), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImp)

        ' The grid starts 12 pixels below the filter box (12 + 128 = 140) and leaves 58 pixels at
        ' the bottom for the 40-pixel summary label.
        grid.SetBounds(16, 152, ClientSize.Width - 32, ClientSize.Height - 152 - 58)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        lblResumen.SetBounds(16, ClientSize.Height - 48, ClientSize.Width - 32, 40)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)
    End Sub

    Private Function SubtituloActual() As String
        Dim s = "Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) &
                " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha)
        ' Combos left at "(todas)" have a DBNull value and are skipped, so "Centro" plus one
        ' register gives "Del … al …   -   Centro   -   Caja 1"; the view mode is never added
        ' here.
        For Each cb In {cboSucursal, cboCaja, cboFormaPago, cboCuenta}
            If cb.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cb.SelectedValue) Then
                s &= "   -   " & cb.Text
            End If
        Next
        Return s
    End Function

    Private Sub CargarSucursales()
        Dim suc = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        ' A placeholder row with a DBNull id goes first, so the default selection means "no
        ' filter" and ValorCombo turns it into Nothing.
        Dim ft = suc.NewRow() : ft("id") = DBNull.Value : ft("nombre") = "(todas)"
        suc.Rows.InsertAt(ft, 0)
        cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id"
        cboSucursal.DataSource = suc

        Dim fpa = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True)
        ' A new typed table is built rather than inserting into the catalog; rows whose codigo is
        ' "EFE" are left out of the choices.
        Dim tFp As New DataTable
        tFp.Columns.Add("id", GetType(Integer)) : tFp.Columns.Add("nombre", GetType(String))
        tFp.Rows.Add(DBNull.Value, "(todas)")
        For Each r As DataRow In fpa.Rows
            If Convert.ToString(r("codigo")) = "EFE" Then Continue For
            tFp.Rows.Add(Convert.ToInt32(r("id")), CStr(r("nombre")))
        Next
        cboFormaPago.DisplayMember = "nombre" : cboFormaPago.ValueMember = "id"
        cboFormaPago.DataSource = tFp

        ' Cuenta: solo los bancos de la sucursal.
        Dim tBancos = ClienteApi.ObtenerBancosParaSucursal()
        ' Same DBNull "(todas)" placeholder at index 0 as for branches.
        Dim fb = tBancos.NewRow() : fb("id") = DBNull.Value : fb("nombre") = "(todas)"
        tBancos.Rows.InsertAt(fb, 0)
        cboCuenta.DisplayMember = "nombre" : cboCuenta.ValueMember = "id"
        cboCuenta.DataSource = tBancos

        ' Fills the register list for the starting branch; later branch changes reach CargarCajas
        ' through the handler set in Construir.
        CargarCajas()
    End Sub

    ''' <summary>
    ''' Reloads the full register catalog each time and filters it in memory; if the catalog has no
    ''' sucursal_id column, every register is listed whatever branch is chosen.
    ''' </summary>
    Private Sub CargarCajas()
        Dim cat = ClienteApi.ObtenerCatalogoGenerico("cat_cajas", True)
        Dim ft As New DataTable
        ft.Columns.Add("id", GetType(Integer)) : ft.Columns.Add("nombre", GetType(String))
        ft.Rows.Add(DBNull.Value, "(todas)")
        Dim sucId = ValorCombo(cboSucursal)
        For Each r As DataRow In cat.Rows
            ' With branch 3 selected, a register whose sucursal_id is 5 is skipped; with
            ' "(todas)", sucId has no value and every register stays.
            If sucId.HasValue AndAlso cat.Columns.Contains("sucursal_id") AndAlso
               Convert.ToInt32(r("sucursal_id")) <> sucId.Value Then Continue For
            ' The display name comes from descripcion when that column exists, otherwise from
            ' codigo.
            Dim nom = If(cat.Columns.Contains("descripcion"), CStr(r("descripcion")), CStr(r("codigo")))
            ft.Rows.Add(Convert.ToInt32(r("id")), nom)
        Next
        cboCaja.DisplayMember = "nombre" : cboCaja.ValueMember = "id"
        cboCaja.DataSource = ft
    End Sub

    ''' <summary>
    ''' Maps "no selection" and the DBNull placeholder to Nothing; a selected id of 7 comes back as
    ''' 7.
    ''' </summary>
    Private Function ValorCombo(cbo As ComboBox) As Integer?
        If cbo.SelectedValue Is Nothing OrElse IsDBNull(cbo.SelectedValue) Then Return Nothing
        Return CInt(cbo.SelectedValue)
    End Function

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim sucId = ValorCombo(cboSucursal)
        Dim tabla As DataTable
        Try
            ' Dates are cut to midnight with .Date, the mode is the combo index, and any filter
            ' left at "(todas)" is passed as Nothing.
            tabla = ClienteApi.ObtenerMovimientosTarjeta(
                dtpDesde.Value.Date, dtpHasta.Value.Date,
                cboModo.SelectedIndex, sucId,
                ValorCombo(cboCaja), ValorCombo(cboFormaPago), ValorCombo(cboCuenta))
        Catch ex As Exception
            ' On failure the method returns early, so the grid and summary keep the previous
            ' results.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Rebinding can regenerate the columns, so the headers, widths, formats and row styles
        ' below are reapplied after every query.
        grid.DataSource = tabla

        ' La columna de nivel no se muestra.
        If grid.Columns.Contains("nivel") Then grid.Columns("nivel").Visible = False

        ' ConfigurarColumna ignores names the result lacks, so a mode that returns fewer columns
        ' does not fail here.
        ConfigurarColumna("concepto", "Concepto", 330)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("caja", "Caja", 100)
        ConfigurarColumna("folio", "Folio", 110)
        ConfigurarColumna("forma_pago", "Forma de pago", 130)
        ConfigurarColumna("banco_emisor", "Banco emisor", 130)
        ConfigurarColumna("aprobacion", "Aprobacion", 150)
        ConfigurarColumna("cuenta_destino", "Deposita en", 160)
        ConfigurarColumna("afiliacion", "Afiliacion", 95)
        ConfigurarColumna("bruto", "Bruto", 105)
        ConfigurarColumna("comision", "Comision", 95)
        ConfigurarColumna("iva_comision", "IVA comision", 100)
        ConfigurarColumna("neto", "Neto al banco", 115)
        ConfigurarColumna("conciliado", "Concil.", 70)

        For Each nom In {"bruto", "comision", "iva_comision", "neto"}
            If grid.Columns.Contains(nom) Then
                grid.Columns(nom).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grid.Columns(nom).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            End If
        Next

        ' Desglose (nivel 1) oscurecido. La cabecera de cada cobro va en negrita.
        If fuenteNegrita Is Nothing OrElse fuenteNegrita.Name <> grid.Font.Name OrElse fuenteNegrita.Size <> grid.Font.Size Then
            fuenteNegrita?.Dispose()
            ' The bold font is derived from the grid's current font, so it follows theme or font
            ' changes.
            fuenteNegrita = New Font(grid.Font, FontStyle.Bold)
        End If
        For Each row As DataGridViewRow In grid.Rows
            ' Level 1 marks breakdown lines shown in gray; any other level is treated as a charge
            ' header and drawn in bold.
            If Convert.ToInt32(row.Cells("nivel").Value) = 1 Then
                row.DefaultCellStyle.ForeColor = Color.DimGray
                row.DefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)
            Else
                row.DefaultCellStyle.Font = fuenteNegrita
            End If
        Next

        ' Totales unicamente de la cabecera (nivel 0).
        Dim bruto As Decimal = 0
        Dim comision As Decimal = 0
        Dim ivaC As Decimal = 0
        Dim neto As Decimal = 0
        Dim cantidad As Integer = 0
        For Each r As DataRow In tabla.Rows
            ' Only level 0 rows count, so a charge shown with two breakdown lines adds its amounts
            ' once, not three times.
            If Convert.ToInt32(r("nivel")) <> 0 Then Continue For
            cantidad += 1
            bruto += Convert.ToDecimal(r("bruto"))
            comision += Convert.ToDecimal(r("comision"))
            ivaC += Convert.ToDecimal(r("iva_comision"))
            neto += Convert.ToDecimal(r("neto"))
        Next
        ' The summary ends with the chosen view mode, so the totals can be read against the filter
        ' that produced them.
        lblResumen.Text = cantidad & " cobro(s)   -   Bruto: $" & FormatoPos.Moneda(bruto) &
                          "   Comision: $" & FormatoPos.Moneda(comision) & " + IVA $" & FormatoPos.Moneda(ivaC) &
                          "   Neto al banco: $" & FormatoPos.Moneda(neto) &
                          "   -   " & cboModo.Text
    End Sub

    ''' <summary>
    ''' Sets the header and width only if the column exists in the current result.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
