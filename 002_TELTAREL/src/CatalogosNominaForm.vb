' A tabbed maintenance window for payroll catalogs: pay periods, positions, contract types,
' holidays, rule variables and bosses per branch. The constructor builds each tab with its
' Construir routine, which lays an edit GroupBox above a grid and wires the buttons, and then
' CargarTodo fills every grid through ClienteApi. In the edit tabs, picking a grid row copies its
' columns into the inputs, including a hidden id box; Guardar sends that id (0 when blank) with
' the inputs and reloads the grid. Holidays and bosses are only added or removed, and the boss tab
' keeps the chosen employee in jefeEmpleadoId. Load, save and delete calls catch exceptions and
' show them as a warning box.
Imports TELTAREL.Core.DTOs
Imports TELTAREL.Core.Laboral.DTOs

Public Class CatalogosNominaForm

    ''' <summary>
    ''' Employee id picked on the boss tab through the employee field callback; 0 means none picked,
    ''' and GuardarJefe refuses to save while it is 0 or less.
    ''' </summary>
    Private jefeEmpleadoId As Integer = 0

    Public Sub New()
        Text = "Catalogos de nomina"
        Width = 1240
        Height = 760
        MinimumSize = New Size(1040, 640)
        StartPosition = FormStartPosition.CenterScreen

        pestanas.Dock = DockStyle.Fill
        Controls.Add(pestanas)
        ConstruirPeriodos(UiHelpers.NuevaPestana(pestanas, "Periodos"))
        ConstruirPuestos(UiHelpers.NuevaPestana(pestanas, "Puestos"))
        ConstruirContratos(UiHelpers.NuevaPestana(pestanas, "Tipos de contrato"))
        ConstruirFestivos(UiHelpers.NuevaPestana(pestanas, "Dias festivos"))
        ConstruirVariables(UiHelpers.NuevaPestana(pestanas, "Variables de reglas"))
        ConstruirJefes(UiHelpers.NuevaPestana(pestanas, "Jefes por sucursal"))

        ' Loads run only after all six tabs and their grids exist, and the theme is applied last,
        ' once every control has been added.
        CargarTodo()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Abre en la pestaña cuyo titulo empieza con <paramref name="pestana"/> (vacio: la primera).</summary>
    Public Sub New(pestana As String)
        Me.New()
        ' Prefix match, ignoring case: "var" selects "Variables de reglas", and "P" matches both
        ' "Periodos" and "Puestos" but FirstOrDefault takes "Periodos", the earlier tab. An empty
        ' string or no match leaves the first tab selected.
        Dim elegida = pestanas.TabPages.Cast(Of TabPage)().FirstOrDefault(Function(t) pestana <> "" AndAlso t.Text.StartsWith(pestana, StringComparison.OrdinalIgnoreCase))
        If elegida IsNot Nothing Then pestanas.SelectedTab = elegida
    End Sub

    Private Sub CargarTodo()
        CargarPeriodos()
        CargarPuestos()
        CargarContratos()
        CargarFestivos()
        CargarVariables()
        CargarJefes()
    End Sub

