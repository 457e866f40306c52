' Builds the screen that turns a branch's clock-ins over a date range into daily attendance
' records, lists and filters them, and lets a person correct one. Calcular asks ClienteApi to
' compute the records and then calls Buscar. Buscar is also the refresh step after a correction:
' it rebinds the main grid, relabels and colors it through AjustarColumnas and Pintar, counts
' problem states and reloads the summary grid. Selecting a row fills the correction panel and
' stores the row id in jornadaSeleccionada, which Corregir sends back with the edited times, state
' and reason. The branch combo drives the employee combo, and every query reads the pickers and
' filters at the moment it runs.
Imports System.Windows.Forms

''' <summary>
''' Jornadas: las checadas del periodo convertidas en un dia con estado
''' (OK / RETARDO / FALTA / INCOMPLETA) frente al turno de cada empleado.
'''
''' Calcularlas es regenerable: re-calcular la semana no reescribe la
''' historia. Pero una jornada CORREGIDA A MANO -- y una ya incluida en el
''' pago -- quedan cerradas, y cerrada significa que el siguiente calculo
''' no las toca. Es lo mismo que los "pagos recurrentes ya procesados":
''' generado automatico, historia que no se reescribe sola.
'''
''' La corrección más frecuente en la vida real es la INCOMPLETA: llegó y
''' no marcó salida. El cálculo deja al empleado como INCOMPLETA y NO le
''' inventa la hora de salida -- esa decisión es de un humano, que la
''' captura aquí con motivo.
''' </summary>
Public Class RhJornadasForm

    ''' <summary>
    ''' Id of the row picked in the grid, set only by AlElegirJornada. A value of 0 means nothing
    ''' has been picked, and Corregir refuses to run in that case.
    ''' </summary>
    Private jornadaSeleccionada As Integer = 0

    ' Bold font shared by every FALTA row; created once and released when the form is disposed.
    Private fuenteFalta As Font

    Public Sub New()
        Text = "Jornadas (checadas a dias con estado)"
        Width = 1000 : Height = 900
        MinimumSize = New Size(980, 720)
        StartPosition = FormStartPosition.CenterScreen

        Dim gb As New GroupBox With {.Text = "Periodo", .Left = 15, .Top = 12, .Width = 950, .Height = 110,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gb)
        UiHelpers.AgregarCampo(gb, "Sucursal", 16, 30, cboSucursal, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gb, "Del", 380, 30, dtpDesde, 120, 24, 40, Nothing)
        UiHelpers.AgregarCampo(gb, "al", 550, 30, dtpHasta, 120, 24, 30, Nothing)
        btnCalcular.SetBounds(720, 27, 160, 30) : gb.Controls.Add(btnCalcular)
        AddHandler btnCalcular.Click, AddressOf Calcular
        UiHelpers.AgregarCampo(gb, "Empleado", 16, 68, cboEmpleado, 275, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The first entry is a placeholder that Buscar turns into an empty state filter. The
        ' others must match the estado text the server returns, because Pintar and the counts
        ' compare against the same literals.
        cboEstado.Items.AddRange({"(todos)", "OK", "RETARDO", "FALTA", "INCOMPLETA", "DESCANSO", "DESCANSO_LABORADO"})
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(gb, "Estado", 380, 68, cboEstado, 160, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        btnBuscar.SetBounds(620, 65, 110, 30) : gb.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() Buscar()
        ' This handler is attached before CargarSucursales runs, so binding the branch list, which
        ' selects its first row, also loads that branch's employees. Any later branch change
        ' reloads them.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarEmpleados()

        ' Lista de jornadas (a la izquierda).
        Dim gbJ As New GroupBox With {.Text = "Jornadas", .Left = 15, .Top = 130, .Width = 540, .Height = 682,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom}
        Me.Controls.Add(gbJ)
        lblConteo.SetBounds(16, 24, 510, 22) : gbJ.Controls.Add(lblConteo)
        grid.SetBounds(16, 52, 508, 614)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.MultiSelect = False : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.SelectionChanged, AddressOf AlElegirJornada
        ' The shared bold font is created lazily by Pintar and released only here, so it is
        ' disposed once, together with the form.
        AddHandler Me.Disposed, Sub() If fuenteFalta IsNot Nothing Then fuenteFalta.Dispose()
        gbJ.Controls.Add(grid)

        Dim gbR As New GroupBox With {.Text = "Resumen del periodo", .Left = 570, .Top = 130, .Width = 395, .Height = 260,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gbR)
        gridResumen.SetBounds(16, 26, 363, 218)
        gridResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gridResumen.ReadOnly = True : gridResumen.AllowUserToAddRows = False
        gridResumen.RowHeadersVisible = False : gridResumen.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gbR.Controls.Add(gridResumen)

        ' Corrección de la jornada elegida.
        Dim gbC As New GroupBox With {.Text = "Corregir la jornada seleccionada", .Left = 570, .Top = 400, .Width = 395, .Height = 412,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        Me.Controls.Add(gbC)
        lblJornada.SetBounds(16, 26, 365, 40) : gbC.Controls.Add(lblJornada)
        UiHelpers.AgregarCampo(gbC, "Entrada", 16, 74, dtpEntrada, 170, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbC, "Salida", 16, 108, dtpSalida, 170, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' These are the same states as the filter without the placeholder. AlElegirJornada
        ' preselects the row's current state from this list.
        cboEstadoCorregir.Items.AddRange({"OK", "RETARDO", "FALTA", "INCOMPLETA", "DESCANSO", "DESCANSO_LABORADO"})
        cboEstadoCorregir.SelectedIndex = 0
        UiHelpers.AgregarCampo(gbC, "Estado", 16, 142, cboEstadoCorregir, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbC, "Motivo", 16, 176, txtMotivo, 290, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnCor As New Button With {.Text = "Guardar la correccion", .Left = 16, .Top = 214, .Width = 200}
        gbC.Controls.Add(btnCor)
        AddHandler btnCor.Click, AddressOf Corregir
        gbC.Controls.Add(New Label With {.AutoSize = False, .Left = 16, .Top = 252, .Width = 365, .Height = 140,
            .ForeColor = Color.DimGray,
            .Text = "El caso tipico es INCOMPLETA: llego y no marco salida. El calculo no le inventa " &
                    "una hora -- la deja marcada para que alguien la resuelva." & Environment.NewLine &
                    Environment.NewLine &
                    "El motivo es obligatorio, y la jornada corregida queda CERRADA: el siguiente " &
                    "recalculo ya no se la lleva por delante."})

        ' The default period runs from a week ago to today. The time parts of the pickers are
        ' dropped with .Date wherever they are sent.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today
        CargarSucursales()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarSucursales()
        Try
            Dim dt = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            ' A synthetic "Todas" row with id 0 is put first, so 0 is the branch value sent to the
            ' API when no single branch is chosen.
            Dim todas = dt.NewRow() : todas("id") = 0 : todas("nombre") = "Todas"
            dt.Rows.InsertAt(todas, 0)
            ' The display and value members are set before DataSource. That way the selection
            ' change raised by binding already reports the numeric id that CargarEmpleados
            ' converts with CInt.
            cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = dt
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarEmpleados()
        ' SelectedValue is Nothing while the combo holds no data, for example when the branch load
        ' failed.
        If cboSucursal.SelectedValue Is Nothing Then Return
        Try
            Dim dt = ClienteApi.RhEmpleadosConTurno(CInt(cboSucursal.SelectedValue))
            Dim todos = dt.NewRow() : todos("id") = 0 : todos("empleado") = "(todos)"
            dt.Rows.InsertAt(todos, 0)
            cboEmpleado.DisplayMember = "empleado" : cboEmpleado.ValueMember = "id"
            cboEmpleado.DataSource = dt
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Convierte las checadas del periodo en jornadas. Seguro de correr
    ''' varias veces: las cerradas (corregidas / ya pagadas) no se tocan.
    ''' </summary>
    Private Sub Calcular(remitente As Object, e As EventArgs)
        If cboSucursal.SelectedValue Is Nothing Then Return
        Try
            Cursor = Cursors.WaitCursor
            ' Only the branch and dates are sent, so the employee and state filters change the
            ' listing but not what gets calculated. The return value is reported as the number of
            ' calculated days.
            Dim calculadas = ClienteApi.RhCalcularJornadas(CInt(cboSucursal.SelectedValue),
                                                           dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' The grid is refreshed before the message box, so the new rows are already visible
            ' behind it.
            Buscar()
            MessageBox.Show(calculadas & " jornada(s) calculadas." & Environment.NewLine & Environment.NewLine &
                            "Las jornadas cerradas (corregidas a mano o de un periodo ya pagado) no se tocaron." & Environment.NewLine &
                            "Un empleado sin turno asignado no genera jornada: no hay contra que medirlo.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' This runs on success and on failure, so an API error never leaves the wait cursor
            ' showing.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Buscar()
        If cboSucursal.SelectedValue Is Nothing Then Return
        Try
            Dim estado = Convert.ToString(cboEstado.SelectedItem)
            If estado = "(todos)" Then estado = ""
            Dim empleadoId = If(cboEmpleado.SelectedValue Is Nothing, 0, CInt(cboEmpleado.SelectedValue))
            Dim dt = ClienteApi.RhJornadas(CInt(cboSucursal.SelectedValue), empleadoId,
                                           dtpDesde.Value.Date, dtpHasta.Value.Date, estado)
            grid.DataSource = dt
            AjustarColumnas()
            Pintar()
            ' Counts come from the filtered rows, so with a RETARDO filter only retardos can be
            ' non-zero. Example: 12 rows with 2 FALTA, 3 RETARDO and 0 INCOMPLETA produce "faltas
            ' 2 | retardos 3 | incompletas 0" in red, since 2 + 0 > 0. Retardos alone leave the
            ' label green.
            Dim faltas = 0 : Dim retardos = 0 : Dim incompletas = 0
            For Each fila As DataRow In dt.Rows
                Select Case Convert.ToString(fila("estado"))
                    Case "FALTA" : faltas += 1
                    Case "RETARDO" : retardos += 1
                    Case "INCOMPLETA" : incompletas += 1
                End Select
            Next
            lblConteo.Text = "Mostrando: " & dt.Rows.Count & " jornadas  |  faltas " & faltas &
                "  |  retardos " & retardos & "  |  incompletas " & incompletas
            lblConteo.ForeColor = If(faltas + incompletas > 0, Color.Firebrick, Color.ForestGreen)

            ' The summary is requested only by branch and dates and ignores the employee and state
            ' filters. Its totals can therefore differ from the counts in the label above.
            gridResumen.DataSource = ClienteApi.RhResumenJornadas(CInt(cboSucursal.SelectedValue),
                                                                  dtpDesde.Value.Date, dtpHasta.Value.Date)
            For Each c As DataGridViewColumn In gridResumen.Columns
                Select Case c.Name
                    Case "estado" : c.HeaderText = "Estado"
                    Case "dias" : c.HeaderText = "Dias"
                    Case "minutos_retardo" : c.HeaderText = "Min. retardo"
                    Case "minutos_extra" : c.HeaderText = "Min. extra"
                    ' Any column the server returns beyond these four stays hidden.
                    Case Else : c.Visible = False
                End Select
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AjustarColumnas()
        ' This is a whitelist of shown columns and their headers. Every other column, such as id,
        ' fecha and observaciones, is hidden but can still be read through the bound DataRowView,
        ' which AlElegirJornada relies on.
        Dim visibles = New Dictionary(Of String, String) From {
            {"fecha_texto", "Fecha"}, {"empleado", "Empleado"}, {"turno", "Turno"},
            {"entrada", "Entrada"}, {"salida", "Salida"}, {"minutos_trabajados", "Trabajados"},
            {"minutos_retardo", "Retardo"}, {"minutos_extra", "Extra"}, {"estado", "Estado"},
            {"cerrada", "Cerrada"}}
        For Each c As DataGridViewColumn In grid.Columns
            If visibles.ContainsKey(c.Name) Then c.HeaderText = visibles(c.Name) Else c.Visible = False
        Next
    End Sub

    Private Sub Pintar()
        For Each r As DataGridViewRow In grid.Rows
            ' A null estado cell is read as an empty string, so it falls into the green Else
            ' branch, the same as OK.
            Select Case Convert.ToString(If(r.Cells("estado").Value, ""))
                Case "FALTA"
                    r.DefaultCellStyle.ForeColor = Color.Firebrick
                    ' One bold font is built from the grid's font on the first FALTA row and
                    ' reused for all later ones, so repeated searches do not create new fonts.
                    If fuenteFalta Is Nothing Then fuenteFalta = New Font(grid.Font, FontStyle.Bold)
                    r.DefaultCellStyle.Font = fuenteFalta
                Case "INCOMPLETA", "RETARDO" : r.DefaultCellStyle.ForeColor = Color.DarkOrange
                Case "DESCANSO_LABORADO" : r.DefaultCellStyle.ForeColor = Color.MediumBlue
                Case "DESCANSO" : r.DefaultCellStyle.ForeColor = Color.DimGray
                Case Else : r.DefaultCellStyle.ForeColor = Color.ForestGreen
            End Select
        Next
    End Sub

    Private Sub AlElegirJornada(remitente As Object, e As EventArgs)
        ' This event also fires while the grid is being rebound or emptied, when there may be no
        ' current row or no bound item.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim v = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        jornadaSeleccionada = Convert.ToInt32(v("id"))
        lblJornada.Text = Convert.ToString(v("empleado")) & " - " & Convert.ToString(v("fecha_texto")) &
            "  (" & Convert.ToString(v("estado")) & ")"
        ' The defaults below add 8 and 17 hours to fecha, so a midnight value gives 08:00 and
        ' 17:00 on that same day.
        Dim fecha = Convert.ToDateTime(v("fecha"))
        ' Defaults utiles: la agenda mas tipica (8 a 17) para capturar de corrido.
        dtpEntrada.Value = fecha.AddHours(8)
        dtpSalida.Value = fecha.AddHours(17)
        ' Both pickers start unchecked. Unless the user ticks one, Corregir sends Nothing for that
        ' time instead of the 8/17 defaults.
        dtpEntrada.Checked = False : dtpSalida.Checked = False
        cboEstadoCorregir.SelectedItem = Convert.ToString(v("estado"))
        ' If the row's state could not be selected from the list, the first entry, OK, is used
        ' instead.
        If cboEstadoCorregir.SelectedIndex < 0 Then cboEstadoCorregir.SelectedIndex = 0
        ' The reason box starts with the row's stored observaciones text, so a row that is
        ' corrected again shows the text already saved.
        txtMotivo.Text = Convert.ToString(v("observaciones"))
    End Sub

    Private Sub Corregir(remitente As Object, e As EventArgs)
        ' 0 is the field's initial value and means no row has been picked since the form opened.
        If jornadaSeleccionada = 0 Then
            MessageBox.Show("Elige una jornada de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' An unchecked picker becomes a null Date?, so that time is sent empty. The state and
            ' the motivo text are sent as entered.
            ClienteApi.RhCorregirJornada(jornadaSeleccionada,
                                         If(dtpEntrada.Checked, CType(dtpEntrada.Value, Date?), Nothing),
                                         If(dtpSalida.Checked, CType(dtpSalida.Value, Date?), Nothing),
                                         Convert.ToString(cboEstadoCorregir.SelectedItem), txtMotivo.Text)
            ' Searching again shows the corrected row, including its cerrada column, under the
            ' current filters.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
