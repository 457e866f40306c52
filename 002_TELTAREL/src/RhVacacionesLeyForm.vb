' Shows vacation balances per employee and service year, fetched from ClienteApi and filtered by
' branch, employee and two checkboxes. Selecting a period loads its movements in the lower grid.
' Cargar is the common refresh path: each filter change, button and process ends in it, and it
' then colours the rows, rebuilds the summary label and reloads the movements. The generate and
' prescribe processes take the cut-off date picker, while registering days uses its own dialog.
' The second tab edits only the day counts of the days table. The empleadoId field holds the
' employee filter, where 0 means every employee.
Imports System.Data

''' <summary>
''' Pantalla de vacaciones bajo la regla del art. 76 LFT: un saldo por cada año de
''' servicio, con su fecha de vencimiento y su fecha de prescripción. No se ve la
''' cuenta nunca sola: se ve quién debe y por qué piezas se llegó a ese número.
''' </summary>
Public Class RhVacacionesLeyForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtEmpleado As New TextBox
    Private ReadOnly lblEmpleado As New Label
    Private ReadOnly chkSoloConSaldo As New CheckBox With {.Text = "Solo con saldo", .Checked = True, .Width = 140}
    Private ReadOnly chkBajas As New CheckBox With {.Text = "Ver también los dados de baja", .Width = 240}
    Private ReadOnly lblResumen As New Label With {.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold), .AutoSize = False}
    ''' <summary>
    ''' All three grids are declared on one line, but As New in a multiple declaration gives each
    ''' name its own DataGridView instance.
    ''' </summary>
    Private ReadOnly gridPeriodos, gridMovimientos, gridTabla As New DataGridView
    Private ReadOnly dtpCorte As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly btnGenerar As New Button With {.Text = "Generar periodos", .Width = 160}
    Private ReadOnly btnPrescribir As New Button With {.Text = "Aplicar prescripción", .Width = 170}
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar dias gozados o pagados", .Width = 260}
    Private empleadoId As Integer = 0

    Public Sub New()
        Text = "Vacaciones de ley (saldos por aniversario)"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1200, 700)
        StartPosition = FormStartPosition.CenterScreen

        ' Dos pestanas: los saldos en operacion, y la tabla de dias que se
        ' puede ajustar.
        Dim tabs As New TabControl With {.Left = 12, .Top = 12, .Width = 1462, .Height = 800,
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        Controls.Add(tabs)
        ConstruirSaldos(UiHelpers.NuevaPestana(tabs, "Saldos por empleado"))
        ConstruirTabla(UiHelpers.NuevaPestana(tabs, "Tabla de dias (art. 76)"))

        ' The SelectedIndexChanged handler is attached in ConstruirSaldos before this call, so if
        ' filling the combo changes its selection, Cargar runs once here before the explicit call
        ' below.
        modNominaUi.PoblarComboSucursales(cboSucursal, True)

        TemaVisual.AplicarTema(Me)
        Cargar()
        CargarTabla()
    End Sub

    Private Sub ConstruirSaldos(pagina As TabPage)
        Dim grp As New GroupBox With {.Text = "Que ver", .Left = 10, .Top = 8, .Width = 1430, .Height = 112,
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(grp)
        UiHelpers.AgregarCampo(grp, "Sucursal", 15, 34, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto)
        ' SeleccionarEmpleado is passed as the callback that receives the id picked in the
        ' employee lookup.
        modNominaUi.AgregarCampoEmpleado(Me, grp, "Empleado", 330, 34, txtEmpleado, lblEmpleado, AddressOf SeleccionarEmpleado, cboSucursal)
        chkSoloConSaldo.SetBounds(830, 32, chkSoloConSaldo.Width, 24) : grp.Controls.Add(chkSoloConSaldo)
        chkBajas.SetBounds(15, 66, chkBajas.Width, 24) : grp.Controls.Add(chkBajas)
        lblResumen.SetBounds(270, 68, 1150, 22) : grp.Controls.Add(lblResumen)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 990, .Top = 30, .Width = 100}
        grp.Controls.Add(btnBuscar)
        Dim btnTodos As New Button With {.Text = "Ver todos", .Left = 1100, .Top = 30, .Width = 100}
        grp.Controls.Add(btnTodos)
        Dim btnRefrescar As New Button With {.Text = "Refrescar", .Left = 1210, .Top = 30, .Width = 100}
        grp.Controls.Add(btnRefrescar)

        ' Buscar and Refrescar both just rerun Cargar. The checkboxes and the branch combo reload
        ' on change, so no filter waits for a button.
        AddHandler btnBuscar.Click, Sub() Cargar()
        AddHandler btnRefrescar.Click, Sub() Cargar()
        AddHandler chkBajas.CheckedChanged, Sub() Cargar()
        ' Clears the employee filter and its visible text, so the next load lists every employee
        ' that matches the branch and checkboxes.
        AddHandler btnTodos.Click, Sub()
                                       empleadoId = 0
                                       txtEmpleado.Clear() : lblEmpleado.Text = ""
                                       Cargar()
                                   End Sub
        AddHandler chkSoloConSaldo.CheckedChanged, Sub() Cargar()
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        modNominaUi.PrepararGrid(gridPeriodos)
        gridPeriodos.SetBounds(10, 128, 1430, 322)
        pagina.Controls.Add(New Label With {
            .Text = "El derecho nace al CUMPLIR el año, no antes: a un empleado con ocho meses no se le acreditan días — su parte proporcional se paga en el finiquito. 'Generar periodos' se puede correr cuantas veces se quiera.",
            .Left = 10, .Top = 454, .Width = 1430, .Height = 32, .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right})
        gridPeriodos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        pagina.Controls.Add(gridPeriodos)
        ' Moving the current row reloads the lower grid for that period, and Cargar also calls
        ' CargarMovimientos after rebinding.
        AddHandler gridPeriodos.SelectionChanged, Sub() CargarMovimientos()

        ' Panel de movimientos del periodo que esta seleccionado arriba.
        pagina.Controls.Add(New Label With {
            .Text = "Movimientos del periodo seleccionado: de donde salio cada dia que ya no esta",
            .Left = 10, .Top = 490, .Width = 700, .Height = 18,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        modNominaUi.PrepararGrid(gridMovimientos)
        gridMovimientos.SetBounds(10, 512, 1430, 190)
        gridMovimientos.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        pagina.Controls.Add(gridMovimientos)

        Dim grpAcciones As New GroupBox With {
            .Text = "Procesos",
            .Left = 10, .Top = 712, .Width = 1430, .Height = 66,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        pagina.Controls.Add(grpAcciones)
        ' This cut-off date is read by Generar and Prescribir only. RegistrarConsumo asks for its
        ' own date in the dialog.
        UiHelpers.AgregarCampo(grpAcciones, "Al dia", 15, 28, dtpCorte, 130, 24, 50)
        btnGenerar.SetBounds(220, 24, btnGenerar.Width, 28)
        btnPrescribir.SetBounds(455, 24, btnPrescribir.Width, 28)
        btnRegistrar.SetBounds(660, 24, btnRegistrar.Width, 28)
        grpAcciones.Controls.AddRange({btnGenerar, btnPrescribir, btnRegistrar})
        AddHandler btnGenerar.Click, AddressOf Generar
        AddHandler btnPrescribir.Click, AddressOf Prescribir
        AddHandler btnRegistrar.Click, AddressOf RegistrarConsumo
        Dim tip As New ToolTip
        tip.SetToolTip(btnGenerar, "Crea los periodos de los aniversarios YA CUMPLIDOS. Correrlo dos veces no duplica ni pisa saldos.")
        tip.SetToolTip(btnPrescribir, "Cierra los periodos vencidos y deja el movimiento que explica los dias que se perdieron.")
    End Sub

    Private Sub ConstruirTabla(pagina As TabPage)
        ' La tabla art.76 vigente: es la que se ajusta segun la empresa y
        ' la que usa el generador para calcular el DERECHO de cada periodo nuevo.
        ' Solo se editan los dias.
        pagina.Controls.Add(New Label With {
            .Text = "Dias de vacaciones por año de servicio. Son los del art. 76 vigente; si esta empresa da mas, cambia el numero y guarda. Cambiarlos NO recalcula los periodos ya generados: un periodo emitido es un derecho reconocido, y recalcularlo le quitaria dias a quien ya los tenia.",
            .Left = 12, .Top = 12, .Width = 1400, .Height = 46,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right})
        modNominaUi.PrepararGrid(gridTabla)
        ' The whole grid is made editable here. The per-column lock can only be applied in
        ' CargarTabla, because the columns exist only once the DataSource is bound.
        gridTabla.ReadOnly = False ' SOLO se edita la columna de dias; el resto se bloquea al cargar
        gridTabla.SetBounds(12, 66, 700, 620)
        gridTabla.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        pagina.Controls.Add(gridTabla)
        Dim btnGuardarTabla As New Button With {.Text = "Guardar los dias", .Left = 12, .Top = 698, .Width = 160,
                                               .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pagina.Controls.Add(btnGuardarTabla)
        AddHandler btnGuardarTabla.Click, AddressOf GuardarTabla
    End Sub

    ''' <summary>
    ''' Non-positive ids are ignored. The id is stored before the name lookup, so if NominaEmpleado
    ''' throws, the filter still applies with an empty label and Cargar still runs.
    ''' </summary>
    Private Sub SeleccionarEmpleado(id As Integer)
        If id <= 0 Then Return
        empleadoId = id
        Try
            Dim emp = ClienteApi.NominaEmpleado(id)
            lblEmpleado.Text = (emp.Nombre & " " & emp.Apellido).Trim()
            txtEmpleado.Text = If(emp.NumeroEmpleado, "")
        Catch
            lblEmpleado.Text = ""
        End Try
        Cargar()
    End Sub

    ''' <summary>
    ''' Loads the periods with the four current filters, hides the key columns, then sets titles and
    ''' column order. The steps that follow run in order: colours need the bound rows, the summary
    ''' reads the same DataTable, and the movements follow the current row. An exception in any step
    ''' shows a warning and leaves the grid as the failed step left it.
    ''' </summary>
    Private Sub Cargar()
        Try
            Dim dt = ClienteApi.RhVacacionesPeriodos(empleadoId, modNominaUi.IdSeleccionado(cboSucursal),
                                                    chkSoloConSaldo.Checked, chkBajas.Checked)
            gridPeriodos.DataSource = dt
            modNominaUi.OcultarColumnasGrid(gridPeriodos, {"id", "empleado_id", "numero_empleado", "inicio"})
            modNominaUi.TitularColumnas(gridPeriodos, New Dictionary(Of String, String) From {
                {"empleado", "Empleado"}, {"anio_servicio", "Año"}, {"fin", "Cumplió"},
                {"prescribe", "Prescribe"}, {"dias_derecho", "Derecho"}, {"dias_gozados", "Gozados"},
                {"dias_pagados", "Pagados"}, {"dias_saldo", "SALDO"}, {"situacion", "Situación"}})
            ' Each name's position becomes its DisplayIndex, so "empleado" goes to 0 and
            ' "situacion" to 8. The Contains check skips any column the query did not return
            ' instead of throwing.
            Dim orden() As String = {"empleado", "anio_servicio", "dias_derecho", "dias_gozados",
                                     "dias_pagados", "dias_saldo", "fin", "prescribe", "situacion"}
            For i = 0 To orden.Length - 1
                If gridPeriodos.Columns.Contains(orden(i)) Then gridPeriodos.Columns(orden(i)).DisplayIndex = i
            Next
            Pintar()
            Resumir(dt)
            CargarMovimientos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the situacion text exactly and case-sensitively. Any other value keeps the grid's
    ''' default row style.
    ''' </summary>
    Private Sub Pintar()
        For Each row As DataGridViewRow In gridPeriodos.Rows
            ' If(...) turns Nothing into an empty string, which falls through every case and
            ' leaves the row unstyled.
            Select Case If(row.Cells("situacion").Value, "").ToString()
                Case "PRESCRITO"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(255, 220, 220)
                    row.DefaultCellStyle.ForeColor = Color.FromArgb(150, 30, 20)
                Case "Por prescribir"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 205)
                Case "Cerrado", "Sin saldo"
                    row.DefaultCellStyle.ForeColor = Color.Gray
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Totals only the rows the server returned, so with "Solo con saldo" checked the counts cover
    ''' just periods with a balance. For example, rows with saldo 6, 2.5 and 0, one of them
    ''' PRESCRITO, give "3 periodo(s) | Saldo total 8.5 día(s) | Prescritos 1 | Por prescribir 0",
    ''' shown in red. A null dias_saldo makes Convert.ToDecimal throw, and Cargar's Catch reports
    ''' it.
    ''' </summary>
    Private Sub Resumir(dt As DataTable)
        Dim saldo As Decimal = 0, prescritos As Integer = 0, porPrescribir As Integer = 0
        For Each r As DataRow In dt.Rows
            saldo += Convert.ToDecimal(r("dias_saldo"))
            Select Case r("situacion").ToString()
                Case "PRESCRITO" : prescritos += 1
                Case "Por prescribir" : porPrescribir += 1
            End Select
        Next
        lblResumen.Text = dt.Rows.Count & " periodo(s)   |   Saldo total " & saldo & " día(s)   |   Prescritos " & prescritos &
                          "   |   Por prescribir " & porPrescribir
        ' The label turns red as soon as one prescribed period is in the list.
        lblResumen.ForeColor = If(prescritos > 0, Color.FromArgb(160, 40, 20), Color.Black)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row or the row is not bound to a DataRowView.
    ''' Callers must check for that before reading columns.
    ''' </summary>
    Private Function PeriodoSeleccionado() As DataRowView
        If gridPeriodos.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(gridPeriodos.CurrentRow.DataBoundItem, DataRowView)
    End Function

    ' Panel de lectura: el funcionario selecciona un periodo arriba y ve, abajo,
    ' exactamente de donde salio cada dia que ya no esta.
    Private Sub CargarMovimientos()
        ' With nothing selected, the lower grid is emptied so that another period's movements do
        ' not stay on screen. The period key comes from the hidden "id" column.
        Dim fila = PeriodoSeleccionado()
        If fila Is Nothing Then gridMovimientos.DataSource = Nothing : Return
        Try
            gridMovimientos.DataSource = ClienteApi.RhVacacionesMovimientos(Convert.ToInt32(fila("id")))
            modNominaUi.OcultarColumnasGrid(gridMovimientos, {"id"})
            modNominaUi.TitularColumnas(gridMovimientos, New Dictionary(Of String, String) From {
                {"tipo", "Tipo"}, {"dias", "Dias"}, {"fecha", "Fecha"},
                {"observaciones", "Observaciones"}, {"usuario", "Capturo"}, {"capturado", "Cuando"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the selected branch and the cut-off date, and the API returns how many new periods it
    ''' created. Cargar runs before the message, so the new rows are already listed behind the
    ''' dialog. The Finally block restores the cursor even when the call fails.
    ''' </summary>
    Private Sub Generar(sender As Object, e As EventArgs)
        Try
            Cursor = Cursors.WaitCursor
            Dim creados = ClienteApi.RhVacacionesGenerar(modNominaUi.IdSeleccionado(cboSucursal), dtpCorte.Value.Date)
            Cargar()
            MessageBox.Show(creados & " periodo(s) nuevos generados." & Environment.NewLine & Environment.NewLine &
                            "Correrlo otra vez no duplica: solo agrega los aniversarios que se hayan cumplido desde entonces.",
                            "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al generar: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The confirmation comes before any call. Only the cut-off date is sent, so the branch and
    ''' employee filters on screen do not narrow which periods are prescribed.
    ''' </summary>
    Private Sub Prescribir(sender As Object, e As EventArgs)
        If Not modNominaUi.ConfirmarAccion(Me, "Vacaciones",
                "Se van a dar por prescritos los saldos cuya fecha ya pasó." & Environment.NewLine & Environment.NewLine &
                "Esto EXTINGUE días ya ganados. Queda registrado con fecha y usuario, pero no se deshace solo." &
                Environment.NewLine & Environment.NewLine & "¿Continuar?") Then Return
        Try
            Dim vencidos = ClienteApi.RhVacacionesPrescribir(dtpCorte.Value.Date)
            Cargar()
            MessageBox.Show(vencidos & " periodo(s) prescritos.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a selected employee, because days are registered against the employee and not against
    ''' the highlighted period. The API decides which periods absorb them.
    ''' </summary>
    Private Sub RegistrarConsumo(sender As Object, e As EventArgs)
        If empleadoId <= 0 Then
            MessageBox.Show("Elige primero al empleado con la lupa (F9).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The dialog is built in a Using block, so it is disposed after ShowDialog returns,
        ' whether it was accepted or not.
        Using f As New Form With {.Text = "Registrar dias", .Width = 460, .Height = 260,
                                  .FormBorderStyle = FormBorderStyle.FixedDialog,
                                  .StartPosition = FormStartPosition.CenterParent,
                                  .MaximizeBox = False, .MinimizeBox = False}
            Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            ' The chosen item's text is sent as the movement type. The list is DropDownList, so
            ' only these two values can reach the API.
            cbo.Items.AddRange(New String() {"GOCE", "PAGO"}) : cbo.SelectedIndex = 0
            ' The spinner accepts half days up to 400, with two decimals, so no zero or negative
            ' amount can be sent.
            Dim nud As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 400D, .Minimum = 0.5D, .Value = 1D}
            Dim dtp As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
            Dim motivo As New TextBox With {.MaxLength = 200}
            UiHelpers.AgregarCampo(f, "Tipo", 15, 20, cbo, 150, 24, 60)
            UiHelpers.AgregarCampo(f, "Dias", 15, 55, nud, 100, 24, 60)
            UiHelpers.AgregarCampo(f, "Fecha", 15, 90, dtp, 130, 24, 60)
            UiHelpers.AgregarCampo(f, "Motivo", 15, 125, motivo, 350, 24, 60)
            Dim btnOk As New Button With {.Text = "Registrar", .Left = 215, .Top = 170, .Width = 105,
                                          .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 330, .Top = 170, .Width = 105,
                                               .DialogResult = DialogResult.Cancel}
            f.Controls.AddRange({btnOk, btnCancelar})
            f.AcceptButton = btnOk : f.CancelButton = btnCancelar
            TemaVisual.AplicarTema(f)
            ' Cancel or closing the dialog returns without calling the API.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The API returns the days it could not apply against available balance. For
                ' example, registering 5 days when it returns 2 shows "Se registraron 3 dia(s)"
                ' and warns about the 2. When it returns 0 no message appears and the list just
                ' reloads.
                Dim sinResolver = ClienteApi.RhVacacionesConsumir(empleadoId, nud.Value, dtp.Value.Date, cbo.Text, motivo.Text)
                If sinResolver > 0 Then
                    MessageBox.Show("Se registraron " & (nud.Value - sinResolver) & " dia(s)." & Environment.NewLine &
                                    sinResolver & " dia(s) NO se pudieron aplicar: el empleado no tiene ese saldo disponible.",
                                    Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                Cargar()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Per-column ReadOnly is set after binding, because the columns are created from the
    ''' DataTable. Every column except "dias" is locked, including any the query might add later.
    ''' </summary>
    Private Sub CargarTabla()
        Try
            gridTabla.DataSource = ClienteApi.RhVacacionesTabla()
            modNominaUi.OcultarColumnasGrid(gridTabla, {"id"})
            modNominaUi.TitularColumnas(gridTabla, New Dictionary(Of String, String) From {
                {"anio_servicio", "Desde el año"}, {"anio_servicio_hasta", "Hasta el año"},
                {"dias", "Dias"}})
            ' Solo los dias se capturan; desde el año y hasta el año son solo lectura.
            For Each col As DataGridViewColumn In gridTabla.Columns
                col.ReadOnly = col.Name <> "dias"
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one call per row, changed or not, and only the id and days of each row. If a call
    ''' fails partway, the earlier rows stay saved, the rest are not sent, and the grid is not
    ''' reloaded. After a full save the table is reloaded, so the grid shows what the server now
    ''' holds.
    ''' </summary>
    Private Sub GuardarTabla(sender As Object, e As EventArgs)
        Dim dt = TryCast(gridTabla.DataSource, DataTable)
        If dt Is Nothing Then Return
        Try
            For Each fila As DataRow In dt.Rows
                ' Solo se guarda el campo de dias; desde y hasta no se tocan.
                ClienteApi.RhVacacionesGuardarDiasTabla(Convert.ToInt32(fila("id")), Convert.ToInt32(fila("dias")))
            Next
            MessageBox.Show("Tabla guardada. Los periodos ya generados no cambian.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarTabla()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
