''' <summary>
''' Alta y seguimiento de creditos. Un credito se da de baja al terminar, no se borra:
''' asi el historial de retenciones sobrevive.
''' </summary>
Public Class RhCreditosForm
    Inherits Form

    ''' <summary>
    ''' Each control is created once with the form and reused for every credit shown. The
    ''' NumericUpDown and DateTimePicker settings in these declarations set the ranges the form can
    ''' hold and send.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly chkSoloActivos As New CheckBox With {.Text = "Solo vigentes", .Checked = True, .Width = 140}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly gridMovimientos As New DataGridView

    Private ReadOnly txtEmpleado As New TextBox
    Private ReadOnly lblEmpleado As New Label
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtNumero As New TextBox With {.MaxLength = 30}
    Private ReadOnly cboTipoDescuento As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The value accepts 0 to 999999 with four decimals. A loaded valor_descuento outside that
    ''' range makes NumericUpDown throw when SeleccionarCredito assigns it.
    ''' </summary>
    Private ReadOnly nudValor As New NumericUpDown With {.DecimalPlaces = 4, .Maximum = 999999, .Increment = 0.01D}
    Private ReadOnly lblAyudaValor As New Label With {.Width = 420, .ForeColor = TemaVisual.TextoSuave}
    Private ReadOnly nudSaldoInicial As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 9999999, .Increment = 100}
    Private ReadOnly lblSaldoActual As New Label With {.Width = 260, .Font = TemaVisual.FuenteNegrita}
    Private ReadOnly dtpInicio As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' ShowCheckBox lets the end date be left empty. Guardar reads Checked and sends no end date
    ''' when the box is clear.
    ''' </summary>
    Private ReadOnly dtpFin As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Vigente", .Checked = True, .Width = 110}
    Private ReadOnly txtObservaciones As New TextBox With {.MaxLength = 250}

    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 110}
    Private ReadOnly btnRetener As New Button With {.Text = "Registrar retencion", .Width = 170}
    Private ReadOnly btnBaja As New Button With {.Text = "Dar de baja", .Width = 130}

    ''' <summary>
    ''' Editing state shared by every handler. creditoId 0 means the form holds a new credit, so
    ''' Guardar sends Id 0. Retener and DarDeBaja refuse to act until a saved credit is selected.
    ''' </summary>
    Private creditoId As Integer = 0
    Private empleadoId As Integer = 0
    ''' <summary>
    ''' This is the balance of the selected row as last loaded, not recomputed locally. Retener uses
    ''' it both to block retentions when it is zero or less and as the dialog's upper limit.
    ''' </summary>
    Private saldoActual As Decimal = 0

    Public Sub New()
        Text = "Creditos y retenciones (INFONAVIT / FONACOT)"
        Width = 1500
        Height = 900
        MinimumSize = New Size(1200, 720)
        StartPosition = FormStartPosition.CenterScreen

        Dim pnl As New GroupBox With {.Text = "Credito", .Left = 15, .Top = 12, .Width = 1450, .Height = 190, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnl)

        UiHelpers.AgregarCampo(pnl, "Sucursal", 15, 30, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The employee field reports the chosen id through SeleccionarEmpleado. It also receives
        ' the branch combo.
        modNominaUi.AgregarCampoEmpleado(Me, pnl, "Empleado", 330, 30, txtEmpleado, lblEmpleado, AddressOf SeleccionarEmpleado, cboSucursal)

        UiHelpers.AgregarCampo(pnl, "Tipo", 15, 66, cboTipo, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboTipo.Items.AddRange(New Object() {"INFONAVIT", "FONACOT", "PENSION_ALIMENTICIA"})
        cboTipo.SelectedIndex = 0
        UiHelpers.AgregarCampo(pnl, "Numero", 330, 66, txtNumero, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(pnl, "Inicia", 620, 66, dtpInicio, 130, 24, 50, Nothing)
        UiHelpers.AgregarCampo(pnl, "Termina", 830, 66, dtpFin, 130, 24, 60, Nothing)

        UiHelpers.AgregarCampo(pnl, "Descuento", 15, 102, cboTipoDescuento, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboTipoDescuento.Items.AddRange(New Object() {"CUOTA_FIJA", "PORCENTAJE", "VSM"})
        cboTipoDescuento.SelectedIndex = 0
        UiHelpers.AgregarCampo(pnl, "Valor", 330, 102, nudValor, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        lblAyudaValor.SetBounds(600, 105, lblAyudaValor.Width, 20)
        pnl.Controls.Add(lblAyudaValor)
        ' This keeps the help label in step with the discount type. SelectedIndex was set before
        ' the handler existed, so the constructor also calls ExplicarValor once near the end.
        AddHandler cboTipoDescuento.SelectedIndexChanged, Sub() ExplicarValor()

        UiHelpers.AgregarCampo(pnl, "Saldo inicial", 15, 138, nudSaldoInicial, 140, 24, 90, Nothing)
        lblSaldoActual.SetBounds(330, 141, lblSaldoActual.Width, 20)
        pnl.Controls.Add(lblSaldoActual)
        chkActivo.SetBounds(620, 138, chkActivo.Width, 24)
        pnl.Controls.Add(chkActivo)
        UiHelpers.AgregarCampo(pnl, "Notas", 760, 138, txtObservaciones, 370, 24, 50, Nothing)

        btnNuevo.SetBounds(1200, 30, btnNuevo.Width, 28)
        btnGuardar.SetBounds(1200, 66, btnGuardar.Width, 28)
        btnRetener.SetBounds(1200, 102, btnRetener.Width, 28)
        btnBaja.SetBounds(1200, 138, btnBaja.Width, 28)
        pnl.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnRetener, btnBaja})
        ' "Nuevo" only resets the fields and ids; nothing is sent until Guardar.
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnRetener.Click, AddressOf Retener
        AddHandler btnBaja.Click, AddressOf DarDeBaja

        Dim pnlBuscar As New GroupBox With {.Text = "Buscar", .Left = 15, .Top = 212, .Width = 1450, .Height = 66, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnlBuscar)
        UiHelpers.AgregarCampo(pnlBuscar, "Texto", 15, 28, txtBuscar, 300, 24, 50, Nothing)
        Call New ToolTip().SetToolTip(txtBuscar, "Empleado, tipo o numero de credito.")
        chkSoloActivos.SetBounds(400, 26, chkSoloActivos.Width, 24)
        pnlBuscar.Controls.Add(chkSoloActivos)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 560, .Top = 24, .Width = 110}
        pnlBuscar.Controls.Add(btnBuscar)
        ' The search text has no TextChanged handler, so typing alone does not filter. The list
        ' reloads on this button, the "Solo vigentes" toggle or a branch change.
        AddHandler btnBuscar.Click, Sub() Cargar()
        AddHandler chkSoloActivos.CheckedChanged, Sub() Cargar()
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        modNominaUi.PrepararGrid(grid)
        grid.SetBounds(15, 286, 1450, 340)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(grid)
        ' Any change of current row fills the editing fields. RecargarConservando detaches this
        ' handler while it rebinds.
        AddHandler grid.SelectionChanged, AddressOf SeleccionarCredito

        Dim lblMov As New Label With {.Text = "Movimientos del credito seleccionado", .Left = 15, .Top = 636, .Width = 500, .Height = 18, .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
        Controls.Add(lblMov)
        modNominaUi.PrepararGrid(gridMovimientos)
        gridMovimientos.SetBounds(15, 658, 1450, 180)
        gridMovimientos.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(gridMovimientos)

        ' The branch combo is filled after its SelectedIndexChanged handler is attached, so
        ' filling it may already trigger Cargar. Limpiar runs last so the form opens in new-credit
        ' state, whatever the binding did to the fields.
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
        TemaVisual.AplicarTema(Me)
        ExplicarValor()
        Cargar()
        Limpiar()
    End Sub

    ''' <summary> El significado del Valor cambia con el tipo de descuento; se lo
    ''' explicamos al capturista para que no se equivoque. </summary>
    Private Sub ExplicarValor()
        ' The match is on the combo's text. Any text other than PORCENTAJE or VSM, CUOTA_FIJA
        ' included, gets the fixed-amount explanation.
        Select Case cboTipoDescuento.Text
            Case "PORCENTAJE"
                lblAyudaValor.Text = "Porcentaje del salario (INFONAVIT lo expresa asi en algunos creditos)."
            Case "VSM"
                lblAyudaValor.Text = "Veces salario minimo mensual: el descuento se calcula contra el salario minimo vigente."
            Case Else
                lblAyudaValor.Text = "Cuota fija en pesos por periodo de nomina."
        End Select
    End Sub

    Private Sub SeleccionarEmpleado(id As Integer)
        ' Non-positive ids are ignored, leaving the previous empleadoId in place.
        If id <= 0 Then Return
        empleadoId = id
        Try
            Dim emp As EmpleadoNominaDTO = ClienteApi.NominaEmpleado(id)
            ' Name and surname are joined and trimmed, so a missing surname leaves no trailing
            ' space.
            lblEmpleado.Text = (emp.Nombre & " " & emp.Apellido).Trim
            txtEmpleado.Text = If(emp.NumeroEmpleado, "")
        Catch
            ' If the lookup fails, empleadoId keeps the new id and only the label is blanked.
            lblEmpleado.Text = ""
        End Try
    End Sub

    Private Sub Cargar()
        Try
            ' The list is filtered by branch, search text and the vigentes flag. If the call
            ' throws, DataSource is not reassigned and the grid keeps its previous rows.
            grid.DataSource = ClienteApi.RhCreditos(modNominaUi.IdSeleccionado(cboSucursal), txtBuscar.Text, chkSoloActivos.Checked)
            ' These columns are hidden, not removed. SeleccionarCredito and RecargarConservando
            ' still read id, empleado_id, activo and observaciones from the bound rows.
            modNominaUi.OcultarColumnasGrid(grid, "id", "empleado_id", "activo", "observaciones")
            modNominaUi.TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"empleado", "Empleado"}, {"tipo", "Tipo"}, {"numero_credito", "Numero"},
                {"tipo_descuento", "Descuento"}, {"valor_descuento", "Valor"},
                {"saldo_inicial", "Saldo inicial"}, {"saldo_actual", "Saldo"},
                {"inicio", "Inicia"}, {"fin", "Termina"}, {"activo_texto", "Vigente"}})
            modNominaUi.FormatearColumnasMoneda(grid, "saldo_inicial", "saldo_actual")
            ' The total is requested with the branch only. It does not receive the search text or
            ' the vigentes filter applied to the rows.
            ConteoGrid.FijarTotal(grid, ClienteApi.RhCreditosTotal(modNominaUi.IdSeleccionado(cboSucursal)))
            ConteoGrid.FijarSustantivo(grid, "creditos")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub RecargarConservando()
        ' The id is captured before reloading because rebinding would otherwise move the selection
        ' and overwrite creditoId.
        Dim id As Integer = creditoId
        Dim encontrado As Boolean = False
        ' The handler is detached so the rebind and the CurrentCell change below do not refill the
        ' form from whichever row becomes current. Finally reattaches it even if Cargar or the
        ' search throws.
        RemoveHandler grid.SelectionChanged, AddressOf SeleccionarCredito
        Try
            Cargar()
            ' CurrentCell must point at a visible cell, and the id column is hidden, so the first
            ' visible column is used instead.
            Dim col As DataGridViewColumn = grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
            For Each r As DataGridViewRow In grid.Rows
                Dim drv As DataRowView = TryCast(r.DataBoundItem, DataRowView)
                ' For example, after saving credit 42 the loop stops on the row whose hidden id is
                ' 42. If filters leave that row out, nothing is selected and the fields keep their
                ' current values.
                If col IsNot Nothing AndAlso drv IsNot Nothing AndAlso Convert.ToInt32(drv("id")) = id Then
                    grid.CurrentCell = r.Cells(col.Index)
                    encontrado = True
                    Exit For
                End If
            Next
        Finally
            AddHandler grid.SelectionChanged, AddressOf SeleccionarCredito
        End Try
        ' The form is refilled only once, and only for the reselected row. That refreshes
        ' saldoActual and the movements with the reloaded data.
        If encontrado Then SeleccionarCredito(grid, EventArgs.Empty)
    End Sub

    Private Sub SeleccionarCredito(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            Return
        End If
        ' The grid is bound to rows exposed as DataRowView, so columns are read by name, including
        ' the hidden ones.
        Dim row As DataRowView = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        creditoId = Convert.ToInt32(row("id"))
        empleadoId = Convert.ToInt32(row("empleado_id"))
        lblEmpleado.Text = row("empleado").ToString
        ' The list row gives the employee's name but not their number, so the number box is
        ' emptied rather than left showing another employee.
        txtEmpleado.Text = ""
        cboTipo.Text = row("tipo").ToString
        txtNumero.Text = row("numero_credito").ToString
        ' The list sends both dates as dd/MM/yyyy text.
        If Not IsDBNull(row("inicio")) Then dtpInicio.Value = Date.ParseExact(row("inicio").ToString, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        ' A null end date clears the picker's checkbox, so a later Guardar sends no end date.
        If IsDBNull(row("fin")) Then
            dtpFin.Checked = False
        Else
            dtpFin.Value = Date.ParseExact(row("fin").ToString, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            dtpFin.Checked = True
        End If
        cboTipoDescuento.Text = row("tipo_descuento").ToString
        nudValor.Value = Convert.ToDecimal(row("valor_descuento"))
        nudSaldoInicial.Value = Convert.ToDecimal(row("saldo_inicial"))
        ' The cached balance bounds the next retention in Retener.
        saldoActual = Convert.ToDecimal(row("saldo_actual"))
        lblSaldoActual.Text = "Saldo actual: " & FormatoPos.Moneda(saldoActual)
        chkActivo.Checked = Convert.ToBoolean(row("activo"))
        txtObservaciones.Text = row("observaciones").ToString
        ' Una vez capturado, el saldo inicial ya no se cambia: eso va por retenciones.
        nudSaldoInicial.Enabled = False
        CargarMovimientos()
    End Sub

    Private Sub CargarMovimientos()
        ' Without a saved credit there is nothing to list, so the movements grid is emptied
        ' instead of calling the API with id 0.
        If creditoId <= 0 Then
            gridMovimientos.DataSource = Nothing
            Return
        End If
        Try
            gridMovimientos.DataSource = ClienteApi.RhCreditoMovimientos(creditoId)
            modNominaUi.OcultarColumnasGrid(gridMovimientos, "id")
            modNominaUi.TitularColumnas(gridMovimientos, New Dictionary(Of String, String) From {
                {"fecha", "Fecha"}, {"importe", "Retenido"}, {"saldo_despues", "Saldo despues"},
                {"observaciones", "Observaciones"}, {"usuario", "Capturo"}, {"capturado", "Cuando"}})
            modNominaUi.FormatearColumnasMoneda(gridMovimientos, "importe", "saldo_despues")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Resetting the ids to 0 makes the next Guardar create a credit. Tipo, Descuento and branch
    ''' keep their last choice.
    ''' </summary>
    Private Sub Limpiar()
        creditoId = 0
        empleadoId = 0
        saldoActual = 0
        txtEmpleado.Clear()
        lblEmpleado.Text = ""
        txtNumero.Clear()
        txtObservaciones.Clear()
        nudValor.Value = 0D
        nudSaldoInicial.Value = 0D
        nudSaldoInicial.Enabled = True
        lblSaldoActual.Text = ""
        dtpInicio.Value = DateTime.Today
        ' An unchecked end date means the next save sends no end date.
        dtpFin.Checked = False
        chkActivo.Checked = True
        gridMovimientos.DataSource = Nothing
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            ' The DTO is built straight from the controls. With nothing selected, EmpleadoId goes
            ' out as 0 and any check is left to the API.
            Dim dto As New RhCreditoDTO With {
                .Id = creditoId, .EmpleadoId = empleadoId, .Tipo = cboTipo.Text,
                .NumeroCredito = txtNumero.Text, .TipoDescuento = cboTipoDescuento.Text,
                .ValorDescuento = nudValor.Value, .SaldoInicial = nudSaldoInicial.Value,
                .FechaInicio = dtpInicio.Value.Date,
                .FechaFin = If(dtpFin.Checked, CType(dtpFin.Value.Date, Date?), Nothing),
                .Activo = chkActivo.Checked, .Observaciones = txtObservaciones.Text
            }
            ' The returned id replaces creditoId, so a newly created credit becomes the current
            ' one. RecargarConservando then reselects it in the list.
            creditoId = ClienteApi.RhCreditoGuardar(dto)
            RecargarConservando()
            MessageBox.Show("Credito guardado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Retener(sender As Object, e As EventArgs)
        If creditoId <= 0 Then
            MessageBox.Show("Elige el credito en la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A credit with zero or negative balance cannot take a retention. This also keeps the
        ' dialog's Maximum from falling below its 0.01 Minimum.
        If saldoActual <= 0D Then
            MessageBox.Show("El credito no tiene saldo por retener.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dlg As New Form With {.Text = "Registrar retencion", .Width = 460, .Height = 240,
                                    .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                    .MaximizeBox = False, .MinimizeBox = False}
            ' The amount is bounded to 0.01 through the current balance. With a balance of
            ' 1500.00, entering 1500.00 would bring it to 0.
            Dim nudImporte As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = saldoActual, .Minimum = 0.01D}
            Dim dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
            Dim txtNota As New TextBox With {.MaxLength = 200}
            dlg.Controls.Add(New Label With {.Text = "Saldo del credito: " & FormatoPos.Moneda(saldoActual), .Left = 15, .Top = 15, .Width = 400})
            UiHelpers.AgregarCampo(dlg, "Retenido", 15, 50, nudImporte, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(dlg, "Fecha", 15, 85, dtpFecha, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(dlg, "Notas", 15, 120, txtNota, 340, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            ' Buttons with a DialogResult close the modal dialog themselves. Accept and Cancel
            ' also map Enter and Esc to them.
            Dim btnOk As New Button With {.Text = "Registrar", .Left = 215, .Top = 160, .Width = 105, .DialogResult = DialogResult.OK}
            Dim btnNo As New Button With {.Text = "Cancelar", .Left = 330, .Top = 160, .Width = 105, .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange(New Control() {btnOk, btnNo})
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnNo
            TemaVisual.AplicarTema(dlg)
            ' Anything but OK, including closing the window, abandons the retention without
            ' calling the API. Using then disposes the dialog.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' The new balance shown to the user comes from the API response, not from
                ' subtracting locally.
                Dim nuevoSaldo As Decimal = ClienteApi.RhCreditoRetener(creditoId, dtpFecha.Value.Date, nudImporte.Value, txtNota.Text)
                MessageBox.Show("Retencion registrada. Saldo: " & FormatoPos.Moneda(nuevoSaldo), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                RecargarConservando()
                ' RecargarConservando reloads movements only when it finds the row again. This
                ' call refreshes them even when the filters hide the credit.
                CargarMovimientos()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub DarDeBaja(sender As Object, e As EventArgs)
        If creditoId <= 0 Then
            MessageBox.Show("Elige el credito en la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The prompt names the employee and credit type from the form so the user can confirm
        ' which credit is affected.
        If Not modNominaUi.ConfirmarAccion(Me, Text, "Dar de baja el credito de " & lblEmpleado.Text & " (" & cboTipo.Text & ")?" & Environment.NewLine & Environment.NewLine &
                                              "Si ya tuvo retenciones NO se borra: se marca como no vigente y sus movimientos quedan.") Then Return
        Try
            ClienteApi.RhCreditoEliminar(creditoId)
            ' The form is reset before reloading, so creditoId no longer points at the credit just
            ' processed.
            Limpiar()
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
