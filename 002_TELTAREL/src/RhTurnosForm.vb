''' <summary>
''' Turnos y horarios del personal. Dos piezas: el turno (como se llama y
''' que tanta tolerancia tiene) y el horario de cada dia. Lo que no esta
''' capturado se toma como descanso: es mas seguro no levantar una falta
''' por un dia que nadie definio que inventarle un horario.
''' </summary>
Partial Public Class RhTurnosForm

    ''' <summary>
    ''' Id of the shift loaded into the edit fields. 0 means none is selected: LimpiarTurno resets
    ''' it to 0, CambiarActivo and CargarDias do nothing while it is 0, and GuardarTurno sends it
    ''' unchanged as the Id.
    ''' </summary>
    Private turnoSeleccionado As Integer = 0
    ''' <summary>
    ''' Weekday number read from the dia_semana column of the chosen day row. GuardarDia refuses to
    ''' save while it is 0.
    ''' </summary>
    Private diaSeleccionado As Integer = 0
    ''' <summary>
    ''' Id of the employee whose assignments are listed. It is read from the hidden id column of the
    ''' employee grid, and Asignar refuses to run while it is 0.
    ''' </summary>
    Private empleadoSeleccionado As Integer = 0

    Public Sub New()
        Text = "Turnos y horarios"
        Width = 1500
        Height = 900
        MinimumSize = New Size(1250, 720)
        StartPosition = FormStartPosition.CenterScreen

        Dim grupoT As New GroupBox With {.Text = "Turnos", .Left = 15, .Top = 12, .Width = 720, .Height = 400, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(grupoT)
        chkVerInactivos.SetBounds(16, 22, 200, 22)
        ' Toggling the checkbox reloads the shift grid and also the assignment combo, since
        ' CargarTurnos rebuilds both.
        AddHandler chkVerInactivos.CheckedChanged, Sub() CargarTurnos()
        grupoT.Controls.Add(chkVerInactivos)
        lblConteo.SetBounds(230, 24, 420, 20)
        grupoT.Controls.Add(lblConteo)
        gridTurnos.SetBounds(16, 50, 690, 170)
        gridTurnos.ReadOnly = True
        gridTurnos.AllowUserToAddRows = False
        gridTurnos.RowHeadersVisible = False
        gridTurnos.MultiSelect = False
        gridTurnos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridTurnos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Picking a shift row fills the edit fields and then loads that shift's days, so the day
        ' panel always follows the shift grid.
        AddHandler gridTurnos.SelectionChanged, AddressOf AlElegirTurno
        grupoT.Controls.Add(gridTurnos)

        Dim g1 = grupoT
        UiHelpers.AgregarCampo(g1, "Clave", 16, 234, txtClave, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g1, "Nombre", 250, 234, txtNombre, 280, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g1, "Tolerancia", 16, 268, nudTolerancia, 70, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g1, "Falta a los", 250, 268, nudFalta, 70, 24, UiHelpers.AnchoLabelCompacto, Nothing)

        ' Per this note, lateness up to the Tolerancia value is forgiven and lateness up to the
        ' Falta value is a retardo. With the defaults from LimpiarTurno (10 and 30), 20 minutes
        ' late falls between the two.
        Dim nota As New Label With {.Text = "minutos (entre los dos numeros vive el RETARDO)", .AutoSize = True, .Left = 405, .Top = 271, .ForeColor = Color.DimGray}
        grupoT.Controls.Add(nota)
        chkComida.SetBounds(20, 302, 200, 22)
        chkActivo.SetBounds(250, 302, 100, 22)
        grupoT.Controls.AddRange(New Control() {chkComida, chkActivo})
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 16, .Top = 336, .Width = 110}
        Dim btnGuardarT As New Button With {.Text = "Guardar", .Left = 136, .Top = 336, .Width = 110}
        Dim btnActivar As New Button With {.Text = "Activar", .Left = 256, .Top = 336, .Width = 110}
        Dim btnDesactivar As New Button With {.Text = "Desactivar", .Left = 376, .Top = 336, .Width = 110}
        grupoT.Controls.AddRange(New Control() {btnNuevo, btnGuardarT, btnActivar, btnDesactivar})
        AddHandler btnNuevo.Click, Sub() LimpiarTurno()
        AddHandler btnGuardarT.Click, AddressOf GuardarTurno
        AddHandler btnActivar.Click, Sub() CambiarActivo(True)
        AddHandler btnDesactivar.Click, Sub() CambiarActivo(False)

        Dim grupoD As New GroupBox With {.Text = "Horario por dia del turno seleccionado", .Left = 750, .Top = 12, .Width = 715, .Height = 400, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoD)
        gridDias.SetBounds(16, 26, 683, 200)
        gridDias.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gridDias.ReadOnly = True
        gridDias.AllowUserToAddRows = False
        gridDias.RowHeadersVisible = False
        gridDias.MultiSelect = False
        gridDias.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridDias.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler gridDias.SelectionChanged, AddressOf AlElegirDia
        grupoD.Controls.Add(gridDias)
        chkDescanso.SetBounds(20, 238, 130, 22)
        ' Checking Descanso disables the time, midnight and meal inputs through DescansoCambio.
        ' They are only disabled, so their values are kept.
        AddHandler chkDescanso.CheckedChanged, AddressOf DescansoCambio
        grupoD.Controls.Add(chkDescanso)
        Dim g2 = grupoD
        UiHelpers.AgregarCampo(g2, "Entrada", 170, 236, dtpEntrada, 100, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g2, "Salida", 400, 236, dtpSalida, 100, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        chkCruza.SetBounds(20, 270, 250, 22)
        grupoD.Controls.Add(chkCruza)
        UiHelpers.AgregarCampo(g2, "Comida (min)", 290, 268, nudComida, 70, 24, 100, Nothing)
        Dim btnGuardarD As New Button With {.Text = "Guardar el dia", .Left = 16, .Top = 306, .Width = 150}
        grupoD.Controls.Add(btnGuardarD)
        AddHandler btnGuardarD.Click, AddressOf GuardarDia
        Dim avisoD As New Label With {.AutoSize = False, .Left = 180, .Top = 300, .Width = 510, .Height = 40, .ForeColor = Color.DimGray}
        avisoD.Text = "Un dia sin capturar se toma como DESCANSO: es mas seguro no marcar falta por un dia que nadie definio que inventarle un horario."
        grupoD.Controls.Add(avisoD)

        Dim grupoA As New GroupBox With {.Text = "Quien trae puesto cada turno", .Left = 15, .Top = 420, .Width = 1450, .Height = 392, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoA)
        Dim g3 = grupoA
        UiHelpers.AgregarCampo(g3, "Sucursal", 16, 28, cboSucursal, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Changing the branch reloads the employee list. Binding the combo in CargarSucursales
        ' also raises this event.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarEmpleados()
        gridEmpleados.SetBounds(16, 62, 700, 300)
        gridEmpleados.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Bottom
        gridEmpleados.ReadOnly = True
        gridEmpleados.AllowUserToAddRows = False
        gridEmpleados.RowHeadersVisible = False
        gridEmpleados.MultiSelect = False
        gridEmpleados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridEmpleados.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler gridEmpleados.SelectionChanged, AddressOf AlElegirEmpleado
        grupoA.Controls.Add(gridEmpleados)
        UiHelpers.AgregarCampo(g3, "Turno", 740, 62, cboTurnoAsignar, 260, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g3, "A partir de", 740, 96, dtpDesde, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnAsignar As New Button With {.Text = "Asignar", .Left = 1010, .Top = 92, .Width = 120}
        Dim btnQuitar As New Button With {.Text = "Quitar", .Left = 1140, .Top = 92, .Width = 110}
        grupoA.Controls.AddRange(New Control() {btnAsignar, btnQuitar})
        AddHandler btnAsignar.Click, AddressOf Asignar
        AddHandler btnQuitar.Click, AddressOf Quitar
        gridAsignaciones.SetBounds(740, 132, 694, 230)
        gridAsignaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridAsignaciones.ReadOnly = True
        gridAsignaciones.AllowUserToAddRows = False
        gridAsignaciones.RowHeadersVisible = False
        gridAsignaciones.MultiSelect = False
        gridAsignaciones.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridAsignaciones.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grupoA.Controls.Add(gridAsignaciones)
        ' Defaults the assignment start to today. Asignar uses only the date part.
        dtpDesde.Value = Date.Today

        ' Shifts load first so the assignment combo is filled before any employee can be picked.
        CargarTurnos()
        CargarSucursales()
        ' The theme is applied after every control exists, so all of them receive it.
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf CargarTurnos)
    End Sub

    Private Sub CargarTurnos()
        Try
            ' The argument is the negation of the checkbox. Unchecked passes True, the same
            ' argument used for the combo below, and checked passes False.
            Dim dt = ClienteApi.RhTurnos(Not chkVerInactivos.Checked)
            gridTurnos.DataSource = dt
            Ocultar(gridTurnos, New String() {"clave", "nombre", "dias_laborales", "empleados", "activo"},
                New Dictionary(Of String, String) From {{"clave", "Clave"}, {"nombre", "Turno"}, {"dias_laborales", "Dias laborales"}, {"empleados", "Empleados"}, {"activo", "Activo"}})
            ' With AllowUserToAddRows off, Rows.Count holds only bound rows. For example, 4 rows
            ' with the box unchecked shows "Mostrando: 4 activos".
            lblConteo.Text = "Mostrando: " & gridTurnos.Rows.Count & If(chkVerInactivos.Checked, " (activos e inactivos)", " activos")

            ' The assignment combo is fetched separately, always with True, so the shift offered
            ' for assignment does not depend on the inactive checkbox.
            Dim activos = ClienteApi.RhTurnos(True)
            ' DisplayMember and ValueMember are set before DataSource, so SelectedValue is the id
            ' as soon as binding happens. Asignar casts it with CInt.
            cboTurnoAsignar.DisplayMember = "nombre"
            cboTurnoAsignar.ValueMember = "id"
            cboTurnoAsignar.DataSource = activos
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Shows only the named columns and retitles those with an entry in titulos. Hidden columns
    ''' stay in the bound DataRowView, which is how the selection handlers still read id, tolerances
    ''' and flags that never appear on screen. A column missing from titulos keeps its data name as
    ''' its header.
    ''' </summary>
    Private Shared Sub Ocultar(g As DataGridView, visibles As String(), titulos As Dictionary(Of String, String))
        For Each c As DataGridViewColumn In g.Columns
            c.Visible = visibles.Contains(c.Name)
            If titulos.ContainsKey(c.Name) Then c.HeaderText = titulos(c.Name)
        Next
    End Sub

    Private Sub AlElegirTurno(remitente As Object, e As EventArgs)
        ' The guard covers an empty grid and the moment during rebinding when there is no current
        ' bound row.
        If gridTurnos.CurrentRow Is Nothing OrElse gridTurnos.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila = CType(gridTurnos.CurrentRow.DataBoundItem, DataRowView)
        turnoSeleccionado = Convert.ToInt32(fila("id"))
        txtClave.Text = Convert.ToString(fila("clave"))
        txtNombre.Text = Convert.ToString(fila("nombre"))
        ' NumericUpDown.Value throws if the number is outside the control's Minimum and Maximum.
        nudTolerancia.Value = Convert.ToInt32(fila("tolerancia_retardo_min"))
        nudFalta.Value = Convert.ToInt32(fila("minutos_falta"))
        chkComida.Checked = Convert.ToBoolean(fila("descuenta_comida"))
        chkActivo.Checked = Convert.ToBoolean(fila("activo"))
        ' Reloads the day grid for the newly chosen shift, so the day panel never shows a
        ' different shift's schedule.
        CargarDias()
    End Sub

    ''' <summary>
    ''' Prepares the fields for a new shift: Id goes back to 0, tolerance and falta default to 10
    ''' and 30, Activo is checked, and the day grid is unbound because a shift without an id has no
    ''' days to show.
    ''' </summary>
    Private Sub LimpiarTurno()
        turnoSeleccionado = 0
        txtClave.Clear() : txtNombre.Clear()
        nudTolerancia.Value = 10 : nudFalta.Value = 30
        chkComida.Checked = False : chkActivo.Checked = True
        gridDias.DataSource = Nothing
        txtClave.Focus()
    End Sub

    Private Sub GuardarTurno(remitente As Object, e As EventArgs)
        Try
            ' Text is trimmed so leading or trailing spaces are not saved as part of the key or
            ' name. The Decimal values of the NumericUpDowns are converted to whole minutes.
            ClienteApi.RhGuardarTurno(New RhTurnoDTO With {
                .Id = turnoSeleccionado, .Clave = txtClave.Text.Trim(), .Nombre = txtNombre.Text.Trim(),
                .ToleranciaRetardoMin = Convert.ToInt32(nudTolerancia.Value), .MinutosFalta = Convert.ToInt32(nudFalta.Value),
                .DescuentaComida = chkComida.Checked, .Activo = chkActivo.Checked})
            ' Reloads so the grid reflects what was saved. This includes a shift entered with Id 0
            ' after LimpiarTurno.
            CargarTurnos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CambiarActivo(activo As Boolean)
        If turnoSeleccionado = 0 Then
            MessageBox.Show("Elige un turno de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Only the shift id and the flag are sent, so unsaved edits in the text fields are not
            ' stored by these buttons.
            ClienteApi.RhCambiarActivoTurno(turnoSeleccionado, activo)
            CargarTurnos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    Private Sub CargarDias()
        ' With no shift selected there is no id to query, so the day grid is left as it was.
        If turnoSeleccionado = 0 Then Return
        Try
            gridDias.DataSource = ClienteApi.RhDiasDeTurno(turnoSeleccionado)
            ' dia_semana, hora_entrada, es_descanso and the other fields stay hidden, and
            ' AlElegirDia reads them. The visible horario column is what the grid shows as text.
            Ocultar(gridDias, New String() {"dia", "horario", "minutos_comida"},
                New Dictionary(Of String, String) From {{"dia", "Dia"}, {"horario", "Horario"}, {"minutos_comida", "Comida (min)"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AlElegirDia(remitente As Object, e As EventArgs)
        If gridDias.CurrentRow Is Nothing OrElse gridDias.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila = CType(gridDias.CurrentRow.DataBoundItem, DataRowView)
        ' The weekday comes from the hidden dia_semana column, not from the visible dia label.
        diaSeleccionado = Convert.ToInt32(fila("dia_semana"))
        ' Setting Checked raises DescansoCambio only when the value actually changes. The enabled
        ' state of the time inputs follows from that.
        chkDescanso.Checked = Convert.ToBoolean(fila("es_descanso"))
        ' The stored TimeSpan is placed on today's date because the picker needs a full DateTime.
        ' For example, 07:30 becomes today at 07:30. When the column is DBNull the picker keeps
        ' the value it already showed.
        If Not IsDBNull(fila("hora_entrada")) Then dtpEntrada.Value = Date.Today.Add(CType(fila("hora_entrada"), TimeSpan))
        If Not IsDBNull(fila("hora_salida")) Then dtpSalida.Value = Date.Today.Add(CType(fila("hora_salida"), TimeSpan))
        chkCruza.Checked = Convert.ToBoolean(fila("cruza_medianoche"))
        nudComida.Value = Convert.ToInt32(fila("minutos_comida"))
    End Sub

    Private Sub DescansoCambio(remitente As Object, e As EventArgs)
        ' p is true for a working day, so the inputs are enabled exactly when Descanso is
        ' unchecked.
        Dim p = Not chkDescanso.Checked
        dtpEntrada.Enabled = p : dtpSalida.Enabled = p : chkCruza.Enabled = p : nudComida.Enabled = p
    End Sub

    Private Sub GuardarDia(remitente As Object, e As EventArgs)
        If turnoSeleccionado = 0 OrElse diaSeleccionado = 0 Then
            MessageBox.Show("Elige el turno y el dia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Only the time of day is taken from the pickers. The times, midnight flag and meal
            ' minutes are sent even when Descanso is checked.
            ClienteApi.RhGuardarDiaTurno(New RhTurnoDiaDTO With {
                .TurnoId = turnoSeleccionado, .DiaSemana = diaSeleccionado,
                .EsDescanso = chkDescanso.Checked,
                .HoraEntrada = dtpEntrada.Value.TimeOfDay, .HoraSalida = dtpSalida.Value.TimeOfDay,
                .CruzaMedianoche = chkCruza.Checked, .MinutosComida = Convert.ToInt32(nudComida.Value)})
            ' Days are reloaded first to show the saved schedule. The shift grid is reloaded after
            ' that because its dias_laborales column can change when a day switches between work
            ' and rest.
            CargarDias()
            CargarTurnos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarSucursales()
        Try
            Dim dt = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            ' A synthetic "Todas" row with id 0 is inserted at position 0, so it is the first item
            ' and CargarEmpleados receives 0 for it.
            Dim todas = dt.NewRow()
            todas("id") = 0 : todas("nombre") = "Todas"
            dt.Rows.InsertAt(todas, 0)
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            ' Binding selects the first item and raises SelectedIndexChanged, so the employee grid
            ' loads with "Todas" without a separate call.
            cboSucursal.DataSource = dt
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarEmpleados()
        ' SelectedValue can be Nothing while the combo is still being bound. The guard avoids
        ' passing it to CInt.
        If cboSucursal.SelectedValue Is Nothing Then Return
        Try
            Dim dt = ClienteApi.RhEmpleadosConTurno(CInt(cboSucursal.SelectedValue))
            gridEmpleados.DataSource = dt
            Ocultar(gridEmpleados, New String() {"empleado", "turno"},
                New Dictionary(Of String, String) From {{"empleado", "Empleado (solo los que checan)"}, {"turno", "Turno vigente"}})
            ' Quien no tiene turno vigente (sin_turno) sale en rojo, para que
            ' nadie se quede sin turno y se pierda la jornada.
            For Each fila As DataGridViewRow In gridEmpleados.Rows
                If fila.DataBoundItem IsNot Nothing AndAlso
                   Convert.ToBoolean(CType(fila.DataBoundItem, DataRowView)("sin_turno")) Then
                    fila.DefaultCellStyle.ForeColor = Color.Firebrick
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AlElegirEmpleado(remitente As Object, e As EventArgs)
        If gridEmpleados.CurrentRow Is Nothing OrElse gridEmpleados.CurrentRow.DataBoundItem Is Nothing Then Return
        ' The id comes from the hidden id column of the employee row.
        empleadoSeleccionado = Convert.ToInt32(CType(gridEmpleados.CurrentRow.DataBoundItem, DataRowView)("id"))
        Try
            gridAsignaciones.DataSource = ClienteApi.RhAsignacionesDeTurno(empleadoSeleccionado)
            ' Assignment rows keep their own hidden id, which Quitar sends. That is the assignment
            ' id, not the employee id.
            Ocultar(gridAsignaciones, New String() {"clave", "turno", "desde", "hasta"},
                New Dictionary(Of String, String) From {{"clave", "Clave"}, {"turno", "Turno"}, {"desde", "Desde"}, {"hasta", "Hasta"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' The handler is called directly to refresh the assignment list. After the rebind the
    ' employee grid's current row is moved back to the employee just edited, and the
    ' handler re-reads it.
    Private Sub RecargarEmpleados()
        ' The id is saved before reloading because rebinding the employee grid can raise
        ' AlElegirEmpleado and overwrite empleadoSeleccionado with another row.
        Dim previo = empleadoSeleccionado
        CargarEmpleados()
        For Each filaEmp As DataGridViewRow In gridEmpleados.Rows
            If filaEmp.DataBoundItem IsNot Nothing AndAlso
               Convert.ToInt32(CType(filaEmp.DataBoundItem, DataRowView)("id")) = previo Then
                ' The current cell must be in a visible column; setting it to a hidden one throws.
                ' "empleado" is one of the two columns Ocultar leaves visible.
                gridEmpleados.CurrentCell = filaEmp.Cells("empleado")
                Exit For
            End If
        Next
        ' If the previous employee is no longer listed, the loop ends without a match and the
        ' handler reads whatever row is current.
        AlElegirEmpleado(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Asignar(remitente As Object, e As EventArgs)
        ' Both checks are needed. A 0 id means no employee has been picked, and a Nothing
        ' SelectedValue means the active shift list is empty.
        If empleadoSeleccionado = 0 OrElse cboTurnoAsignar.SelectedValue Is Nothing Then
            MessageBox.Show("Elige el empleado y el turno.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' .Date drops the time portion, so the assignment starts at the beginning of the
            ' chosen day.
            ClienteApi.RhAsignarTurno(empleadoSeleccionado, CInt(cboTurnoAsignar.SelectedValue), dtpDesde.Value.Date)
            RecargarEmpleados()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Quitar(remitente As Object, e As EventArgs)
        If gridAsignaciones.CurrentRow Is Nothing OrElse gridAsignaciones.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila = CType(gridAsignaciones.CurrentRow.DataBoundItem, DataRowView)
        ' The default button is No (Button2), so pressing Enter cancels. Any answer other than
        ' Yes, including closing the dialog, leaves the assignment untouched.
        If MessageBox.Show("Quitar la asignacion del turno " & Convert.ToString(fila("turno")) & " desde " &
                Convert.ToString(fila("desde")) & "?" & Environment.NewLine & Environment.NewLine &
                "Las jornadas ya calculadas con ese turno no se tocan.", Text,
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' The hidden id of the assignment row identifies the record to remove, and the
            ' employee list is then rebuilt around the same employee.
            ClienteApi.RhQuitarAsignacionTurno(Convert.ToInt32(fila("id")))
            RecargarEmpleados()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
