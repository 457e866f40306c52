''' <summary>
''' Lets a user pick an employee and view or add to their work history: salary records, position,
''' branch and boss assignments, and IMSS movements, each shown in a grid on its own tab. Picking an
''' employee through the lookup sets empleadoId and calls Cargar, which fills the grids from
''' ClienteApi. Each save button sends a DTO or request to ClienteApi and then calls Cargar again,
''' so the grids show the change. The salary and IMSS tabs, and their loading, exist only when the
''' session has the nomVerSueldos permission, which is checked once at construction. While the
''' salary inputs change, Recalcular shows the integration factor and the resulting integrated daily
''' salary before anything is saved.
''' </summary>
Public Class RhHistorialLaboralForm
    Inherits Form

    ''' <summary>
    ''' Branch filter in the header. It is passed to the employee lookup, while the boss lookup gets
    ''' Nothing instead.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtEmpleado As New TextBox
    Private ReadOnly lblEmpleado As New Label
    ''' <summary>
    ''' Daily salary with two decimals. Its minimum stays at the control's default of zero, so a
    ''' fresh form computes an SDI of 0.
    ''' </summary>
    Private ReadOnly nudSalarioDiario As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 999999, .Increment = 10}
    ''' <summary>
    ''' The defaults here and on the next two controls (15 days, 12 days, 25 percent) feed the first
    ''' Recalcular run in the constructor.
    ''' </summary>
    Private ReadOnly nudDiasAguinaldo As New NumericUpDown With {.Maximum = 120, .Value = 15}
    Private ReadOnly nudDiasVacaciones As New NumericUpDown With {.Maximum = 90, .Value = 12}
    Private ReadOnly nudPrimaVacacional As New NumericUpDown With {.Maximum = 100, .Value = 25}
    Private ReadOnly dtpDesdeSalario As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboMotivo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Added only to the salary tab. Without the permission, Recalcular still writes to it, but it
    ''' is never displayed.
    ''' </summary>
    Private ReadOnly lblCalculo As New Label With {.Width = 900, .Height = 34, .ForeColor = TemaVisual.Primario}
    Private ReadOnly gridSalarios As New DataGridView
    Private ReadOnly cboPuesto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboSucursalAdsc As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtJefe As New TextBox
    Private ReadOnly lblJefe As New Label
    Private ReadOnly txtTipoContrato As New TextBox With {.MaxLength = 50}
    Private ReadOnly dtpDesdeAdsc As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtMotivoAdsc As New TextBox With {.MaxLength = 160}
    Private ReadOnly gridAdscripciones As New DataGridView
    Private ReadOnly gridImss As New DataGridView

    ''' <summary>
    ''' Zero means no employee is chosen, and every save and Cargar stop when it is zero or less.
    ''' Only SeleccionarEmpleado sets it, and only with a positive id.
    ''' </summary>
    Private empleadoId As Integer = 0
    ''' <summary>
    ''' Sent as JefeId on every assignment save. It stays 0 until a boss is looked up, and keeps the
    ''' last boss chosen even after the employee changes.
    ''' </summary>
    Private jefeId As Integer = 0
    ''' <summary>
    ''' Evaluated once when the form is created, so a permission change during the session neither
    ''' adds nor removes tabs.
    ''' </summary>
    Private ReadOnly puedeVerSueldos As Boolean = Sesion.TienePermiso("nomVerSueldos")

    Public Sub New()
        Me.Text = "Historial laboral"
        Me.Width = 1500 : Me.Height = 900
        Me.MinimumSize = New Size(1200, 720)
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim g As New GroupBox With {.Text = "Empleado", .Left = 15, .Top = 12, .Width = 1450, .Height = 74,
                                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(g)
        UiHelpers.AgregarCampo(g, "Sucursal", 15, 30, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.AgregarCampoEmpleado(Me, g, "Empleado", 330, 30, txtEmpleado, lblEmpleado, Sub(id) SeleccionarEmpleado(id), cboSucursal)

        Dim pestanas As New TabControl With {.Left = 12, .Top = 96, .Width = 1462, .Height = 716,
                                             .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pestanas)
        ' Without the permission, the assignment tab is the only tab created.
        If puedeVerSueldos Then ConstruirSalarios(UiHelpers.NuevaPestana(pestanas, "Sueldo"))
        ConstruirAdscripciones(UiHelpers.NuevaPestana(pestanas, "Puesto y jefe"))
        If puedeVerSueldos Then ConstruirImss(UiHelpers.NuevaPestana(pestanas, "Movimientos IMSS"))

        ' Both branch combos are filled by the same helper and differ only in the Boolean flag.
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
        modNominaUi.PoblarComboSucursales(cboSucursalAdsc, False)
        CargarPuestos()
        TemaVisual.AplicarTema(Me)
        ' Runs once so the calculation label shows the default values before any input is touched.
        Recalcular()
    End Sub

    Private Sub ConstruirSalarios(pagina As TabPage)
        Dim g As New GroupBox With {.Text = "Registrar un sueldo nuevo (cierra el vigente)", .Left = 10, .Top = 8,
                                    .Width = 1430, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(g)
        UiHelpers.AgregarCampo(g, "Diario", 15, 30, nudSalarioDiario, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Aguinaldo", 300, 30, nudDiasAguinaldo, 80, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Vacaciones", 500, 30, nudDiasVacaciones, 80, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Prima %", 700, 30, nudPrimaVacacional, 80, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Desde", 900, 30, dtpDesdeSalario, 130, 24, 50, Nothing)
        UiHelpers.AgregarCampo(g, "Motivo", 15, 66, cboMotivo, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboMotivo.Items.AddRange({"ALTA", "AUMENTO", "AJUSTE", "PROMOCION", "REVISION_CONTRATO"})
        ' Preselects the second entry, AUMENTO. The selected text is sent verbatim as Motivo.
        cboMotivo.SelectedIndex = 1
        lblCalculo.SetBounds(15, 100, lblCalculo.Width, lblCalculo.Height)
        g.Controls.Add(lblCalculo)
        Dim btn As New Button With {.Text = "Guardar sueldo", .Left = 1240, .Top = 62, .Width = 160}
        g.Controls.Add(btn)
        AddHandler btn.Click, AddressOf GuardarSalario
        ' Recalcular takes no parameters, and VB's relaxed delegate conversion lets it handle
        ' ValueChanged. The date and motive don't affect the calculation, so they aren't wired.
        For Each n In {nudSalarioDiario, nudDiasAguinaldo, nudDiasVacaciones, nudPrimaVacacional}
            AddHandler n.ValueChanged, AddressOf Recalcular
        Next
        modNominaUi.PrepararGrid(gridSalarios)
        gridSalarios.SetBounds(10, 166, 1430, 500)
        gridSalarios.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridSalarios)
    End Sub

    Private Sub ConstruirAdscripciones(pagina As TabPage)
        Dim g As New GroupBox With {.Text = "Registrar un cambio (cierra el vigente)", .Left = 10, .Top = 8,
                                    .Width = 1430, .Height = 120, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(g)
        UiHelpers.AgregarCampo(g, "Puesto", 15, 30, cboPuesto, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Sucursal", 350, 30, cboSucursalAdsc, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.AgregarCampoEmpleado(Me, g, "Jefe", 660, 30, txtJefe, lblJefe, Sub(id) SeleccionarJefe(id), Nothing)
        UiHelpers.AgregarCampo(g, "Contrato", 15, 70, txtTipoContrato, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Desde", 350, 70, dtpDesdeAdsc, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(g, "Motivo", 620, 70, txtMotivoAdsc, 380, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btn As New Button With {.Text = "Guardar cambio", .Left = 1240, .Top = 66, .Width = 160}
        g.Controls.Add(btn)
        AddHandler btn.Click, AddressOf GuardarAdscripcion
        modNominaUi.PrepararGrid(gridAdscripciones)
        gridAdscripciones.SetBounds(10, 136, 1430, 530)
        gridAdscripciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridAdscripciones)
    End Sub

    Private Sub ConstruirImss(pagina As TabPage)
        Dim btn As New Button With {.Text = "Generar movimiento de modificacion de salario", .Left = 10,
                                    .Top = 12, .Width = 350}
        pagina.Controls.Add(btn)
        AddHandler btn.Click, AddressOf GenerarMovimientoImss
        Dim nota As New Label With {.Text = "El movimiento nace PENDIENTE: el sistema no envia nada al IDSE, " &
                                        "sabe que hay algo que enviar -- que es lo que hoy se lleva en una " &
                                        "libreta y por eso se olvida.",
                                    .Left = 380, .Top = 16, .Width = 900, .Height = 34,
                                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(nota)
        modNominaUi.PrepararGrid(gridImss)
        gridImss.SetBounds(10, 56, 1430, 610)
        gridImss.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridImss)
    End Sub

    Private Sub CargarPuestos()
        Try
            ' A failure reading the catalog is swallowed. The position combo is then left
            ' unfilled, but the form still opens.
            modNominaUi.PoblarComboDe(cboPuesto, ClienteApi.ObtenerCatalogoGenerico("nom_puestos", True), "id",
                                      "descripcion", "(sin puesto)")
        Catch
        End Try
    End Sub

    Private Sub Recalcular()
        ' The CInt conversions are exact because the day controls have no decimal places. The
        ' premium keeps its Decimal value.
        Dim factor As Decimal = RhFactor(CInt(nudDiasAguinaldo.Value), CInt(nudDiasVacaciones.Value), nudPrimaVacacional.Value)
        ' Rounded to cents after multiplying by the factor, which is already rounded to six
        ' decimals. For example, 300.00 × 1.049315 = 314.7945, which becomes 314.79.
        Dim sdi As Decimal = Math.Round(nudSalarioDiario.Value * factor, 2)
        lblCalculo.Text = $"Factor de integracion = (365 + {nudDiasAguinaldo.Value} + {nudDiasVacaciones.Value} x {nudPrimaVacacional.Value}%) / 365 = {factor:0.000000}" &
                          $"        SDI / SBC = {FormatoPos.Moneda(sdi)}"
    End Sub

    Private Function RhFactor(diasAguinaldo As Integer, diasVacaciones As Integer, prima As Decimal) As Decimal
        ' Vacation days are weighted by the premium percent before being added to 365 and the
        ' bonus days. With 15, 12 and 25: 12 × 25 / 100 = 3, and (365 + 15 + 3) / 365 = 383 / 365
        ' ≈ 1.0493150685, which rounds to 1.049315. Decimal literals keep the whole computation in
        ' Decimal.
        Return Math.Round((365D + diasAguinaldo + (diasVacaciones * prima) / 100D) / 365D, 6)
    End Function

    Private Sub SeleccionarEmpleado(id As Integer)
        ' Non-positive ids from the lookup are ignored, keeping the previous employee and grids.
        If id <= 0 Then Return
        ' Stored before the fetch, so the history still loads for this id even if reading the name
        ' fails.
        empleadoId = id
        Try
            Dim emp = ClienteApi.NominaEmpleado(id)
            lblEmpleado.Text = $"{emp.Nombre} {emp.Apellido}".Trim()
            ' Shows the employee number, or empty text when it is Nothing.
            txtEmpleado.Text = If(emp.NumeroEmpleado, "")
        Catch
            lblEmpleado.Text = ""
        End Try
        Cargar()
    End Sub

    Private Sub SeleccionarJefe(id As Integer)
        ' Unlike SeleccionarEmpleado, this reloads nothing, because the boss is used only when an
        ' assignment is saved.
        If id <= 0 Then Return
        jefeId = id
        Try
            Dim emp = ClienteApi.NominaEmpleado(id)
            lblJefe.Text = $"{emp.Nombre} {emp.Apellido}".Trim()
            txtJefe.Text = If(emp.NumeroEmpleado, "")
        Catch
            lblJefe.Text = ""
        End Try
    End Sub

    Private Sub Cargar()
        If empleadoId <= 0 Then Return
        Try
            ' Salary and IMSS loading share this Try with the assignments. A failure there skips
            ' the assignment grid and produces a single warning.
            If puedeVerSueldos Then CargarImportes()
            gridAdscripciones.DataSource = ClienteApi.RhHistorialAdscripciones(empleadoId)
            modNominaUi.OcultarColumnasGrid(gridAdscripciones, "id")
            ' Maps API column names to display titles. "situacion" is given an empty title.
            modNominaUi.TitularColumnas(gridAdscripciones, New Dictionary(Of String, String) From {
                {"sucursal", "Sucursal"}, {"puesto", "Puesto"}, {"jefe", "Jefe"}, {"tipo_contrato", "Contrato"},
                {"vigencia_desde", "Desde"}, {"vigencia_hasta", "Hasta"}, {"motivo", "Motivo"},
                {"usuario", "Capturo"}, {"situacion", ""}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarImportes()
        gridSalarios.DataSource = ClienteApi.RhHistorialSalarios(empleadoId)
        modNominaUi.OcultarColumnasGrid(gridSalarios, "id")
        modNominaUi.TitularColumnas(gridSalarios, New Dictionary(Of String, String) From {
            {"salario_diario", "Diario"}, {"salario_diario_integrado", "SDI / SBC"},
            {"factor_integracion", "Factor"}, {"vigencia_desde", "Desde"},
            {"vigencia_hasta", "Hasta"}, {"motivo", "Motivo"}, {"usuario", "Capturo"}, {"situacion", ""}})
        modNominaUi.FormatearColumnasMoneda(gridSalarios, "salario_diario", "salario_diario_integrado")
        ' Checked first, because looking up a column that isn't there would leave nothing to set
        ' the format on. The format matches the six-decimal rounding of RhFactor.
        If gridSalarios.Columns.Contains("factor_integracion") Then _
            gridSalarios.Columns("factor_integracion").DefaultCellStyle.Format = "0.000000"

        ' IMSS movements load here too, so they refresh after a salary or assignment save, not
        ' only after a movement is generated.
        gridImss.DataSource = ClienteApi.RhHistorialImss(empleadoId)
        modNominaUi.OcultarColumnasGrid(gridImss, "id")
        modNominaUi.TitularColumnas(gridImss, New Dictionary(Of String, String) From {
            {"tipo", "Tipo"}, {"fecha_movimiento", "Fecha"}, {"sbc", "SBC"},
            {"tipo_salario", "Tipo de salario"}, {"estado", "Estado"},
            {"lote_idse", "Lote IDSE"}, {"capturado", "Capturado"}})
        modNominaUi.FormatearColumnasMoneda(gridImss, "sbc")
    End Sub

    Private Sub GuardarSalario(sender As Object, e As EventArgs)
        If empleadoId <= 0 Then
            MessageBox.Show("Elige primero al empleado con la lupa (F9).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Sends the on-screen inputs, not the computed factor or SDI. The factor inputs travel
            ' as separate fields. .Date drops the time portion of the picker value.
            ClienteApi.RhHistorialGuardarSalario(New RhSalarioDTO With {
                .EmpleadoId = empleadoId, .SalarioDiario = nudSalarioDiario.Value,
                .DiasAguinaldo = CInt(nudDiasAguinaldo.Value), .DiasVacaciones = CInt(nudDiasVacaciones.Value),
                .PrimaVacacionalPct = nudPrimaVacacional.Value, .VigenciaDesde = dtpDesdeSalario.Value.Date,
                .Motivo = cboMotivo.Text})
            ' Reloads only on success. On failure, the exception message is shown and the inputs
            ' stay as typed so they can be corrected.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub GuardarAdscripcion(sender As Object, e As EventArgs)
        If empleadoId <= 0 Then
            MessageBox.Show("Elige primero al empleado con la lupa (F9).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' IdSeleccionado reads the chosen ids from the combos. JefeId is 0 if no boss was ever
            ' picked.
            ClienteApi.RhHistorialGuardarAdscripcion(New RhAdscripcionDTO With {
                .EmpleadoId = empleadoId, .SucursalId = modNominaUi.IdSeleccionado(cboSucursalAdsc),
                .PuestoId = modNominaUi.IdSeleccionado(cboPuesto), .JefeId = jefeId,
                .TipoContrato = txtTipoContrato.Text, .VigenciaDesde = dtpDesdeAdsc.Value.Date,
                .Motivo = txtMotivoAdsc.Text})
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub GenerarMovimientoImss(sender As Object, e As EventArgs)
        If empleadoId <= 0 Then
            MessageBox.Show("Elige primero al empleado con la lupa (F9).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Only the employee id is sent, so none of this form's salary inputs are part of the
            ' request.
            ClienteApi.RhHistorialGenerarMovimientoImss(empleadoId)
            ' Reloading brings the new movement into the IMSS grid along with the other histories.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