#Region "Periodos"
    Private Sub ConstruirPeriodos(tab As TabPage)
        ' Hidden box holding the id of the row being edited; empty means a new record, which
        ' AEntero turns into 0 when saving.
        txtPeriodoId.Visible = False
        tab.Controls.Add(txtPeriodoId)
        Dim pnl As New GroupBox() With {.Text = "Periodo", .Left = 15, .Top = 10, .Width = 1180, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(pnl)
        UiHelpers.AgregarCampo(pnl, "Descripcion", 15, 32, txtPeriodoDesc, 240, 24, 90, Nothing)
        UiHelpers.AgregarCampo(pnl, "Dias", 380, 32, txtPeriodoDias, 70, 24, 40, Nothing)
        chkPeriodoActivo.SetBounds(510, 32, 90, 24)
        pnl.Controls.Add(chkPeriodoActivo)
        ' Places "Nuevo" at x 900 and "Guardar" at x 1020 inside the panel.
        AgregarBotones(pnl, 900, AddressOf LimpiarPeriodo, AddressOf GuardarPeriodo)

        gridPeriodos.SetBounds(15, 100, 1180, 570)
        modNominaUi.PrepararGrid(gridPeriodos)
        tab.Controls.Add(gridPeriodos)
        ' Copying the current row, id included, into the inputs makes the next Guardar update that
        ' row instead of inserting; FilaDe returns Nothing when there is no bound row, and the
        ' inputs are then left as they were.
        AddHandler gridPeriodos.SelectionChanged,
            Sub()
                Dim fila = FilaDe(gridPeriodos)
                If fila IsNot Nothing Then
                    txtPeriodoId.Text = fila("id").ToString()
                    txtPeriodoDesc.Text = fila("descripcion").ToString()
                    txtPeriodoDias.Text = fila("dias").ToString()
                    chkPeriodoActivo.Checked = Convert.ToBoolean(fila("activo"))
                End If
            End Sub
    End Sub

    Private Sub CargarPeriodos()
        Try
            gridPeriodos.DataSource = ClienteApi.NominaPeriodos(True)
            ' Hiding is done after binding because the column only exists once DataSource is set.
            modNominaUi.OcultarColumnasGrid(gridPeriodos, "id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LimpiarPeriodo()
        txtPeriodoId.Clear()
        txtPeriodoDesc.Clear()
        ' A new period starts with 7 days and active.
        txtPeriodoDias.Text = "7"
        chkPeriodoActivo.Checked = True
    End Sub

    Private Sub GuardarPeriodo(sender As Object, e As EventArgs)
        Try
            Dim dias As Integer
            ' Blank or non-numeric text leaves dias at 0, and Math.Max below lifts it to 1; "-3"
            ' also becomes 1, while "15" passes through as 15.
            Integer.TryParse(txtPeriodoDias.Text, dias)
            ClienteApi.NominaGuardarPeriodo(AEntero(txtPeriodoId.Text), txtPeriodoDesc.Text.Trim(), Math.Max(1, dias), chkPeriodoActivo.Checked)
            ' Reload so the grid shows the saved values.
            CargarPeriodos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Puestos"
    Private Sub ConstruirPuestos(tab As TabPage)
        ' Same hidden id scheme as periods: blank id saves a new position.
        txtPuestoId.Visible = False
        tab.Controls.Add(txtPuestoId)
        Dim pnl As New GroupBox() With {.Text = "Puesto", .Left = 15, .Top = 10, .Width = 1180, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(pnl)
        UiHelpers.AgregarCampo(pnl, "Descripcion", 15, 32, txtPuestoDesc, 320, 24, 90, Nothing)
        chkPuestoActivo.SetBounds(460, 32, 90, 24)
        pnl.Controls.Add(chkPuestoActivo)
        AgregarBotones(pnl, 900, AddressOf LimpiarPuesto, AddressOf GuardarPuesto)

        gridPuestos.SetBounds(15, 100, 1180, 570)
        modNominaUi.PrepararGrid(gridPuestos)
        tab.Controls.Add(gridPuestos)
        AddHandler gridPuestos.SelectionChanged,
            Sub()
                Dim fila = FilaDe(gridPuestos)
                If fila IsNot Nothing Then
                    txtPuestoId.Text = fila("id").ToString()
                    txtPuestoDesc.Text = fila("descripcion").ToString()
                    chkPuestoActivo.Checked = Convert.ToBoolean(fila("activo"))
                End If
            End Sub
    End Sub

    Private Sub CargarPuestos()
        Try
            gridPuestos.DataSource = ClienteApi.NominaPuestos(True)
            modNominaUi.OcultarColumnasGrid(gridPuestos, "id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LimpiarPuesto()
        txtPuestoId.Clear()
        txtPuestoDesc.Clear()
        chkPuestoActivo.Checked = True
    End Sub

    Private Sub GuardarPuesto(sender As Object, e As EventArgs)
        Try
            ' Description is trimmed; a blank id becomes 0.
            ClienteApi.NominaGuardarPuesto(AEntero(txtPuestoId.Text), txtPuestoDesc.Text.Trim(), chkPuestoActivo.Checked)
            CargarPuestos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Tipos de contrato"
    Private Sub ConstruirContratos(tab As TabPage)
        ' Same hidden id scheme as the other edit tabs.
        txtContratoId.Visible = False
        tab.Controls.Add(txtContratoId)
        Dim pnl As New GroupBox() With {.Text = "Tipo de contrato", .Left = 15, .Top = 10, .Width = 1180, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(pnl)
        UiHelpers.AgregarCampo(pnl, "Descripcion", 15, 32, txtContratoDesc, 320, 24, 90, Nothing)
        chkContratoActivo.SetBounds(460, 32, 90, 24)
        pnl.Controls.Add(chkContratoActivo)
        AgregarBotones(pnl, 900, AddressOf LimpiarContrato, AddressOf GuardarContrato)

        gridContratos.SetBounds(15, 100, 1180, 570)
        modNominaUi.PrepararGrid(gridContratos)
        tab.Controls.Add(gridContratos)
        AddHandler gridContratos.SelectionChanged,
            Sub()
                Dim fila = FilaDe(gridContratos)
                If fila IsNot Nothing Then
                    txtContratoId.Text = fila("id").ToString()
                    txtContratoDesc.Text = fila("descripcion").ToString()
                    chkContratoActivo.Checked = Convert.ToBoolean(fila("activo"))
                End If
            End Sub
    End Sub

    Private Sub CargarContratos()
        Try
            gridContratos.DataSource = ClienteApi.NominaTiposContrato(True)
            modNominaUi.OcultarColumnasGrid(gridContratos, "id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LimpiarContrato()
        txtContratoId.Clear()
        txtContratoDesc.Clear()
        chkContratoActivo.Checked = True
    End Sub

    Private Sub GuardarContrato(sender As Object, e As EventArgs)
        Try
            ' Blank id becomes 0; the grid is reloaded after saving.
            ClienteApi.NominaGuardarTipoContrato(AEntero(txtContratoId.Text), txtContratoDesc.Text.Trim(), chkContratoActivo.Checked)
            CargarContratos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Dias festivos"
    Private Sub ConstruirFestivos(tab As TabPage)
        Dim pnl As New GroupBox() With {.Text = "Dia festivo", .Left = 15, .Top = 10, .Width = 1180, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(pnl)
        ' Holidays have no hidden id box, so this tab can only add and remove rows, not edit them.
        UiHelpers.AgregarCampo(pnl, "Fecha", 15, 32, dtpFestivo, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(pnl, "Descripcion", 250, 32, txtFestivoDesc, 320, 24, 90, Nothing)
        Dim btnAdd As New Button() With {.Text = "Agregar", .Left = 780, .Top = 30, .Width = 110}
        Dim btnQuitar As New Button() With {.Text = "Quitar", .Left = 900, .Top = 30, .Width = 110}
        pnl.Controls.AddRange(New Control() {btnAdd, btnQuitar})
        AddHandler btnAdd.Click, AddressOf GuardarFestivo
        AddHandler btnQuitar.Click, AddressOf QuitarFestivo

        tab.Controls.Add(New Label() With {.Text = "Anio", .Left = 15, .Top = 103, .Width = 40})
        numAnio.SetBounds(60, 100, 90, 24)
        ' Set before the ValueChanged handler below is attached, so it does not trigger a load
        ' during construction; CargarTodo does the first load.
        numAnio.Value = Date.Today.Year
        tab.Controls.Add(numAnio)
        ' Changing the year refetches only that year's holidays.
        AddHandler numAnio.ValueChanged, Sub() CargarFestivos()

        gridFestivos.SetBounds(15, 132, 1180, 540)
        modNominaUi.PrepararGrid(gridFestivos)
        tab.Controls.Add(gridFestivos)
    End Sub

    Private Sub CargarFestivos()
        Try
            gridFestivos.DataSource = ClienteApi.NominaDiasFestivos(Convert.ToInt32(numAnio.Value))
            modNominaUi.OcultarColumnasGrid(gridFestivos, "id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub GuardarFestivo(sender As Object, e As EventArgs)
        Try
            ' Always sends id 0, so each click adds a new holiday; only the date part of the
            ' picker is kept.
            ClienteApi.NominaGuardarDiaFestivo(0, dtpFestivo.Value.Date, txtFestivoDesc.Text.Trim())
            txtFestivoDesc.Clear()
            ' Switches the year filter to the saved date's year so the new row is visible, e.g.
            ' adding a date in the following year while viewing the current one. If the year
            ' changes, ValueChanged already reloads, and the call below loads again.
            numAnio.Value = dtpFestivo.Value.Year
            CargarFestivos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub QuitarFestivo(sender As Object, e As EventArgs)
        ' Acts on the grid's current row; with nothing selected the click does nothing.
        Dim fila = FilaDe(gridFestivos)
        If fila Is Nothing Then Return
        Try
            ' The id comes from the column hidden in the grid, not from any input.
            ClienteApi.NominaEliminarDiaFestivo(Convert.ToInt32(fila("id")))
            CargarFestivos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Variables de reglas"
    Private Sub ConstruirVariables(tab As TabPage)
        txtVariableId.Visible = False
        tab.Controls.Add(txtVariableId)
        Dim pnl As New GroupBox() With {.Text = "Variable", .Left = 15, .Top = 10, .Width = 1180, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(pnl)
        UiHelpers.AgregarCampo(pnl, "Nombre", 15, 32, txtVariableNombre, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(pnl, "Descripcion", 300, 32, txtVariableDesc, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(pnl, "Tipo", 625, 32, cboVariableTipo, 110, 24, 40, Nothing)
        ' Fixed list of data types; the first one is the default.
        cboVariableTipo.Items.AddRange(New Object() {"NUMERO", "TEXTO", "FECHA"})
        cboVariableTipo.SelectedIndex = 0
        chkVariableActiva.SetBounds(787, 32, 75, 24)
        pnl.Controls.Add(chkVariableActiva)
        AgregarBotones(pnl, 870, AddressOf LimpiarVariable, AddressOf GuardarVariable)

        gridVariables.SetBounds(15, 100, 1180, 570)
        modNominaUi.PrepararGrid(gridVariables)
        tab.Controls.Add(gridVariables)
        AddHandler gridVariables.SelectionChanged,
            Sub()
                Dim fila = FilaDe(gridVariables)
                If fila IsNot Nothing Then
                    txtVariableId.Text = fila("id").ToString()
                    txtVariableNombre.Text = fila("nombre").ToString()
                    txtVariableDesc.Text = fila("descripcion").ToString()
                    ' Sets the combo by text from the row's tipo_dato column.
                    cboVariableTipo.Text = fila("tipo_dato").ToString()
                    chkVariableActiva.Checked = Convert.ToBoolean(fila("activo"))
                End If
            End Sub
    End Sub

    Private Sub CargarVariables()
        Try
            gridVariables.DataSource = ClienteApi.NominaVariables()
            modNominaUi.OcultarColumnasGrid(gridVariables, "id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The type combo keeps its current choice when clearing.
    ''' </summary>
    Private Sub LimpiarVariable()
        txtVariableId.Clear()
        txtVariableNombre.Clear()
        txtVariableDesc.Clear()
        chkVariableActiva.Checked = True
    End Sub

    Private Sub GuardarVariable(sender As Object, e As EventArgs)
        Try
            ClienteApi.NominaGuardarVariable(AEntero(txtVariableId.Text), txtVariableNombre.Text.Trim(),
                txtVariableDesc.Text.Trim(), cboVariableTipo.Text, "USUARIO", chkVariableActiva.Checked)
            CargarVariables()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Jefes por sucursal"
    Private Sub ConstruirJefes(tab As TabPage)
        Dim pnl As New GroupBox() With {.Text = "Jefe", .Left = 15, .Top = 10, .Width = 1180, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(pnl)
        ' The employee field calls SeleccionarJefe with the chosen employee's id.
        modNominaUi.AgregarCampoEmpleado(Me, pnl, "Empleado", 15, 32, txtJefeEmpleado, lblJefeEmpleado,
            AddressOf SeleccionarJefe, Nothing)
        UiHelpers.AgregarCampo(pnl, "Sucursal", 530, 32, cboJefeSucursal, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboJefeSucursal, False)
        Dim btnGuardar As New Button() With {.Text = "Marcar jefe", .Left = 850, .Top = 30, .Width = 120}
        Dim btnQuitar As New Button() With {.Text = "Quitar", .Left = 980, .Top = 30, .Width = 110}
        pnl.Controls.AddRange(New Control() {btnGuardar, btnQuitar})
        AddHandler btnGuardar.Click, AddressOf GuardarJefe
        AddHandler btnQuitar.Click, AddressOf QuitarJefe

        gridJefes.SetBounds(15, 100, 1180, 570)
        modNominaUi.PrepararGrid(gridJefes)
        tab.Controls.Add(gridJefes)
    End Sub

    Private Sub SeleccionarJefe(id As Integer)
        ' The id is stored before the lookup, so even when the lookup returns Nothing the save
        ' stays allowed.
        jefeEmpleadoId = id
        Dim e = ClienteApi.NominaEmpleado(id)
        If e IsNot Nothing Then
            ' Shows the employee number in the box and the full name in the label; Trim drops the
            ' extra space when one of the name parts is empty.
            txtJefeEmpleado.Text = e.NumeroEmpleado
            lblJefeEmpleado.Text = (e.Nombre & " " & e.Apellido).Trim()
            ' Preselects the employee's own branch; a null branch is passed as 0.
            modNominaUi.SeleccionarId(cboJefeSucursal, e.SucursalId.GetValueOrDefault())
        End If
    End Sub

    Private Sub CargarJefes()
        Try
            gridJefes.DataSource = ClienteApi.NominaJefes(0)
            ' Hides the three id columns and leaves only the readable ones.
            modNominaUi.OcultarColumnasGrid(gridJefes, "id", "empleado_id", "sucursal_id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub GuardarJefe(sender As Object, e As EventArgs)
        ' Both the employee and the branch must have a positive id before anything is sent.
        If jefeEmpleadoId <= 0 OrElse modNominaUi.IdSeleccionado(cboJefeSucursal) <= 0 Then
            MessageBox.Show("Elige el empleado y la sucursal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' Always sends id 0 and active = True, so each click creates a new boss entry for the
            ' employee and branch.
            ClienteApi.NominaGuardarJefe(0, jefeEmpleadoId, modNominaUi.IdSeleccionado(cboJefeSucursal), True)
            CargarJefes()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub QuitarJefe(sender As Object, e As EventArgs)
        ' Removes the boss entry of the grid's current row; with no row selected nothing happens.
        Dim fila = FilaDe(gridJefes)
        If fila Is Nothing Then Return
        Try
            ' Deletes by the row's hidden id column.
            ClienteApi.NominaEliminarJefe(Convert.ToInt32(fila("id")))
            CargarJefes()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Adds the "Nuevo" and "Guardar" pair at x left and left + 120, both at y 30 and 110 wide.
    ''' limpiar is a parameterless Action, so it is wrapped in a lambda to fit Click, while guardar
    ''' already has the EventHandler signature and is attached directly.
    ''' </summary>
    Private Sub AgregarBotones(contenedor As Control, left As Integer, limpiar As Action, guardar As EventHandler)
        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = left, .Top = 30, .Width = 110}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = left + 120, .Top = 30, .Width = 110}
        contenedor.Controls.AddRange(New Control() {btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub() limpiar()
        AddHandler btnGuardar.Click, guardar
    End Sub

    ''' <summary>
    ''' Returns the current row's data, or Nothing when there is no current row or it has no bound
    ''' item.
    ''' </summary>
    Private Function FilaDe(grid As DataGridView) As DataRowView
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return Nothing
        ' The cast requires the grid to be bound to a DataTable or DataView; any other item type
        ' throws InvalidCastException.
        Return DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)
    End Function

    ''' <summary>
    ''' Lenient integer parse: "12" gives 12, while "", "abc" or a value beyond Integer range give
    ''' 0, which the save calls treat as a new record.
    ''' </summary>
    Private Function AEntero(texto As String) As Integer
        Dim n As Integer
        Integer.TryParse(texto, n)
        Return n
    End Function
End Class
