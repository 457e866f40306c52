' Shows a branch's general cash box. The user picks a branch and a period, and the form asks
' ClienteApi for that branch's cash box and current balance, then loads the account statement of
' the box's repository for the period into a read-only grid. The constructor's order matters:
' Construir creates the controls, CargarSucursales binds and preselects the branch (which can
' already trigger Buscar), and then Buscar runs explicitly. The grid's DataTable and its
' DefaultView drive the "Mostrando" count and the period totals. A ListChanged handler is kept on
' the current table only, so local filters and row changes refresh those labels.
Imports System.ComponentModel

Public Class CajaGeneralForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly lblCaja As New Label()
    Private ReadOnly lblSaldo As New Label()
    Private ReadOnly lblMostrando As New Label()
    Private ReadOnly lblResumen As New Label()
    Private ReadOnly grid As New DataGridView()
    ' DataTables de los que ya escuchamos cambios.
    Private ReadOnly conteoLigado As New HashSet(Of DataTable)
    ''' <summary>
    ''' Kept in a field so the same delegate can be removed from the previous table's view before
    ''' the next table is hooked.
    ''' </summary>
    Private conteoHandler As ListChangedEventHandler

    Public Sub New()
        Text = "Caja general de la sucursal"
        Width = 1500 : Height = 880
        MinimumSize = New Size(1100, 600)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CargarSucursales()
        Buscar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim gFiltros As New GroupBox() With {.Text = "Que se esta viendo", .Left = 20, .Top = 15, .Width = 700, .Height = 90, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(gFiltros)
        UiHelpers.AgregarCampo(gFiltros, "Sucursal", 20, 30, cboSucursal, 250, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' Changing the branch reloads at once, while date changes only take effect through the
        ' Buscar button.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Buscar()

        UiHelpers.AgregarCampo(gFiltros, "Desde", 350, 30, dtpDesde, 120, 24, 45, Nothing)
        ' The default period is the last 30 days up to today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        UiHelpers.AgregarCampo(gFiltros, "Hasta", 530, 30, dtpHasta, 120, 24, 45, Nothing)
        dtpHasta.Value = Date.Today

        Dim btn As New Button() With {.Text = "Buscar", .Left = 20, .Top = 58, .Width = 100}
        AddHandler btn.Click, Sub() Buscar()
        gFiltros.Controls.Add(btn)

        FiltrosColumna.Agregar(gFiltros, grid, 140, 60, ("usuario", "Usuario"))

        Dim gCaja As New GroupBox() With {.Text = "Efectivo en la caja general", .Left = 740, .Top = 15, .Width = 720, .Height = 90, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gCaja)
        lblCaja.SetBounds(20, 26, 660, 20)
        gCaja.Controls.Add(lblCaja)
        lblSaldo.SetBounds(20, 48, 660, 32)
        lblSaldo.Font = New Font(lblSaldo.Font.FontFamily, 16, FontStyle.Bold)
        gCaja.Controls.Add(lblSaldo)

        lblMostrando.SetBounds(20, 115, 600, 20)
        lblMostrando.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(lblMostrando)
        lblResumen.SetBounds(640, 115, 820, 20)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)

        grid.SetBounds(20, 142, 1440, 660)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarSucursales()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        ' Only branches that Sesion allows are added, so the combo can end up empty, and then
        ' Buscar never gets a value.
        For Each row As DataRow In ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True).Rows
            If Sesion.PuedeVerSucursal(row("id")) Then dt.Rows.Add(Convert.ToInt32(row("id")), row("nombre").ToString())
        Next
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
        ' The main branch is preselected when it is in the list; otherwise the selection is
        ' whatever the binding left.
        For i = 0 To dt.Rows.Count - 1
            If Convert.ToInt32(dt.Rows(i)("id")) = Sesion.SucursalPrincipalID Then
                cboSucursal.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Private Sub Buscar()
        If cboSucursal.SelectedValue Is Nothing Then Exit Sub
        ' While the DataSource is being bound and ValueMember is not yet set, SelectedValue can be
        ' a DataRowView instead of the id, so these events are ignored.
        If TypeOf cboSucursal.SelectedValue Is DataRowView Then Exit Sub
        Dim sucursalId As Integer = CInt(cboSucursal.SelectedValue)

        Try
            Dim caja = ClienteApi.ObtenerCajaGeneral(sucursalId)
            ' With no cash box, the API message goes into lblCaja and every other label and the
            ' grid are cleared, so nothing from the previous branch stays visible.
            If Not caja.Encontrada Then
                lblCaja.Text = caja.Mensaje : lblSaldo.Text = "" : lblMostrando.Text = "" : lblResumen.Text = ""
                grid.DataSource = Nothing
                Exit Sub
            End If

            lblCaja.Text = caja.Nombre
            lblSaldo.Text = FormatoPos.Moneda(caja.Saldo)

            ' El estado de cuenta del repositorio de la caja en el periodo elegido.
            Dim dt = ClienteApi.ObtenerEstadoCuenta(caja.RepositorioId, dtpDesde.Value.Date, dtpHasta.Value.Date)
            grid.DataSource = dt
            FormatearGrid()
            ' Runs after binding and formatting, so the counts describe the table the grid is
            ' showing now.
            ActualizarConteos(dt)
        Catch ex As Exception
            ' Any failure in the API calls only shows a warning; labels already set in this call
            ' keep their new text, and the grid keeps its previous table.
            MessageBox.Show("No se pudo leer la caja general: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Renames and sizes only the columns it knows about; each one is checked first, so a statement
    ''' without some column still formats the rest.
    ''' </summary>
    Private Sub FormatearGrid()
        If grid.Columns.Count = 0 Then Exit Sub
        Dim encabezados As New Dictionary(Of String, String) From {
            {"id", "Folio"}, {"fecha", "Fecha"}, {"tipo_movimiento", "Tipo"},
            {"naturaleza", "Entrada/Salida"}, {"importe", "Importe"},
            {"concepto", "Concepto"}, {"conciliado", "Conciliado"},
            {"repositorio_contraparte", "Contraparte"}, {"usuario", "Usuario"}
        }
        For Each col As DataGridViewColumn In grid.Columns
            Dim texto As String = Nothing
            ' Columns not in the dictionary keep their own name as header.
            If encabezados.TryGetValue(col.Name, texto) Then col.HeaderText = texto
        Next
        If grid.Columns.Contains("importe") Then
            grid.Columns("importe").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            grid.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            grid.Columns("importe").Width = 120
        End If
        If grid.Columns.Contains("fecha") Then grid.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFechaHora : grid.Columns("fecha").Width = 130
        If grid.Columns.Contains("id") Then grid.Columns("id").Width = 80
        If grid.Columns.Contains("tipo_movimiento") Then grid.Columns("tipo_movimiento").Width = 170
        If grid.Columns.Contains("naturaleza") Then grid.Columns("naturaleza").Width = 110
        If grid.Columns.Contains("conciliado") Then grid.Columns("conciliado").Width = 90
        If grid.Columns.Contains("repositorio_contraparte") Then grid.Columns("repositorio_contraparte").Width = 200
        If grid.Columns.Contains("concepto") Then grid.Columns("concepto").Width = 420
    End Sub

    ' "Mostrando / Entradas / Salidas": al vuelo con lo que este en el
    ' grid, asi sigue a los filtros locales y a los cambios de la tabla.
    Private Sub ActualizarConteos(dt As DataTable)
        ' Counts the rows of DefaultView, meaning the rows left after any filter, not the total
        ' rows in the table.
        Dim visibles As Integer = If(dt Is Nothing, 0, dt.DefaultView.Count)
        lblMostrando.Text = $"Mostrando: {visibles} movimiento(s) — del {FormatoPos.Fecha(dtpDesde.Value)} al {FormatoPos.Fecha(dtpHasta.Value)}"

        ' The set never holds more than one table: a new table unhooks every earlier one, and a
        ' repeat call for the same table skips this block, so the handler is never attached twice.
        If dt IsNot Nothing AndAlso Not conteoLigado.Contains(dt) Then
            For Each anterior As DataTable In conteoLigado
                RemoveHandler anterior.DefaultView.ListChanged, conteoHandler
            Next
            conteoLigado.Clear()
            conteoLigado.Add(dt)
            ' The lambda captures this dt, so every ListChanged event recounts this same table.
            conteoHandler = Sub(s, e) ActualizarConteos(dt)
            AddHandler dt.DefaultView.ListChanged, conteoHandler
        End If

        Dim entradas As Decimal = 0, salidas As Decimal = 0
        If dt IsNot Nothing Then
            For Each r As DataRowView In dt.DefaultView
                Dim row = r.Row
                ' A null importe counts as 0. Only the exact text "INGRESO" is an entry, and
                ' anything else, including a null naturaleza, counts as an exit. Example: rows
                ' INGRESO 100 and EGRESO 40 give Entradas 100, Salidas 40 and Neto 60.
                Dim importe = If(IsDBNull(row("importe")), 0D, Convert.ToDecimal(row("importe")))
                If row("naturaleza").ToString() = "INGRESO" Then entradas += importe Else salidas += importe
            Next
        End If
        ' The net value uses MonedaConSigno, so negative periods show their sign, and it is
        ' unrelated to lblSaldo, which comes from the cash box.
        lblResumen.Text = $"Entradas del periodo: {FormatoPos.Moneda(entradas)}    Salidas: {FormatoPos.Moneda(salidas)}    " &
                          $"Neto: {FormatoPos.MonedaConSigno(entradas - salidas)}    (el saldo de arriba es el de hoy)"
    End Sub
End Class
