''' <summary>
''' La bitacora de asistencia. Dos pestanas:
'''   Checadas  – lista de entradas y salidas: se filtra por rango de
'''               fechas, sucursal, empleado, o las que no tienen empleado;
'''               se borra una checada mal registrada, o se captura una a
'''               mano (queda marcada MANUAL y va a la bitacora);
'''   Aperturas – a que hora abrio cada sucursal, y la lista de quienes
'''               pueden abrirla.
''' </summary>
Public Class ConsultaChecadasForm

    ''' <summary>
    ''' Id of the employee filtering the Checadas list; 0 means no employee filter and is what
    ''' Cargar sends when none is chosen or after "Quitar empleado".
    ''' </summary>
    Private empleadoFiltroId As Integer = 0
    ''' <summary>
    ''' Employee for the manual capture; CapturarManual refuses to run while this is 0 or less.
    ''' </summary>
    Private empleadoManualId As Integer = 0
    ''' <summary>
    ''' Employee picked in the openings tab; AgregarEncargado needs it above 0 along with a branch.
    ''' </summary>
    Private encargadoId As Integer = 0

    ''' <summary>
    ''' Both tabs are built before CargarCatalogos so the combos exist when filled, and Cargar runs
    ''' last so the first query already sees the default range (last seven days) and the filled
    ''' branch combo.
    ''' </summary>
    Public Sub New()
        Text = "Checadas"
        Width = 1420
        Height = 840
        MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen

        pestanas.Dock = DockStyle.Fill
        Controls.Add(pestanas)

        ConstruirChecadas(UiHelpers.NuevaPestana(pestanas, "Consulta y captura"))
        ConstruirAperturas(UiHelpers.NuevaPestana(pestanas, "Apertura de sucursal"))
        CargarCatalogos()
        Cargar()
        ConteoGrid.FijarTope(grid, 5000)
        ConteoGrid.FijarSustantivo(grid, "checadas")
        ' Runs after every control of both tabs has been added.
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Public entry for opening the list already filtered; with an employee id the reload goes
    ''' through SeleccionarFiltro, which reloads only if the employee lookup returns a record.
    ''' </summary>
    Public Sub Filtrar(desde As Date, hasta As Date, empleadoId As Integer)
        dtpDesde.Value = desde
        dtpHasta.Value = hasta
        If empleadoId > 0 Then
            SeleccionarFiltro(empleadoId)
        Else
            Cargar()
        End If
    End Sub

    Private Sub ConstruirChecadas(tab As TabPage)
        Dim fil As New GroupBox() With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1330,
                                        .Height = 105, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
        tab.Controls.Add(fil)
        UiHelpers.AgregarCampo(fil, "Del", 15, 30, dtpDesde, 115, 24, 35)
        UiHelpers.AgregarCampo(fil, "Al", 185, 30, dtpHasta, 115, 24, 30)
        UiHelpers.AgregarCampo(fil, "Sucursal", 350, 30, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto)
        ' The start date defaults to seven days back; the end picker keeps its own initial value.
        dtpDesde.Value = Date.Today.AddDays(-7)
        ' The callback fires when an employee is chosen in this field; this filter field is the
        ' only one that also receives the branch combo, while the manual and opening fields pass
        ' Nothing.
        modNominaUi.AgregarCampoEmpleado(Me, fil, "Empleado", 15, 68, txtEmpleado, lblEmpleado,
                                         Sub(id) SeleccionarFiltro(id), cboSucursal)
        chkSinResolver.SetBounds(660, 68, 230, 24)
        fil.Controls.Add(chkSinResolver)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 650, .Top = 28, .Width = 120}
        Dim btnBorrar As New Button() With {.Text = "Borrar checada", .Left = 780, .Top = 28, .Width = 140}
        Dim btnQuitarEmpleado As New Button() With {.Text = "Quitar empleado", .Left = 520, .Top = 66, .Width = 120}
        fil.Controls.AddRange({btnConsultar, btnBorrar, btnQuitarEmpleado})

        AddHandler btnConsultar.Click, Sub(s, ev) Cargar()
        AddHandler btnBorrar.Click, AddressOf BorrarChecada
        ' Resetting the id to 0 is what actually drops the employee filter; clearing the text
        ' alone would not change the query.
        AddHandler btnQuitarEmpleado.Click, Sub(s, ev)
                                                empleadoFiltroId = 0
                                                txtEmpleado.Clear()
                                                lblEmpleado.Text = ""
                                                Cargar()
                                            End Sub

        Dim manual As New GroupBox() With {.Text = "Capturar una checada a mano (queda marcada como MANUAL y en la bitacora)",
                                           .Left = 15, .Top = 125, .Width = 1330, .Height = 105,
                                           .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
        tab.Controls.Add(manual)
        modNominaUi.AgregarCampoEmpleado(Me, manual, "Empleado", 15, 32, txtEmpleadoManual, lblEmpleadoManual,
                                         Sub(id) SeleccionarManual(id), Nothing)
        lblEmpleadoManual.Width = 190
        UiHelpers.AgregarCampo(manual, "Fecha", 440, 32, dtpFechaManual, 115, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(manual, "Hora", 650, 32, dtpHoraManual, 90, 24, 45)
        UiHelpers.AgregarCampo(manual, "Marca", 795, 32, cboTipoMarca, 110, 24, 50)
        ' The item order matters: SelectedIndex is sent as the mark type in CapturarManual, so
        ' index 0 is Entrada and 1 is Salida, the same codes the grid formatter translates back.
        cboTipoMarca.Items.AddRange(New Object() {"Entrada", "Salida"})
        cboTipoMarca.SelectedIndex = 0
        Dim btnCapturar As New Button() With {.Text = "Capturar", .Left = 15, .Top = 66, .Width = 130}
        manual.Controls.Add(btnCapturar)
        AddHandler btnCapturar.Click, AddressOf CapturarManual

        grid.SetBounds(15, 240, 1330, 495)
        modNominaUi.PrepararGrid(grid)
        tab.Controls.Add(grid)
        ' Turns the numeric tipo_marca code into text for display only: 0 shows "Entrada", 1
        ' "Salida", 3 "Otro (3)"; null, DBNull or non-numeric values are left as they are.
        AddHandler grid.CellFormatting, Sub(s, ev)
                                            Dim t As Integer
                                            If ev.RowIndex >= 0 AndAlso ev.ColumnIndex >= 0 AndAlso grid.Columns(ev.ColumnIndex).Name = "tipo_marca" AndAlso
                                               ev.Value IsNot Nothing AndAlso ev.Value IsNot DBNull.Value AndAlso
                                               Integer.TryParse(ev.Value.ToString(), t) Then
                                                ev.Value = If(t = 1, "Salida", If(t = 0, "Entrada", "Otro (" & t & ")"))
                                                ev.FormattingApplied = True
                                            End If
                                        End Sub
    End Sub

    Private Sub ConstruirAperturas(tab As TabPage)
        tab.Padding = New Padding(15, 10, 15, 10)
        ' This Fill panel is added before the Dock Top group on purpose: WinForms docks the most
        ' recently added control first, so the filter takes the top strip and the panel fills what
        ' remains.
        Dim parte As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 10, 0, 0)}
        tab.Controls.Add(parte)
        Dim fil As New GroupBox() With {.Text = "A que hora abrio cada sucursal", .Height = 70, .Dock = DockStyle.Top}
        tab.Controls.Add(fil)
        UiHelpers.AgregarCampo(fil, "Del", 15, 28, dtpApDesde, 115, 24, 35)
        UiHelpers.AgregarCampo(fil, "Al", 185, 28, dtpApHasta, 115, 24, 30)
        UiHelpers.AgregarCampo(fil, "Sucursal", 350, 28, cboSucursalApertura, 220, 24, UiHelpers.AnchoLabelCompacto)
        ' The openings range defaults to the last fifteen days.
        dtpApDesde.Value = Date.Today.AddDays(-15)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 660, .Top = 26, .Width = 120}
        fil.Controls.Add(btnConsultar)
        AddHandler btnConsultar.Click, Sub(s, ev) CargarAperturas()
        ' Changing the branch reloads only the list of who may open it; the openings grid waits
        ' for "Consultar".
        AddHandler cboSucursalApertura.SelectedIndexChanged, Sub(s, ev) CargarEncargados()

        modNominaUi.PrepararGrid(gridAperturas)
        gridAperturas.Dock = DockStyle.Fill
        parte.Controls.Add(gridAperturas)

        ' Added after the Fill grid so it is docked first on the right and the openings grid fills
        ' the rest of the panel.
        Dim encargados As New GroupBox() With {.Text = "Quien puede abrir esta sucursal", .Width = 455, .Dock = DockStyle.Right}
        parte.Controls.Add(encargados)
        modNominaUi.AgregarCampoEmpleado(Me, encargados, "Empleado", 15, 30, txtEncargado, lblEncargado,
                                         Sub(id) SeleccionarEncargado(id), Nothing)
        Dim btnAgrEnc As New Button() With {.Text = "Agregar", .Left = 15, .Top = 68, .Width = 110}
        Dim btnQuitarEnc As New Button() With {.Text = "Quitar", .Left = 135, .Top = 68, .Width = 110}
        encargados.Controls.AddRange({btnAgrEnc, btnQuitarEnc})
        AddHandler btnAgrEnc.Click, AddressOf AgregarEncargado
        AddHandler btnQuitarEnc.Click, AddressOf QuitarEncargado

        gridEncargados.SetBounds(15, 105, 425, 520)
        gridEncargados.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(gridEncargados)
        encargados.Controls.Add(gridEncargados)
    End Sub

    ''' <summary>
    ''' The filter combo receives True and the openings combo False.
    ''' </summary>
    Private Sub CargarCatalogos()
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
        modNominaUi.PoblarComboSucursales(cboSucursalApertura, False)
    End Sub

    ''' <summary>
    ''' The id is stored before the lookup, so if no employee comes back the filter still applies to
    ''' the next "Consultar" while the text box and label keep their old values.
    ''' </summary>
    Private Sub SeleccionarFiltro(id As Integer)
        empleadoFiltroId = id
        Dim emp As EmpleadoNominaDTO = ClienteApi.NominaEmpleado(id)
        If emp IsNot Nothing Then
            txtEmpleado.Text = emp.NumeroEmpleado
            lblEmpleado.Text = (emp.Nombre & " " & emp.Apellido).Trim()
            Cargar()
        End If
    End Sub

    Private Sub SeleccionarManual(id As Integer)
        empleadoManualId = id
        Dim emp As EmpleadoNominaDTO = ClienteApi.NominaEmpleado(id)
        If emp IsNot Nothing Then
            txtEmpleadoManual.Text = emp.NumeroEmpleado
            lblEmpleadoManual.Text = (emp.Nombre & " " & emp.Apellido).Trim()
        End If
    End Sub

    Private Sub SeleccionarEncargado(id As Integer)
        encargadoId = id
        Dim emp As EmpleadoNominaDTO = ClienteApi.NominaEmpleado(id)
        If emp IsNot Nothing Then
            txtEncargado.Text = emp.NumeroEmpleado
            lblEncargado.Text = (emp.Nombre & " " & emp.Apellido).Trim()
        End If
    End Sub

    ''' <summary>
    ''' Dates go without their time part; the branch id comes from the combo and the checkbox asks
    ''' for checadas without an employee.
    ''' </summary>
    Private Sub Cargar()
        Try
            grid.DataSource = ClienteApi.ChecadoresChecadas(dtpDesde.Value.Date, dtpHasta.Value.Date,
                                                            empleadoFiltroId, modNominaUi.IdSeleccionado(cboSucursal),
                                                            chkSinResolver.Checked)
            ' The id columns stay in the bound data, where BorrarChecada reads "id", but are
            ' hidden from view.
            modNominaUi.OcultarColumnasGrid(grid, New String() {"id", "empleado_id", "reloj_id", "sucursal_reloj_id"})
            modNominaUi.TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"fecha_hora", "Fecha y hora"}, {"numero_checada", "Enrolamiento"}, {"empleado", "Empleado"},
                {"numero_empleado", "Numero"}, {"reloj", "Checador"}, {"sucursal", "Sucursal"},
                {"tipo_marca", "Marca"}, {"es_excepcion", "Otra sucursal"}, {"origen_registro", "Origen"},
                {"fecha_descarga", "Descargada"}
            })
            ' Colors are applied row by row after each new DataSource, because rebinding rebuilds
            ' the rows: a blank employee (Nothing or DBNull both give "") gets a pale amber
            ' background, and a checada flagged es_excepcion gets dark orange text.
            For Each fila As DataGridViewRow In grid.Rows
                If (If(fila.Cells("empleado").Value, "").ToString() = "") Then
                    fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 245, 220)
                End If
                If Convert.ToBoolean(If(fila.Cells("es_excepcion").Value, False)) Then
                    fila.DefaultCellStyle.ForeColor = Color.DarkOrange
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CapturarManual(sender As Object, e As EventArgs)
        If empleadoManualId <= 0 Then
            MessageBox.Show("Elige el empleado (F9 en el campo).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Joins the day from one picker with the time of day from the other; for example the
        ' chosen day plus 08:30 from the hour picker becomes that day at 08:30.
        Dim fechaHora As Date = dtpFechaManual.Value.Date.Add(dtpHoraManual.Value.TimeOfDay)
        Dim motivo As String = modNominaUi.PedirTexto(Me, "Capturar checada a mano",
            "Vas a capturar una checada de " & lblEmpleadoManual.Text & " el " & fechaHora.ToString(FormatoPos.FormatoFechaHora) & "." &
            Environment.NewLine & "Cambia su asistencia y por lo tanto su nomina. Escribe por que:")
        ' An empty reason stops before any call to the server, so nothing is recorded without one.
        If motivo = "" Then Return
        Try
            ' The mark type is the combo index: 0 Entrada, 1 Salida.
            ClienteApi.ChecadoresChecadaManual(empleadoManualId, fechaHora, cboTipoMarca.SelectedIndex, motivo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub BorrarChecada(sender As Object, e As EventArgs)
        ' Needs a selected row bound to data; without one the click does nothing.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila As DataRowView = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        ' Checadas with no employee show "(sin empleado)" in the confirmation text.
        Dim empleado As String = If(fila("empleado").ToString() = "", "(sin empleado)", fila("empleado").ToString())
        Dim motivo As String = modNominaUi.PedirTexto(Me, "Borrar checada",
            "Vas a borrar la checada de " & empleado & " del " &
            Convert.ToDateTime(fila("fecha_hora")).ToString(FormatoPos.FormatoFechaHora) & "." & Environment.NewLine & "Escribe por que:")
        If motivo = "" Then Return
        Try
            ' The hidden "id" column identifies the checada and is sent as a 64-bit value together
            ' with the typed reason; the list reloads only after a successful call.
            ClienteApi.ChecadoresEliminarChecada(Convert.ToInt64(fila("id")), motivo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarAperturas()
        Try
            gridAperturas.DataSource = ClienteApi.ChecadoresAperturas(dtpApDesde.Value.Date, dtpApHasta.Value.Date,
                                                                     modNominaUi.IdSeleccionado(cboSucursalApertura))
            modNominaUi.OcultarColumnasGrid(gridAperturas, New String() {"id", "sucursal_id", "empleado_id"})
            modNominaUi.TitularColumnas(gridAperturas, New Dictionary(Of String, String) From {
                {"fecha", "Fecha"}, {"sucursal", "Sucursal"}, {"hora_apertura", "Abrio a las"},
                {"empleado", "Abrio"}, {"hora_programada", "Debia abrir"}, {"minutos_tarde", "Min. tarde"}
            })
            For Each fila As DataGridViewRow In gridAperturas.Rows
                ' DBNull is tested first because converting it to Decimal would throw; only a
                ' positive value turns the row dark orange, so 12 minutes is highlighted while 0
                ' or a negative value is not.
                If Not Convert.IsDBNull(fila.Cells("minutos_tarde").Value) AndAlso Convert.ToDecimal(If(fila.Cells("minutos_tarde").Value, 0)) > 0 Then
                    fila.DefaultCellStyle.ForeColor = Color.DarkOrange
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarEncargados()
        Dim sucursalId As Integer = modNominaUi.IdSeleccionado(cboSucursalApertura)
        ' With no branch id above 0 it returns silently and leaves the current list in place.
        If sucursalId <= 0 Then Return
        Try
            gridEncargados.DataSource = ClienteApi.ChecadoresEncargadosApertura(sucursalId)
            modNominaUi.OcultarColumnasGrid(gridEncargados, New String() {"id", "empleado_id"})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AgregarEncargado(sender As Object, e As EventArgs)
        Dim sucursalId As Integer = modNominaUi.IdSeleccionado(cboSucursalApertura)
        ' Both the branch and the employee must be chosen before anything is sent.
        If sucursalId <= 0 OrElse encargadoId <= 0 Then
            MessageBox.Show("Elige la sucursal y el empleado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' After a successful save only the list of who may open is reloaded.
            ClienteApi.ChecadoresGuardarEncargadoApertura(sucursalId, encargadoId, True)
            CargarEncargados()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub QuitarEncargado(sender As Object, e As EventArgs)
        If gridEncargados.CurrentRow Is Nothing OrElse gridEncargados.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila As DataRowView = CType(gridEncargados.CurrentRow.DataBoundItem, DataRowView)
        Try
            ' Sends the hidden "id" of the selected row, not its empleado_id, as a 32-bit value,
            ' then reloads the list.
            ClienteApi.ChecadoresQuitarEncargadoApertura(Convert.ToInt32(fila("id")))
            CargarEncargados()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
