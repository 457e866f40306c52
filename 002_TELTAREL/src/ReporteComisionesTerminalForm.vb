' Reporte de comisiones que cobra la terminal bancaria, a nivel transaccion.
' Cada cobro con tarjeta genera, ademas del pago al negocio (bruto), el cargo de la terminal:
' comision + IVA. El bruto se CONSERVA como referencia, no se omite.
' Los datos vienen del servidor.
' Cuatro vistas: pago completo con su desglose, solo los pagos, solo comisiones
' o pagos que no pagaron comision.
Public Class ReporteComisionesTerminalForm
    Inherits Form

    ''' <summary>
    ''' The default range runs from the first day of the current month to today. Consultar sends
    ''' only the date part of both values.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Each filter combo lists a "(todas)" row with a DBNull id first. ValorCombo turns that row
    ''' into Nothing, so no value goes to the server for that filter.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly cboCaja As New ComboBox
    Private ReadOnly cboFormaPago As New ComboBox
    Private ReadOnly cboCuenta As New ComboBox
    Private ReadOnly cboModo As New ComboBox
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblResumen As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}
    ''' <summary>
    ''' Consultar creates this font the first time it needs it. Every non-reference row then shares
    ''' the same instance, and the Disposed handler releases it because the form created it.
    ''' </summary>
    Private fuenteNegrita As Font

    Public Sub New()
        Text = "Comisiones de terminal"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarSucursales()
        ' Runs one query when the window is first shown, with the default filters. It
        ' must follow Construir and CargarSucursales, because it reads the combos those fill.
        AddHandler Shown, Sub() Consultar(Nothing, EventArgs.Empty)
        AddHandler Disposed, Sub() If fuenteNegrita IsNot Nothing Then fuenteNegrita.Dispose()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        ' Sizes come from ClientSize at construction time. After that, the anchors make the filter
        ' box, grid and summary label stretch when the window is resized.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 128)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)
        Dim y0 As Integer = 32
        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, y0, dtpDesde, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' For example, if today is the 15th of a month, the query covers the 1st through the 15th.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 230, y0, dtpHasta, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grpFiltros, "Sucursal", 444, y0, cboSucursal, 260, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' Any change of branch reloads the Caja list. A caja chosen earlier is lost when the combo
        ' is rebound.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarCajas()
        ' Segunda fila del filtro: cajas y medios de pago concretos que cobran con tarjeta.
        ' Los combos se cargan en CargarSucursales, desde el listado generico del servidor.
        Dim y1 As Integer = 72
        UiHelpers.AgregarCampo(grpFiltros, "Caja", 16, y1, cboCaja, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpFiltros, "Forma de pago", 320, y1, cboFormaPago, 200, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList
        ' Cuenta bancaria a la que deposita la terminal.
        UiHelpers.AgregarCampo(grpFiltros, "Cuenta", 660, y1, cboCuenta, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboCuenta.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpFiltros, "Ver", 990, y1, cboModo, 260, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboModo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The position of each item matters: Consultar sends SelectedIndex (0 to 3) to the server
        ' as the view mode, so reordering these entries changes what is requested.
        cboModo.Items.AddRange({"Pago completo con su desglose",
                                "Solo los pagos",
                                "Solo comisiones",
                                "Pagos que no pagaron comision"})
        cboModo.SelectedIndex = 0

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Both buttons sit a fixed distance from the group's right edge and are anchored right.
        ' Consultar spans width-265 to width-145 and Imprimir spans width-137 to width-17, which
        ' leaves an 8-pixel gap between them.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, y0 - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)
        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, y0 - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The subtitle is built when the button is clicked, so the printout shows the filters as
        ' they are at that moment. The rows printed are whatever the grid holds.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Comisiones de terminal", SubtituloActual(), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The grid stops 58 pixels above the bottom edge. The summary label fills from 48 to 8
        ' pixels above that edge, leaving a 10-pixel gap.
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

    ' Texto descriptivo para el encabezado impreso: periodo y filtros activos.
    Private Function SubtituloActual() As String
        Dim s As String = "Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) &
                          " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha)
        ' Only combos with a real id selected add their displayed text. Any filter left on
        ' "(todas)" is left out of the subtitle.
        For Each cbo In {cboSucursal, cboCaja, cboFormaPago, cboCuenta}
            If cbo.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cbo.SelectedValue) Then
                s &= "   -   " & cbo.Text
            End If
        Next
        Return s
    End Function

    Private Sub CargarSucursales()
        ' The catalog table must expose "id" and "nombre" columns, and "id" must accept DBNull,
        ' because the "(todas)" row is inserted into the server's own table at index 0.
        Dim dtSust As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        Dim filaTodas As DataRow = dtSust.NewRow()
        filaTodas("id") = DBNull.Value
        filaTodas("nombre") = "(todas)"
        dtSust.Rows.InsertAt(filaTodas, 0)
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
        cboSucursal.DataSource = dtSust

        ' Combos del segundo renglon: mismo patron del catalogo generico del servidor
        ' (cat_formas_pago y cat_cajas). Se excluye el EFECTIVO, que no cobra con tarjeta.
        ' Las cajas se reacotan a la sucursal elegida en CargarCajas.
        Dim dtFp As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True)
        ' Here a fresh two-column table is built instead of inserting a row, so the combo sees
        ' only id and nombre. The excluded code is matched against the "codigo" column as text.
        Dim dtFpC As New DataTable
        dtFpC.Columns.Add("id", GetType(Integer))
        dtFpC.Columns.Add("nombre", GetType(String))
        dtFpC.Rows.Add(DBNull.Value, "(todas)")
        For Each p As DataRow In dtFp.Rows
            If Convert.ToString(p("codigo")) <> "EFE" Then
                dtFpC.Rows.Add(Convert.ToInt32(p("id")), CStr(p("nombre")))
            End If
        Next
        cboFormaPago.DisplayMember = "nombre"
        cboFormaPago.ValueMember = "id"
        cboFormaPago.DataSource = dtFpC

        ' Cuenta bancaria donde la terminal deposita el cobro.
        Dim dtBa As DataTable = ClienteApi.ObtenerBancosParaSucursal()
        ' Same pattern as the branch combo: a null-id "(todas)" row is placed first in the table
        ' the server returned.
        Dim filaBaTodas As DataRow = dtBa.NewRow()
        filaBaTodas("id") = DBNull.Value
        filaBaTodas("nombre") = "(todas)"
        dtBa.Rows.InsertAt(filaBaTodas, 0)
        cboCuenta.DisplayMember = "nombre"
        cboCuenta.ValueMember = "id"
        cboCuenta.DataSource = dtBa

        ' This runs last, after the branch combo is bound, because CargarCajas reads the branch
        ' selection. With "(todas)" selected, every caja is listed.
        CargarCajas()
    End Sub

    ' Llena el combo "Caja" con las cajas de la sucursal seleccionada (todas al inicio).
    Private Sub CargarCajas()
        ' The full caja catalog is fetched from the server again on every call. Filtering happens
        ' here on the client.
        Dim dtCa As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_cajas", True)
        Dim dtC As New DataTable
        dtC.Columns.Add("id", GetType(Integer))
        dtC.Columns.Add("nombre", GetType(String))
        dtC.Rows.Add(DBNull.Value, "(todas)")
        ' The value is Nothing when nothing is selected or when "(todas)" is selected; otherwise
        ' it is the branch id.
        Dim suc As Integer? = If(cboSucursal.SelectedValue IsNot Nothing AndAlso
                                 Not IsDBNull(cboSucursal.SelectedValue),
                                 New Integer?(CInt(cboSucursal.SelectedValue)), Nothing)
        For Each fila As DataRow In dtCa.Rows
            ' The caja list is narrowed only when a branch is chosen and the catalog has a
            ' "sucursal_id" column. Otherwise every caja stays in the list.
            If suc IsNot Nothing AndAlso dtCa.Columns.Contains("sucursal_id") Then
                If Convert.ToInt32(fila("sucursal_id")) <> suc.Value Then Continue For
            End If
            ' The label uses "descripcion" when the catalog has that column and falls back to
            ' "codigo" when it does not.
            Dim nom As String = If(dtCa.Columns.Contains("descripcion"),
                                   CStr(fila("descripcion")), CStr(fila("codigo")))
            dtC.Rows.Add(Convert.ToInt32(fila("id")), nom)
        Next
        cboCaja.DisplayMember = "nombre"
        cboCaja.ValueMember = "id"
        cboCaja.DataSource = dtC
    End Sub

    ''' <summary>
    ''' Returns the selected id as a nullable integer. It returns Nothing both for no selection and
    ''' for the DBNull "(todas)" row.
    ''' </summary>
    Private Function ValorCombo(cbo As ComboBox) As Integer?
        If cbo.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cbo.SelectedValue) Then
            Return CInt(cbo.SelectedValue)
        End If
        Return Nothing
    End Function

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim sucursal As Integer? = ValorCombo(cboSucursal)
        Dim dt As DataTable
        Try
            ' If the call fails, the error is shown and the method returns. The grid and summary
            ' keep the previous results.
            dt = ClienteApi.ObtenerMovimientosTarjeta(
                dtpDesde.Value.Date, dtpHasta.Value.Date, cboModo.SelectedIndex,
                sucursal, ValorCombo(cboCaja),
                ValorCombo(cboFormaPago), ValorCombo(cboCuenta))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Binding a new table rebuilds the columns, which is why headers, widths and formats are
        ' applied again after every query.
        grid.DataSource = dt
        ' The "nivel" column is hidden but stays in the data, because the styling and totals below
        ' read it.
        If grid.Columns.Contains("nivel") Then grid.Columns("nivel").Visible = False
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
        For Each col In {"bruto", "comision", "iva_comision", "neto"}
            If grid.Columns.Contains(col) Then
                grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            End If
        Next
        ' Rows with nivel 1 are drawn grey on a light background. Every other row gets the shared
        ' bold font.
        For Each fila As DataGridViewRow In grid.Rows
            If Convert.ToInt32(fila.Cells("nivel").Value) = 1 Then
                ' Bruto (pago al negocio): se conserva pero se muestra como referencia.
                fila.DefaultCellStyle.ForeColor = Color.DimGray
                fila.DefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)
            Else
                If fuenteNegrita Is Nothing Then fuenteNegrita = New Font(grid.Font, FontStyle.Bold)
                fila.DefaultCellStyle.Font = fuenteNegrita
            End If
        Next
        ' Resumen: totales de cobros (nivel 0).
        Dim tb As Decimal = 0D, tc As Decimal = 0D, ti As Decimal = 0D, tn As Decimal = 0D, nope As Integer = 0
        For Each fila As DataRow In dt.Rows
            If Convert.ToInt32(fila("nivel")) = 0 Then
                nope += 1
                tb += Convert.ToDecimal(fila("bruto"))
                tc += Convert.ToDecimal(fila("comision"))
                ti += Convert.ToDecimal(fila("iva_comision"))
                tn += Convert.ToDecimal(fila("neto"))
            End If
        Next
        ' The summary ends with the selected view's text, so the totals are read against the mode
        ' that produced them.
        lblResumen.Text = nope & " cobro(s)   -   Bruto: $" & FormatoPos.Moneda(tb) &
            "   Comision: $" & FormatoPos.Moneda(tc) & " + IVA $" & FormatoPos.Moneda(ti) &
            "   Neto al banco: $" & FormatoPos.Moneda(tn) &
            "   -   " & cboModo.Text
    End Sub

    ''' <summary>
    ''' Columns that the current view does not return are skipped without error, so each mode can
    ''' return a different set of columns.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
