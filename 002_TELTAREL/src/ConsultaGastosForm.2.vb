' Lists expense records filtered by concept, project, status, cash box and date range, and
' reprints a ticket for the selected row; depending on the session's permissions it also shows a
' button to capture a new expense and controls to cancel one. The constructor declares the grid
' columns, lays out the controls, fills the filter combos, then runs the first search. Buscar is
' the single path that queries ClienteApi and rebinds the grid, and it runs again after a new
' expense or a cancellation. Rows whose hidden origen_tipo is "CAJA" are reprinted with the
' cash-movement text and are refused for cancellation here. The combos, date pickers, txtMotivo
' and Grid are fields shared by every method.
Public Partial Class ConsultaGastosForm
    Inherits Form

    ''' <summary>
    ''' The call order matters: Construir places the combos, CargarConceptos gives them data
    ''' sources, and only then can Buscar read their SelectedValue.
    ''' </summary>
    Public Sub New()
        Text = "Consulta de gastos"
        ' Math.Min keeps the form inside the working area minus 10 px; for example, a 1024 px wide
        ' area gives a Width of 1014 instead of 1100.
        Width = Math.Min(1100, Screen.PrimaryScreen.WorkingArea.Width - 10)
        Height = Math.Min(620, Screen.PrimaryScreen.WorkingArea.Height - 10)
        ' The keys, headers and widths match the ConfigurarColumna calls in Buscar, which reapply
        ' them after each rebind.
        SelectorColumnasGrid.Declarar(Grid, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("origen", "Salió de", 110),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 70),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("concepto", "Concepto", 180),
            SelectorColumnasGrid.ColumnaVisible("proyecto", "Proyecto", 130),
            SelectorColumnasGrid.ColumnaVisible("total", "Importe", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 240),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo hizo", 120),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 70)})
        Construir()
        PanelModulo.MostrarResumen(Grid, "estatus", "total")
        CargarConceptos()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Places the filters in a row at Top 20 and the query group at Top 46, adds an optional
    ''' operations group, and then puts the column filters and the grid below the lowest group, so
    ''' the grid's position depends on where that group ends up.
    ''' </summary>
    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Concepto", .Left = 20, .Top = 20, .Width = 60})
        cboConcepto.SetBounds(85, 17, 190, 24)
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboConcepto)

        Controls.Add(New Label With {.Text = "Proyecto", .Left = 285, .Top = 20, .Width = 60})
        cboProyecto.SetBounds(350, 17, 180, 24)
        cboProyecto.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboProyecto)

        Controls.Add(New Label With {.Text = "Estatus", .Left = 540, .Top = 20, .Width = 55})
        cboEstatus.SetBounds(595, 17, 120, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "LIQUIDADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Controls.Add(cboEstatus)

        Controls.Add(New Label With {.Text = "Caja", .Left = 725, .Top = 20, .Width = 40})
        cboCaja.SetBounds(770, 17, 150, 24)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboCaja)

        Dim grupoConsulta As New GroupBox With {.Text = "Consulta", .Left = 20, .Top = 46, .Width = 650, .Height = 58}
        grupoConsulta.Controls.Add(New Label With {.Text = "Desde", .Left = 10, .Top = 25, .Width = 45})
        dtpDesde.SetBounds(55, 22, 150, 24)
        ' Desde defaults to the first day of the previous month: on March 15 it becomes February
        ' 1, and in January AddMonths rolls back to December of the previous year.
        Dim mesAnterior As DateTime = DateTime.Today.AddMonths(-1)
        dtpDesde.Value = New DateTime(mesAnterior.Year, mesAnterior.Month, 1)
        grupoConsulta.Controls.Add(dtpDesde)
        grupoConsulta.Controls.Add(New Label With {.Text = "Hasta", .Left = 215, .Top = 25, .Width = 45})
        dtpHasta.SetBounds(260, 22, 150, 24) : dtpHasta.Value = DateTime.Today
        grupoConsulta.Controls.Add(dtpHasta)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 420, .Top = 20, .Width = 80, .Height = 30}
        AddHandler btnBuscar.Click, Sub() Buscar()
        grupoConsulta.Controls.Add(btnBuscar)
        Dim btnReimprimir As New Button With {.Text = "Reimprimir ticket", .Left = 510, .Top = 20, .Width = 125, .Height = 30}
        AddHandler btnReimprimir.Click, AddressOf ReimprimirClick
        grupoConsulta.Controls.Add(btnReimprimir)
        Controls.Add(grupoConsulta)

        ' Acciones sensibles: una por una, cada botón solo aparece si la sesión actual tiene permiso.
        Dim puedeAlta As Boolean = Sesion.TienePermiso("gtoAlta")
        Dim puedeCancelar As Boolean = Sesion.TienePermiso("gtoCancelar")
        If puedeAlta OrElse puedeCancelar Then
            ' The width of 20 is provisional; it is recomputed once the buttons that will be
            ' present are known.
            Dim grupoOperacion As New GroupBox With {.Text = "Operación", .Left = 680, .Top = 46, .Width = 20, .Height = 58}
            ' x is a horizontal cursor. The new-expense button advances it by 50 and the
            ' motive-plus-cancel block by 320.
            Dim x As Integer = 10
            If puedeAlta Then
                Dim btnNuevo As New Button With {.Text = "+", .Left = x, .Top = 20, .Width = 40, .Height = 30, .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
                Dim btnNuevoToolTip As New ToolTip()
                btnNuevoToolTip.SetToolTip(btnNuevo, "Capturar un gasto nuevo")
                AddHandler btnNuevo.Click, Sub() NuevoGasto()
                grupoOperacion.Controls.Add(btnNuevo)
                x += 50
            End If
            If puedeCancelar Then
                grupoOperacion.Controls.Add(New Label With {.Text = "Motivo", .Left = x, .Top = 25, .Width = 50})
                txtMotivo.SetBounds(x + 52, 22, 130, 24)
                grupoOperacion.Controls.Add(txtMotivo)
                Dim btnCancelar As New Button With {.Text = "Cancelar gasto", .Left = x + 190, .Top = 20, .Width = 120, .Height = 30}
                AddHandler btnCancelar.Click, AddressOf CancelarClick
                grupoOperacion.Controls.Add(btnCancelar)
                x += 320
            End If
            ' With both permissions, x = 10 + 50 + 320 = 380 and the width is 390; with only
            ' cancel, x = 330 and the width is 340.
            grupoOperacion.Width = x + 10
            ' Si el grupo no cabe a la derecha, pasa debajo del grupo de consulta.
            If grupoOperacion.Left + grupoOperacion.Width > ClientSize.Width - 10 Then
                grupoOperacion.Left = 20
                grupoOperacion.Top = grupoConsulta.Bottom + 6
            End If
            Controls.Add(grupoOperacion)
        End If

        ' Max over the GroupBoxes never runs on an empty set, because grupoConsulta was already
        ' added. When the operations group moved below, y follows its bottom instead.
        Dim y As Integer = Math.Max(grupoConsulta.Bottom, Controls.OfType(Of GroupBox)().Max(Function(g) g.Bottom)) + 6
        FiltrosColumna.Agregar(Me, Grid, 20, y, New (String, String)() {("origen", "Salió de"), ("usuario", "Lo hizo")})
        ' Advancing 32 px starts the grid below the column-filter row added at y.
        y += 32
        ' The grid takes the remaining client area, with 20 px side margins and 40 px at the
        ' bottom; the anchors make it grow and shrink with the form.
        Grid.SetBounds(20, y, ClientSize.Width - 40, ClientSize.Height - y - 40)
        Grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Grid.ReadOnly = True
        Grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Grid.AllowUserToAddRows = False
        Grid.RowHeadersVisible = False
        Grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(Grid)
    End Sub

    Private Sub CargarConceptos()
        ' Empieza por (todos) y agrega cada concepto catalogado.
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("nombre", GetType(String))
        Dim todos As DataRow = tabla.NewRow()
        todos("id") = DBNull.Value
        todos("nombre") = "(todos)"
        tabla.Rows.Add(todos)
        Dim conceptos = ClienteApi.ObtenerCatalogoGenerico("cat_conceptos_gasto", True)
        For Each fila As DataRow In conceptos.Rows
            tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
        Next
        cboConcepto.DisplayMember = "nombre"
        cboConcepto.ValueMember = "id"
        cboConcepto.DataSource = tabla

        Dim proyectos As New DataTable()
        proyectos.Columns.Add("id", GetType(Integer))
        proyectos.Columns.Add("nombre", GetType(String))
        Dim todosProyectos As DataRow = proyectos.NewRow()
        todosProyectos("id") = DBNull.Value
        todosProyectos("nombre") = "(todos)"
        proyectos.Rows.Add(todosProyectos)
        Try
            For Each fila As DataRow In ClienteApi.ObtenerProyectosParaFiltro().Rows
                proyectos.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
            Next
        Catch
        End Try
        cboProyecto.DisplayMember = "nombre"
        cboProyecto.ValueMember = "id"
        cboProyecto.DataSource = proyectos

        ' Cajas de la sucursal principal para filtrar el historial por caja.
        Dim cajas As New DataTable()
        cajas.Columns.Add("id", GetType(Integer))
        cajas.Columns.Add("nombre", GetType(String))
        Dim todas As DataRow = cajas.NewRow()
        todas("id") = DBNull.Value
        todas("nombre") = "(todas)"
        cajas.Rows.Add(todas)
        Try
            For Each caja In ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID)
                ' The label is the code, plus " · " and the description when the description is
                ' not blank; for example, code C1 with description Mostrador shows "C1 ·
                ' Mostrador".
                cajas.Rows.Add(caja.Id, caja.Codigo & If(String.IsNullOrWhiteSpace(caja.Descripcion), "", " · " & caja.Descripcion))
            Next
        Catch
        End Try
        cboCaja.DisplayMember = "nombre"
        cboCaja.ValueMember = "id"
        cboCaja.DataSource = cajas
    End Sub

    ''' <summary>
    ''' Returns Nothing both when nothing is selected and when the DBNull "(todas)" row is selected;
    ''' otherwise it returns the cash box id.
    ''' </summary>
    Private Function CajaElegida() As Nullable(Of Integer)
        If cboCaja.SelectedValue Is Nothing OrElse IsDBNull(cboCaja.SelectedValue) Then Return Nothing
        Return CInt(cboCaja.SelectedValue)
    End Function

    ' Marca las filas que salieron de una caja: esas no se cancelan en oficina, sino desde la caja.
    Private Function EsDeCaja(fila As DataGridViewRow) As Boolean
        ' Returns False for a missing row or when the result table has no origen_tipo column, so
        ' in that case every row counts as an office expense. A null cell converts to an empty
        ' string and does not match "CAJA".
        Return fila IsNot Nothing AndAlso Grid.Columns.Contains("origen_tipo") AndAlso
               Convert.ToString(fila.Cells("origen_tipo").Value) = "CAJA"
    End Function

    ''' <summary>
    ''' Using disposes the modal dialog. The grid is refreshed however the dialog closed, since its
    ''' result is not checked.
    ''' </summary>
    Private Sub NuevoGasto()
        Using dlg As New GastoForm()
            dlg.ShowDialog(Me)
        End Using
        Buscar()
    End Sub

    Private Sub Buscar()
        Dim estatus As String = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        Dim conceptoId As Nullable(Of Integer) = If(cboConcepto.SelectedValue Is Nothing OrElse IsDBNull(cboConcepto.SelectedValue), New Nullable(Of Integer)(), CInt(cboConcepto.SelectedValue))
        Dim proyectoId As Nullable(Of Integer) = If(cboProyecto.SelectedValue Is Nothing OrElse IsDBNull(cboProyecto.SelectedValue), New Nullable(Of Integer)(), CInt(cboProyecto.SelectedValue))
        ' Only the date parts are sent, so the time of day held by the pickers does not shift the
        ' range.
        Dim tabla As DataTable = ClienteApi.ObtenerHistorialGastos(conceptoId, estatus, dtpDesde.Value.Date, dtpHasta.Value.Date, proyectoId, CajaElegida())
        ' Rebinding regenerates the columns, so the technical columns are hidden again and the
        ' headers reapplied on every search. The Contains checks skip any column the API did not
        ' return.
        Grid.DataSource = tabla
        For Each nombre In {"id", "origen_tipo", "caja_sesion_id"}
            If Grid.Columns.Contains(nombre) Then Grid.Columns(nombre).Visible = False
        Next
        ConfigurarColumna("origen", "Salió de", 110)
        ConfigurarColumna("folio", "Folio", 70)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("concepto", "Concepto", 180)
        ConfigurarColumna("proyecto", "Proyecto", 130)
        ConfigurarColumna("total", "Importe", 100)
        ConfigurarColumna("estatus", "Estatus", 90)
        ConfigurarColumna("observaciones", "Observaciones", 240)
        ConfigurarColumna("usuario", "Lo hizo", 120)
        ConfigurarColumna("caja", "Caja", 70)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If Grid.Columns.Contains(nombre) Then
            Grid.Columns(nombre).HeaderText = encabezado
            Grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Reprints the current row's ticket. An empty result from IntentarImprimir is treated as
    ''' success; any other text is shown trimmed, as a warning.
    ''' </summary>
    Private Sub ReimprimirClick(sender As Object, e As EventArgs)
        If Grid.CurrentRow Is Nothing OrElse Grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el gasto que quieres reimprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim gastoId As Long = Convert.ToInt64(Grid.CurrentRow.Cells("id").Value)
        ' Un movimiento de caja se imprime con su propio texto; un gasto de oficina, con ticket de gasto.
        Dim esCaja As Boolean = EsDeCaja(Grid.CurrentRow)
        ' The cash-movement text or the expense text is chosen once, outside the lambda, from the
        ' row's origin.
        Dim errorImpresion As String = TicketPos.IntentarImprimir(Function() If(esCaja, ClienteApi.ConstruirTextoMovimientoCaja(gastoId), ClienteApi.ConstruirTextoGasto(gastoId)))
        MessageBox.Show(If(errorImpresion = "", "Enviado a la impresora.", errorImpresion.Trim()), Text, MessageBoxButtons.OK, If(errorImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    ''' <summary>
    ''' The guards run in order: a row is selected, it is not already cancelled, it did not come
    ''' from a cash box, and a motive was typed. Each guard returns early with a message, so the API
    ''' is only called once all of them pass.
    ''' </summary>
    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If Grid.CurrentRow Is Nothing OrElse Grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un gasto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The ?. operator makes a null status cell yield Nothing, which does not equal
        ' "CANCELADO", so such a row continues through the checks.
        If Grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese gasto ya esta cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Si el gasto salió de una caja, se cancela desde esa caja y no desde aquí.
        If EsDeCaja(Grid.CurrentRow) Then
            MessageBox.Show("Este gasto se hizo en la caja " & Convert.ToString(Grid.CurrentRow.Cells("caja").Value) & ": se cancela desde esa caja, en Depósitos y retiros, con el turno abierto.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        ' Any exception in the cancellation, ticket building or message is shown as an error; the
        ' motive is then kept and the grid is not refreshed.
        Try
            Dim gastoId As Long = Convert.ToInt64(Grid.CurrentRow.Cells("id").Value)
            Dim resultado = ClienteApi.CancelarGasto(gastoId, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            ' Always the office ticket text, because cash-box rows were turned away above.
            Dim errorImpresion As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoGasto(gastoId))
            ' A print failure does not undo the cancellation: its text is appended after the money
            ' summary and the icon changes to a warning.
            MessageBox.Show("Gasto cancelado." & Environment.NewLine & Environment.NewLine &
                            resultado.TextoDinero & errorImpresion,
                            Text, MessageBoxButtons.OK, If(errorImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' The motive is cleared and the grid refetched so the row shows its new status.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
