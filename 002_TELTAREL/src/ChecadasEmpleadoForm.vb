''' <summary>
''' Checadas por empleado: una fila por empleado y dia con su entrada, comida, salida y como llego
''' (en tiempo, tolerancia, tarde, sin entrada, falta, festivo), de la sucursal y el rango elegidos
''' (/api/checadores/checadas-por-empleado). Las llegadas tarde y las faltas se resaltan.
''' </summary>
Public Class ChecadasEmpleadoForm
    Inherits Form

    ''' <summary>
    ''' Sucursal and empleado keep the editable combo style; only cboEstado is a fixed drop-down
    ''' list.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly cboEmpleado As New ComboBox With {.Name = "cboEmpleado"}
    Private ReadOnly cboEstado As New ComboBox With {.Name = "cboEstado", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Name = "dtpDesde", .Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Name = "dtpHasta", .Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView With {.Name = "gridChecadas"}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' True while the constructor fills and positions cboSucursal, so SelectedIndexChanged does not
    ''' load employees for each intermediate selection; it is set False and the employees are loaded
    ''' once.
    ''' </summary>
    Private cargando As Boolean = True

    Public Sub New()
        Text = "Checadas por empleado"
        Width = 1200
        Height = 660
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Sucursal", 12, 16, cboSucursal, 220)
        UiHelpers.AgregarCampo(Me, "Empleado", 350, 16, cboEmpleado, 260)
        UiHelpers.AgregarCampo(Me, "Estado", 730, 16, cboEstado, 150)
        UiHelpers.AgregarCampo(Me, "Desde", 12, 50, dtpDesde, 120)
        UiHelpers.AgregarCampo(Me, "Hasta", 250, 50, dtpHasta, 120)
        Dim btnConsultar As New Button With {.Text = "Consultar", .Name = "bConsultar", .Left = 490, .Top = 44, .Width = 120, .Height = 32}
        lblEstado.SetBounds(630, 50, 540, 24)
        modNominaUi.PrepararGrid(grid)
        grid.SetBounds(12, 86, 1160, 520)
        Controls.AddRange({btnConsultar, lblEstado, grid})
        cboEstado.Items.AddRange({"TODOS", "EN_TIEMPO", "DENTRO_TOLERANCIA", "TARDE", "SIN_ENTRADA", "FALTA", "FESTIVO"})
        cboEstado.SelectedIndex = 0
        ' By default the range runs from seven days before today through today.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today
        AddHandler btnConsultar.Click, Sub() Consultar()
        ' Changing the sucursal reloads the employee list from that sucursal's employees who punch
        ' in; the grid itself only refreshes when Consultar is pressed.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() If Not cargando Then CargarEmpleados()
        ' Colours are applied again after every bind, because each new DataSource creates new
        ' rows.
        AddHandler grid.DataBindingComplete, Sub() Resaltar()

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("numero_empleado", "Num.", 60),
            SelectorColumnasGrid.ColumnaVisible("empleado", "Empleado", 200),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 90),
            SelectorColumnasGrid.ColumnaVisible("hora", "Entrada", 70),
            SelectorColumnasGrid.ColumnaVisible("comida_sale", "Sale a comer", 80),
            SelectorColumnasGrid.ColumnaVisible("comida_regresa", "Regresa", 80),
            SelectorColumnasGrid.ColumnaVisible("hora_salida", "Salida", 70),
            SelectorColumnasGrid.ColumnaVisible("estado_llegada", "Llegada", 130),
            SelectorColumnasGrid.ColumnaOpcional("sucursal", "Sucursal", 120),
            SelectorColumnasGrid.ColumnaOpcional("reloj", "Checador", 120))
        Try
            modNominaUi.PoblarComboSucursales(cboSucursal, True)
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
            cargando = False
            CargarEmpleados()
        Catch ex As Exception
            Avisar(ex.Message)
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String)
        lblEstado.ForeColor = Color.Firebrick
        lblEstado.Text = texto
    End Sub

    Private Sub CargarEmpleados()
        Try
            modNominaUi.PoblarComboDe(cboEmpleado, ClienteApi.NominaEmpleadosQueChecan(modNominaUi.IdSeleccionado(cboSucursal)),
                                      "id", "nombre_completo", "(Todos)")
        Catch ex As Exception
            Avisar(ex.Message)
        End Try
    End Sub

    Private Sub Consultar()
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Avisar("La fecha inicial no puede ser mayor a la fecha final.")
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            Dim dt = ClienteApi.ChecadoresChecadasPorEmpleado(dtpDesde.Value.Date, dtpHasta.Value.Date,
                modNominaUi.IdSeleccionado(cboEmpleado), modNominaUi.IdSeleccionado(cboSucursal), cboEstado.Text)
            grid.DataSource = dt
            ' These working columns are kept out of the column selector but stay in the table;
            ' Resaltar, for one, reads estado_filtro.
            SelectorColumnasGrid.NuncaOfrecer(grid, {"id_empleado", "id_sucursal", "estado_filtro", "comida_min", "hora_apertura", "limite_checar", "tope_entrada", "estado_jornada", "sucursal_reloj"})
            lblEstado.ForeColor = Color.Black
            ' Each row is one employee on one day, so the count is shown as days.
            lblEstado.Text = $"{dt.Rows.Count} dia(s)."
        Catch ex As Exception
            Avisar(ex.Message)
        Finally
            ' Finally puts the cursor back even when the query fails.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Resaltar()
        ' Before any query, or when the result has no estado_filtro column, nothing is coloured.
        If Not grid.Columns.Contains("estado_filtro") Then Return
        For Each fila As DataGridViewRow In grid.Rows
            ' Colour depends on estado_filtro, not on the estado_llegada that is displayed; states
            ' other than these three keep the default row colour.
            Select Case Convert.ToString(fila.Cells("estado_filtro").Value)
                Case "TARDE", "SIN_ENTRADA"
                    fila.DefaultCellStyle.BackColor = Color.MistyRose
                Case "FALTA"
                    fila.DefaultCellStyle.BackColor = Color.LightPink
                Case "FESTIVO"
                    fila.DefaultCellStyle.BackColor = Color.LightCyan
            End Select
        Next
    End Sub
End Class
