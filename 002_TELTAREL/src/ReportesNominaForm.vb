' Builds one window of payroll and attendance reports, one tab per report, where each tab pairs a
' filter group with a grid filled from a ClienteApi query and with buttons that print or export
' what was loaded. The constructor builds every tab up front, and the six money-related tabs are
' built only when the session holds the nomVerSueldos permission. Most tabs follow one pattern: a
' Construir method lays out controls and wires handlers, a Cargar method queries, titles, sizes
' and colors the grid, and a boolean loading flag keeps change handlers quiet while combos are
' being filled. Several tabs query lazily the first time they are entered, and print actions work
' from the grid or from values kept by the last query rather than querying again.
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Los reportes de nómina y asistencia, agrupados en pestañas.
''' </summary>
Public Class ReportesNominaForm
    Inherits Form

    ''' <summary>
    ''' Docked to fill the form; every report tab is appended to it in the order the constructor
    ''' calls the Construir methods, which is the order the user sees.
    ''' </summary>
    Private ReadOnly pestanas As New TabControl

    Public Sub New()
        Text = "Reportes de nomina y asistencia"
        Width = 1440
        Height = 840
        MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen
        pestanas.Dock = DockStyle.Fill
        Controls.Add(pestanas)
        ' Each Construir method receives the TabPage returned by UiHelpers.NuevaPestana and owns
        ' that page's layout and handlers from then on.
        ConstruirAsistencia(UiHelpers.NuevaPestana(pestanas, "Asistencia por empleado"))
        ConstruirDia(UiHelpers.NuevaPestana(pestanas, "Asistencia por sucursal"))
        ConstruirAperturas(UiHelpers.NuevaPestana(pestanas, "Aperturas"))
        ConstruirPorChecador(UiHelpers.NuevaPestana(pestanas, "Checadas por checador"))
        ' Without nomVerSueldos the six wage tabs are never built, so their grids and filter
        ' controls stay unparented fields and their Cargar methods cannot be reached from the
        ' window.
        If Sesion.TienePermiso("nomVerSueldos") Then
            ConstruirConceptos(UiHelpers.NuevaPestana(pestanas, "Bonos y deducciones"))
            ConstruirAdelantos(UiHelpers.NuevaPestana(pestanas, "Adelantos"))
            ConstruirPrestamos(UiHelpers.NuevaPestana(pestanas, "Prestamos"))
            ConstruirPrestamosDetallado(UiHelpers.NuevaPestana(pestanas, "Prestamos por empleado"))
            ConstruirNomina(UiHelpers.NuevaPestana(pestanas, "Nomina pagada"))
            ConstruirSaldos(UiHelpers.NuevaPestana(pestanas, "Lo que deben"))
        End If
        ConstruirEmpleadosGeneral(UiHelpers.NuevaPestana(pestanas, "Empleados general"))
        ConstruirPlantilla(UiHelpers.NuevaPestana(pestanas, "Plantilla"))
        ' Applied last, once every tab and its controls exist.
        TemaVisual.AplicarTema(Me)
    End Sub

#Region "1. Asistencia por empleado"

    Private ReadOnly gridAsistencia As New DataGridView
    Private ReadOnly dtpAsisDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpAsisHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboAsisSucursal As New ComboBox
    Private ReadOnly cboAsisEmpleado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtAsisPuntuales As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtAsisRetardos As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtAsisFaltas As New TextBox With {.ReadOnly = True}

    'el último reporte consultado queda aquí para imprimirlo sin volver a consultarlo
    Private asisEmpleados As DataTable
    ''' <summary>
    ''' Result of the last successful single-employee query. ImprimirAsistenciaEmpleado prints this
    ''' object instead of the grid, and CambiaSucursalAsistencia resets it to Nothing so a sucursal
    ''' change cannot print another sucursal's data.
    ''' </summary>
    Private asisUltimo As AsistenciaDeEmpleado
    ''' <summary>
    ''' The range that was actually queried, kept apart from the pickers so moving the dates
    ''' afterwards does not change the range printed with the last result.
    ''' </summary>
    Private asisUltimoDesde As Date
    Private asisUltimoHasta As Date
    ''' <summary>
    ''' Starts True so the SelectedIndexChanged raised while the sucursal combo is filled and
    ''' preselected does not call CambiaSucursalAsistencia before the grid and pickers are set up;
    ''' ConstruirAsistencia clears it at the very end.
    ''' </summary>
    Private asisCargando As Boolean = True

    ''' <summary>
    ''' Lays out the per-employee attendance tab: sucursal and employee pickers, a date range, three
    ''' read-only counters filled after each query, and buttons to query, print the current employee
    ''' or print every employee of the sucursal.
    ''' </summary>
    Private Sub ConstruirAsistencia(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 105, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 30, cboAsisSucursal, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Empleado", 340, 30, cboAsisEmpleado, 330, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Del", 15, 68, dtpAsisDesde, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Al", 340, 68, dtpAsisHasta, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Días puntuales", 560, 68, txtAsisPuntuales, 60, 24, 105, Nothing)
        UiHelpers.AgregarCampo(filtro, "Días con retardo", 745, 68, txtAsisRetardos, 60, 24, 115, Nothing)
        UiHelpers.AgregarCampo(filtro, "Días con falta", 940, 68, txtAsisFaltas, 60, 24, 100, Nothing)
        ' Filled with False as the second argument, unlike the multi-sucursal reports further
        ' down, and then preselected to the session's sucursal.
        modNominaUi.PoblarComboSucursales(cboAsisSucursal, False)
        modNominaUi.SeleccionarSucursalDeSesion(cboAsisSucursal)

        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 900, .Top = 26, .Width = 120}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 1030, .Top = 26, .Width = 120}
        Dim btnTodos As New Button With {.Text = "Imprimir todo", .Left = 1160, .Top = 26, .Width = 140}
        filtro.Controls.AddRange({btnConsultar, btnImprimir, btnTodos})
        AddHandler btnConsultar.Click, Sub() CargarAsistencia()
        AddHandler btnImprimir.Click, Sub() ImprimirAsistenciaEmpleado()
        AddHandler btnTodos.Click, Sub() ImprimirAsistenciaTodos()
        ' Only changes made after construction reload the employee list; the ones raised by
        ' filling and preselecting the combo are dropped by the asisCargando check.
        AddHandler cboAsisSucursal.SelectedIndexChanged, Sub(s, e)
                                                             If Not asisCargando Then CambiaSucursalAsistencia()
                                                         End Sub

        gridAsistencia.SetBounds(15, 125, 1385, 610)
        modNominaUi.PrepararGrid(gridAsistencia)
        tab.Controls.Add(gridAsistencia)
        ' The flag is cleared only after every control exists, and CambiaSucursalAsistencia is
        ' then called once explicitly because the change events during filling were suppressed.
        asisCargando = False
        CambiaSucursalAsistencia()
    End Sub

    ''' <summary>
    ''' Steps back from fecha to the most recent day whose DayOfWeek equals diaInicio (Sunday is 0).
    ''' Example: Thursday (4) with diaInicio 1 gives ((4 - 1) + 7) Mod 7 = 3, so three days back to
    ''' Monday; with diaInicio 5 it gives (4 - 5 + 7) Mod 7 = 6, back to the previous Friday. When
    ''' fecha is already that day the result is fecha itself.
    ''' </summary>
    Private Shared Function InicioDeSemanaPara(fecha As Date, diaInicio As Integer) As Date
        ' Adding 7 before Mod keeps the left operand non-negative, since VB's Mod takes the sign
        ' of the dividend and a negative remainder would move the date forward.
        Return fecha.AddDays(-(((CInt(fecha.DayOfWeek) - diaInicio) + 7) Mod 7))
    End Function

    ''' <summary>
    ''' Reloads everything that depends on the sucursal: the cached employee table, the employee
    ''' combo, and a default range covering the last complete week by that sucursal's week start. It
    ''' also clears the grid, the counters and the stored result so nothing from the previous
    ''' sucursal stays printable.
    ''' </summary>
    Private Sub CambiaSucursalAsistencia()
        Try
            Dim sucursalId As Integer = modNominaUi.IdSeleccionado(cboAsisSucursal)
            asisEmpleados = ClienteApi.NominaEmpleadosQueChecan(sucursalId)

            ' The combo gets its own two-column table so it can show "number - full name" while
            ' ValueMember stays the numeric id that IdSeleccionado reads; asisEmpleados keeps the
            ' full rows for later lookups and for printing everyone.
            Dim dt As New DataTable
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("descripcion", GetType(String))
            For Each fila As DataRow In asisEmpleados.Rows
                dt.Rows.Add(Convert.ToInt32(fila("id")), Convert.ToString(fila("numero_empleado")) & " - " & Convert.ToString(fila("nombre_completo")))
            Next
            cboAsisEmpleado.DataSource = dt
            cboAsisEmpleado.DisplayMember = "descripcion"
            cboAsisEmpleado.ValueMember = "id"

            ' Monday (DayOfWeek 1) is the fallback when the sucursal has no configuration or the
            ' config call fails; the empty Catch keeps a config error from blocking the employee
            ' list and range that were already set.
            Dim diaInicio = 1
            Try
                Dim configSucursal = ClienteApi.NominaConfigSucursal(sucursalId)
                If configSucursal IsNot Nothing Then diaInicio = configSucursal.DiaInicioSemana
            Catch
            End Try
            ' One week before the start of the current week. Example: today is Wednesday and the
            ' week starts Monday, so InicioDeSemanaPara gives this Monday, minus 7 is last Monday,
            ' and the range runs Monday through Sunday, seven days inclusive.
            Dim primerSemana As Date = InicioDeSemanaPara(Date.Today, diaInicio).AddDays(-7)
            dtpAsisDesde.Value = primerSemana
            dtpAsisHasta.Value = primerSemana.AddDays(6)
            gridAsistencia.DataSource = Nothing
            asisUltimo = Nothing
            txtAsisPuntuales.Text = ""
            txtAsisRetardos.Text = ""
            txtAsisFaltas.Text = ""
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the single query and the print-all loop so both build AsistenciaDeEmpleado the
    ''' same way: number and name come from the caller, the day rows come from one API call for the
    ''' given inclusive range.
    ''' </summary>
    Private Function ConsultarAsistenciaDe(empleadoId As Integer, numero As String, nombre As String,
                                           desde As Date, hasta As Date) As AsistenciaDeEmpleado
        Dim asistencia As New AsistenciaDeEmpleado With
            {.Numero = numero, .Nombre = nombre,
             .Dias = ClienteApi.NominaReporteAsistenciaEmpleado(empleadoId, desde, hasta)}
        Return asistencia
    End Function

    ''' <summary>
    ''' Queries one employee's attendance for the picked range, binds the day rows, sizes the known
    ''' columns, fills the three counters from the result and highlights late days. The range and
    ''' result are stored first so the print button later uses exactly this query.
    ''' </summary>
    Private Sub CargarAsistencia()
        Dim empleadoId As Integer = modNominaUi.IdSeleccionado(cboAsisEmpleado)
        ' A non-positive id is treated as no employee selected, for example when the chosen
        ' sucursal has no employees that clock in.
        If empleadoId <= 0 Then
            MessageBox.Show("Selecciona un empleado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Dates are compared without their time part; a single day (from equal to to) is allowed.
        If dtpAsisHasta.Value.Date < dtpAsisDesde.Value.Date Then
            MessageBox.Show("La fecha final no puede ser menor que la inicial.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Number and name come from the cached employee table by id; if the id is not found
            ' both go to the report as empty strings instead of failing.
            Dim fila() As DataRow = asisEmpleados.Select("id = " & CStr(empleadoId))
            Dim numero As String = If(fila.Length > 0, Convert.ToString(fila(0)("numero_empleado")), "")
            Dim nombre As String = If(fila.Length > 0, Convert.ToString(fila(0)("nombre_completo")), "")
            asisUltimoDesde = dtpAsisDesde.Value.Date
            asisUltimoHasta = dtpAsisHasta.Value.Date
            asisUltimo = ConsultarAsistenciaDe(empleadoId, numero, nombre, asisUltimoDesde, asisUltimoHasta)
            gridAsistencia.DataSource = asisUltimo.Dias
            ' Each tuple is column name, header and width; width 0 marks the one column that fills
            ' the remaining space.
            Dim columnas() = {("Dia", "Día", 240), ("Entrada", "Entrada", 70), ("Checo", "Checó", 85),
                              ("Retardo", "Retardo", 75), ("Salida", "Salida", 70), ("Salio", "Salió", 85),
                              ("Observacion", "Observación", 0)}
            ' Grid-level autosize is turned off first, otherwise the fixed widths below would be
            ' recalculated; only Observacion is switched to Fill.
            gridAsistencia.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            For Each columna In columnas
                ' Columns missing from the returned table are skipped, so a table without one of
                ' them still binds and shows.
                If gridAsistencia.Columns.Contains(columna.Item1) Then
                    Dim col = gridAsistencia.Columns(columna.Item1)
                    col.HeaderText = columna.Item2
                    If columna.Item3 > 0 Then
                        col.Width = columna.Item3
                    Else
                        col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    End If
                End If
            Next
            txtAsisPuntuales.Text = asisUltimo.Puntuales.ToString
            txtAsisRetardos.Text = asisUltimo.Retardos.ToString
            txtAsisFaltas.Text = asisUltimo.Faltas.ToString
            ' Runs after binding because it styles grid rows, which exist only once DataSource has
            ' been assigned.
            ResaltarRetardosAsistencia()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Paints every day whose Observacion is "Retardo", compared after trimming and ignoring case,
    ''' in red tones, including the colors used while the row is selected.
    ''' </summary>
    Private Sub ResaltarRetardosAsistencia()
        For Each fila As DataGridViewRow In gridAsistencia.Rows
            ' The placeholder new row, if the grid shows one, has no data and is skipped.
            If fila.IsNewRow Then Continue For
            Dim observacion As String = Convert.ToString(fila.Cells("Observacion").Value).Trim
            If String.Equals(observacion, "Retardo", StringComparison.OrdinalIgnoreCase) Then
                fila.DefaultCellStyle.BackColor = Color.MistyRose
                fila.DefaultCellStyle.ForeColor = Color.DarkRed
                fila.DefaultCellStyle.SelectionBackColor = Color.IndianRed
                fila.DefaultCellStyle.SelectionForeColor = Color.White
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prints the stored result of the last query, not whatever the pickers show now; an empty or
    ''' missing result asks the user to query first.
    ''' </summary>
    Private Sub ImprimirAsistenciaEmpleado()
        If asisUltimo Is Nothing OrElse asisUltimo.Dias Is Nothing OrElse asisUltimo.Dias.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The sucursal text is read from the combo now, which still matches the stored result
        ' because a sucursal change resets asisUltimo.
        modImpresionAsistencia.ImprimirEmpleado(asisUltimo, cboAsisSucursal.Text, asisUltimoDesde, asisUltimoHasta, Me)
    End Sub

    ''' <summary>
    ''' Prints every employee in the cached list for the current pickers' range, querying each one
    ''' in turn. Nothing is printed unless every query succeeds.
    ''' </summary>
    Private Sub ImprimirAsistenciaTodos()
        If asisEmpleados Is Nothing OrElse asisEmpleados.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados que imprimir en esta sucursal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If dtpAsisHasta.Value.Date < dtpAsisDesde.Value.Date Then
            MessageBox.Show("La fecha final no puede ser menor que la inicial.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim asistencias As New List(Of AsistenciaDeEmpleado)
        ' Uses the pickers as they are now, not the range of the last single query, so no prior
        ' Consultar is needed.
        Dim desde As Date = dtpAsisDesde.Value.Date
        Dim hasta As Date = dtpAsisHasta.Value.Date
        Try
            Me.Cursor = Cursors.WaitCursor
            ' One API call per employee in table order; the list handed to the printer keeps that
            ' order.
            For Each fila As DataRow In asisEmpleados.Rows
                asistencias.Add(ConsultarAsistenciaDe(Convert.ToInt32(fila("id")), Convert.ToString(fila("numero_empleado")),
                                                      Convert.ToString(fila("nombre_completo")), desde, hasta))
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The Return inside Catch abandons printing after a failed query, and Finally still
            ' puts the cursor back.
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try
        modImpresionAsistencia.ImprimirTodos(asistencias, cboAsisSucursal.Text, desde, hasta, Me)
    End Sub

#End Region

#Region "2. Asistencia por sucursal"

    Private ReadOnly gridDia As New DataGridView
    Private ReadOnly dtpDia As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboDiaSucursal As New ComboBox
    Private ReadOnly cboDiaMostrar As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Suppresses the shared change handler while the combos are filled in ConstruirDia; cleared
    ''' once all three handlers are attached.
    ''' </summary>
    Private diaCargando As Boolean = True

    ''' <summary>
    ''' Lays out the one-day attendance view for a sucursal. It has no query button: any change to
    ''' sucursal, date or "Mostrar" reloads the grid, and the first entry to the tab loads it.
    ''' </summary>
    Private Sub ConstruirDia(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 28, cboDiaSucursal, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Fecha", 345, 28, dtpDia, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Mostrar", 560, 28, cboDiaMostrar, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboDiaSucursal, False)
        modNominaUi.SeleccionarSucursalDeSesion(cboDiaSucursal)
        ' The order of these items is what EstadoDiaClave maps to API keys by index, so reordering
        ' them changes the filter sent.
        cboDiaMostrar.Items.AddRange({"Todos", "Asistieron", "Faltaron", "Sin entrada"})
        cboDiaMostrar.SelectedIndex = 0
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 1180, .Top = 26, .Width = 120}
        filtro.Controls.Add(btnImprimir)
        AddHandler btnImprimir.Click, Sub() ImprimirDia()

        gridDia.SetBounds(15, 90, 1385, 645)
        modNominaUi.PrepararGrid(gridDia)
        tab.Controls.Add(gridDia)

        ' One handler shared by the three filters so any change reloads with all current values.
        Dim alCambiar As EventHandler = Sub(s, e)
                                            If Not diaCargando Then CargarDia()
                                        End Sub
        AddHandler cboDiaSucursal.SelectedIndexChanged, alCambiar
        AddHandler cboDiaMostrar.SelectedIndexChanged, alCambiar
        AddHandler dtpDia.ValueChanged, alCambiar
        diaCargando = False
        ' Lazy first load: only while the grid has no data source yet, so returning to the tab
        ' later does not query again; a failed load leaves it Nothing and the next entry tries
        ' again.
        AddHandler tab.Enter, Sub(s, e)
                                  If gridDia.DataSource Is Nothing Then CargarDia()
                              End Sub
    End Sub

    Private Function EstadoDiaClave() As String
        Select Case cboDiaMostrar.SelectedIndex
            Case 1 : Return "ASISTIERON"
            Case 2 : Return "FALTARON"
            Case 3 : Return "SIN_ENTRADA"
        End Select
        Return "TODOS"
    End Function

    ''' <summary>
    ''' Queries the chosen sucursal and day with the state filter, titles and sizes the columns,
    ''' then colors each row by its estado.
    ''' </summary>
    Private Sub CargarDia()
        Try
            Me.Cursor = Cursors.WaitCursor
            gridDia.DataSource = ClienteApi.NominaReporteAsistenciaSucursalEmpleados(
                modNominaUi.IdSeleccionado(cboDiaSucursal), dtpDia.Value.Date, EstadoDiaClave())
            modNominaUi.TitularColumnas(gridDia, New Dictionary(Of String, String) From {
                {"numero_empleado", "Numero"}, {"nombre_completo", "Nombre completo"},
                {"fecha", "Fecha"}, {"hora_checada", "Hora checada"},
                {"entrada", "Entrada"}, {"estado", "Estado"}})
            gridDia.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' Fixed widths for the known columns; every other column, estado included, is set to
            ' fill the rest.
            Dim anchos As New Dictionary(Of String, Integer) From {
                {"numero_empleado", 75}, {"nombre_completo", 290}, {"fecha", 110},
                {"hora_checada", 120}, {"entrada", 90}}
            For Each columna As DataGridViewColumn In gridDia.Columns
                If anchos.ContainsKey(columna.Name) Then
                    columna.Width = anchos(columna.Name)
                Else
                    columna.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
            Next
            ColorearDia()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Colorea cada renglón según "Estado" (En tiempo, Retardo, Falta, No checa, Descanso...),
    ''' para verlo de un vistazo.
    ''' </summary>
    Private Sub ColorearDia()
        For Each fila As DataGridViewRow In gridDia.Rows
            If fila.IsNewRow Then Continue For
            Dim estado As String = Convert.ToString(fila.Cells("estado").Value).Trim
            Dim fondo As Color = Color.White
            Dim tinta As Color = Color.Black
            ' Matches are exact and case-sensitive except the "Festivo" test, which accepts any
            ' estado starting with that word in any case.
            If estado = "En tiempo" Then
                fondo = Color.FromArgb(226, 245, 226) : tinta = Color.DarkGreen
            ElseIf estado = "Retardo" Then
                fondo = Color.FromArgb(255, 249, 196) : tinta = Color.FromArgb(120, 90, 0)
            ElseIf estado = "Falta" Then
                fondo = Color.FromArgb(255, 230, 230) : tinta = Color.Maroon
            ElseIf estado.StartsWith("Festivo", StringComparison.OrdinalIgnoreCase) Then
                fondo = Color.FromArgb(221, 235, 250) : tinta = Color.FromArgb(20, 70, 130)
            ElseIf estado = "Sin entrada" Then
                fondo = Color.FromArgb(232, 232, 232) : tinta = Color.FromArgb(70, 70, 70)
            ElseIf estado = "Descanso" Then
                fondo = Color.AliceBlue : tinta = Color.Navy
            ElseIf estado = "No checa" OrElse estado = "Destajo" Then
                fondo = Color.WhiteSmoke : tinta = Color.DimGray
            Else
                ' An estado outside the list keeps the grid's default style because the assignment
                ' below is skipped.
                Continue For
            End If
            fila.DefaultCellStyle.BackColor = fondo
            fila.DefaultCellStyle.ForeColor = tinta
        Next
    End Sub

    ''' <summary>
    ''' Prints the loaded grid with the sucursal and day as subtitle; an empty grid means nothing
    ''' was loaded or the filter matched nothing.
    ''' </summary>
    Private Sub ImprimirDia()
        If gridDia.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(gridDia, "Asistencia por sucursal",
                cboDiaSucursal.Text & "  |  " & dtpDia.Value.ToString(FormatoPos.FormatoFecha), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "3. Aperturas"

    Private ReadOnly gridAperturas As New DataGridView
    Private ReadOnly dtpAperDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpAperHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboAperSucursal As New ComboBox
    Private ReadOnly cboAperEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblAperResumen As New Label With {.AutoSize = True}
    ''' <summary>
    ''' Same role as diaCargando, for the four aperture filters.
    ''' </summary>
    Private aperCargando As Boolean = True

    ''' <summary>
    ''' Lays out the aperture report: sucursal, inclusive date range and state filter, with a bold
    ''' summary label above the grid. Filter changes reload it as well as the Consultar button.
    ''' </summary>
    Private Sub ConstruirAperturas(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 28, cboAperSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Desde", 330, 28, dtpAperDesde, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Hasta", 520, 28, dtpAperHasta, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Estado", 710, 28, cboAperEstado, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Filled with True as the second argument, as the other multi-sucursal reports do.
        modNominaUi.PoblarComboSucursales(cboAperSucursal, True)
        ' Default range is the last seven days including today: today minus 6 through today.
        dtpAperDesde.Value = Date.Today.AddDays(-6)
        ' Order matches EstadoAperturaClave's index mapping.
        cboAperEstado.Items.AddRange({"Todos", "En tiempo", "Dentro tolerancia", "Tarde", "Sin apertura"})
        cboAperEstado.SelectedIndex = 0

        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 945, .Top = 26, .Width = 120}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 1075, .Top = 26, .Width = 120}
        filtro.Controls.AddRange({btnConsultar, btnImprimir})
        AddHandler btnConsultar.Click, Sub() CargarAperturas()
        AddHandler btnImprimir.Click, Sub() ImprimirAperturas()

        lblAperResumen.SetBounds(15, 88, 1100, 22)
        lblAperResumen.Font = New Font(lblAperResumen.Font, FontStyle.Bold)
        tab.Controls.Add(lblAperResumen)

        gridAperturas.SetBounds(15, 114, 1385, 620)
        modNominaUi.PrepararGrid(gridAperturas)
        tab.Controls.Add(gridAperturas)

        Dim alCambiar As EventHandler = Sub(s, e)
                                            If Not aperCargando Then CargarAperturas()
                                        End Sub
        AddHandler cboAperSucursal.SelectedIndexChanged, alCambiar
        AddHandler cboAperEstado.SelectedIndexChanged, alCambiar
        AddHandler dtpAperDesde.ValueChanged, alCambiar
        AddHandler dtpAperHasta.ValueChanged, alCambiar
        aperCargando = False
        AddHandler tab.Enter, Sub(s, e)
                                  If gridAperturas.DataSource Is Nothing Then CargarAperturas()
                              End Sub
    End Sub

    Private Function EstadoAperturaClave() As String
        Select Case cboAperEstado.SelectedIndex
            Case 1 : Return "EN_TIEMPO"
            Case 2 : Return "DENTRO_TOLERANCIA"
            Case 3 : Return "TARDE"
            Case 4 : Return "SIN_APERTURA"
        End Select
        Return "TODOS"
    End Function

    ''' <summary>
    ''' Validates the range, queries apertures, titles and sizes the columns, counts three figures
    ''' for the summary label and colors the rows. The summary is also appended to the printed
    ''' subtitle.
    ''' </summary>
    Private Sub CargarAperturas()
        ' Rejects only a start after the end; the same day on both pickers is valid.
        If dtpAperDesde.Value.Date > dtpAperHasta.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dt = ClienteApi.NominaReporteAperturas(dtpAperDesde.Value.Date, dtpAperHasta.Value.Date,
                modNominaUi.IdSeleccionado(cboAperSucursal), EstadoAperturaClave())
            gridAperturas.DataSource = dt
            modNominaUi.TitularColumnas(gridAperturas, New Dictionary(Of String, String) From {
                {"numero_empleado", "Numero"}, {"id_sucursal", "ID"}, {"sucursal", "Sucursal"},
                {"fecha", "Fecha"}, {"hora_prog", "Hora prog."}, {"hora_apertura", "Hora apertura"},
                {"min_tarde", "Min. tarde"}, {"tol", "Tol."}, {"limite_personal", "Limite personal"},
                {"encargado", "Encargado"}, {"estado", "Estado"}, {"origen", "Origen"}})
            gridAperturas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' encargado is the only titled column left out of this dictionary, so it takes the
            ' Fill mode and absorbs the remaining width.
            Dim anchos As New Dictionary(Of String, Integer) From {
                {"numero_empleado", 70}, {"id_sucursal", 45}, {"sucursal", 150}, {"fecha", 150},
                {"hora_prog", 80}, {"hora_apertura", 95}, {"min_tarde", 75}, {"tol", 50},
                {"limite_personal", 100}, {"estado", 90}, {"origen", 90}}
            For Each columna As DataGridViewColumn In gridAperturas.Columns
                If anchos.ContainsKey(columna.Name) Then
                    columna.Width = anchos(columna.Name)
                Else
                    columna.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
            Next

            ' Counts over the returned rows. The "Dentro tolerancia" figure counts rows with
            ' estado "En tiempo" whose min_tarde parses to 1 or more; an empty or non-numeric
            ' min_tarde leaves the row out of it. Example: rows En tiempo/0, En tiempo/3, Tarde/20
            ' and Sin apertura give 1, 1 and 1 with 4 registros.
            Dim puntuales, retardos, sinApertura As Integer
            For Each fila As DataRow In dt.Rows
                Dim estado = Convert.ToString(fila("estado"))
                Dim minTarde As Integer
                If estado = "En tiempo" AndAlso Integer.TryParse(Convert.ToString(fila("min_tarde")), minTarde) _
                    AndAlso minTarde >= 1 Then puntuales += 1
                If estado = "Tarde" Then retardos += 1
                If estado = "Sin apertura" Then sinApertura += 1
            Next
            lblAperResumen.Text = "Registros: " & dt.Rows.Count & "    Dentro tolerancia: " & puntuales &
                                  "    Tardes: " & retardos & "    Sin apertura: " & sinApertura
            ColorearAperturas()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Colors each row in three levels: red for "Sin apertura" or "Tarde", yellow for any other row
    ''' with one or more minutes late, green for the rest, including the selected-row colors.
    ''' </summary>
    Private Sub ColorearAperturas()
        For Each fila As DataGridViewRow In gridAperturas.Rows
            If fila.IsNewRow Then Continue For
            Dim estado = Convert.ToString(fila.Cells("estado").Value)
            Dim minTarde As Integer
            ' TryParse leaves 0 when min_tarde is empty or not a number, so such rows are green
            ' unless their state is one of the red ones.
            Integer.TryParse(Convert.ToString(fila.Cells("min_tarde").Value), minTarde)
            If estado = "Sin apertura" OrElse estado = "Tarde" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 230, 230)
                fila.DefaultCellStyle.ForeColor = Color.Maroon
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(245, 190, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.Maroon
            ElseIf minTarde >= 1 Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 249, 196)
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(120, 90, 0)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 235, 130)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(120, 90, 0)
            Else
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                fila.DefaultCellStyle.ForeColor = Color.DarkGreen
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(190, 230, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.DarkGreen
            End If
        Next
    End Sub

    ''' <summary>
    ''' Subtitle carries the sucursal, the date range and the current summary label, so the printout
    ''' states the same counts as the screen.
    ''' </summary>
    Private Sub ImprimirAperturas()
        If gridAperturas.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(gridAperturas, "Reporte de aperturas",
                cboAperSucursal.Text & "  |  " & dtpAperDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " &
                dtpAperHasta.Value.ToString(FormatoPos.FormatoFecha) & "  |  " & lblAperResumen.Text, Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "4. Checadas por checador"

    Private ReadOnly gridPorChecador As New DataGridView
    Private ReadOnly dtpPorChDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpPorChHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboPorChChecador As New ComboBox
    Private ReadOnly lblPorChResumen As New Label With {.AutoSize = True}
    ''' <summary>
    ''' Same role as the other loading flags, for the checker report's three filters.
    ''' </summary>
    Private porChCargando As Boolean = True

    Private Sub ConstruirPorChecador(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Checador", 15, 28, cboPorChChecador, 260, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Desde", 380, 28, dtpPorChDesde, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Hasta", 570, 28, dtpPorChHasta, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' A failure loading the checkers is reported but does not stop the rest of the tab from
        ' being built.
        Try
            modNominaUi.PoblarComboDe(cboPorChChecador, ClienteApi.ChecadoresRelojes(False), "id", "nombre", "Todos")
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los checadores: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Default range is the last seven days including today.
        dtpPorChDesde.Value = Date.Today.AddDays(-6)

        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 760, .Top = 26, .Width = 120}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 890, .Top = 26, .Width = 120}
        filtro.Controls.AddRange({btnConsultar, btnImprimir})
        AddHandler btnConsultar.Click, Sub() CargarPorChecador()
        ' The shared Imprimir prints with an empty subtitle, so the filter values are not on the
        ' printout.
        AddHandler btnImprimir.Click, Sub() Imprimir(gridPorChecador, "Checadas por checador")

        lblPorChResumen.SetBounds(15, 88, 600, 22)
        lblPorChResumen.Font = New Font(lblPorChResumen.Font, FontStyle.Bold)
        tab.Controls.Add(lblPorChResumen)

        gridPorChecador.SetBounds(15, 114, 1385, 620)
        modNominaUi.PrepararGrid(gridPorChecador)
        tab.Controls.Add(gridPorChecador)

        Dim alCambiar As EventHandler = Sub(s, e)
                                            If Not porChCargando Then CargarPorChecador()
                                        End Sub
        AddHandler cboPorChChecador.SelectedIndexChanged, alCambiar
        AddHandler dtpPorChDesde.ValueChanged, alCambiar
        AddHandler dtpPorChHasta.ValueChanged, alCambiar
        porChCargando = False
        AddHandler tab.Enter, Sub(s, e)
                                  If gridPorChecador.DataSource Is Nothing Then CargarPorChecador()
                              End Sub
    End Sub

    ''' <summary>
    ''' Validates the range, queries punches for the selected checker, titles and sizes columns and
    ''' shows the row count.
    ''' </summary>
    Private Sub CargarPorChecador()
        If dtpPorChDesde.Value.Date > dtpPorChHasta.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dt = ClienteApi.NominaReporteChecadasPorChecador(dtpPorChDesde.Value.Date,
                dtpPorChHasta.Value.Date, modNominaUi.IdSeleccionado(cboPorChChecador))
            gridPorChecador.DataSource = dt
            modNominaUi.TitularColumnas(gridPorChecador, New Dictionary(Of String, String) From {
                {"fecha_hora", "Fecha/Hora"}, {"checador", "Checador"}, {"pin", "PIN"},
                {"empleado", "Empleado"}, {"homologado", "Homologado"}, {"tipo_marca", "Tipo marca"},
                {"origen", "Origen"}, {"descargado", "Descargado"}})
            gridPorChecador.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' empleado is the only titled column left out, so it fills the remaining width.
            Dim anchos As New Dictionary(Of String, Integer) From {
                {"fecha_hora", 160}, {"checador", 180}, {"pin", 80}, {"homologado", 90},
                {"tipo_marca", 90}, {"origen", 80}, {"descargado", 155}}
            For Each columna As DataGridViewColumn In gridPorChecador.Columns
                If anchos.ContainsKey(columna.Name) Then
                    columna.Width = anchos(columna.Name)
                Else
                    columna.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
            Next
            lblPorChResumen.Text = "Registros: " & dt.Rows.Count
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Bonos y deducciones"

    Private ReadOnly gridConceptos As New DataGridView
    Private ReadOnly dtpConDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpConHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboConSucursal As New ComboBox
    Private ReadOnly cboConTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboConResultado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblConResumen As New Label
    ''' <summary>
    ''' Suppresses the shared change handler until all five filters are filled and wired.
    ''' </summary>
    Private cargandoConceptos As Boolean = True

    ''' <summary>
    ''' Lays out the bonus and deduction report: sucursal, type, result and date range filters that
    ''' reload on every change, a bold summary line, and a grid whose CellFormatting handler groups
    ''' rows by employee visually.
    ''' </summary>
    Private Sub ConstruirConceptos(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 28, cboConSucursal, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Tipo", 310, 28, cboConTipo, 100, 24, 40, Nothing)
        UiHelpers.AgregarCampo(filtro, "Resultado", 475, 28, cboConResultado, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Inicio", 700, 28, dtpConDesde, 110, 24, 50, Nothing)
        UiHelpers.AgregarCampo(filtro, "Fin", 885, 28, dtpConHasta, 110, 24, 30, Nothing)

        modNominaUi.PoblarComboSucursales(cboConSucursal, True)
        ' The combo texts are sent to the API exactly as shown, so these strings are also the keys
        ' the server receives.
        cboConTipo.Items.AddRange({"TODOS", "BONO", "VIAJE", "DEDUCCION"})
        cboConTipo.SelectedIndex = 0
        cboConResultado.Items.AddRange({"TODOS", "GANADOS", "APLICADOS", "PERDIDOS", "NO APLICADOS"})
        cboConResultado.SelectedIndex = 0
        ' Default range is one month back through today.
        dtpConDesde.Value = Date.Today.AddMonths(-1)
        dtpConHasta.Value = Date.Today

        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 1030, .Top = 26, .Width = 110}
        Dim btnPorEmpleado As New Button With {.Text = "Por empleado...", .Left = 1150, .Top = 26, .Width = 150}
        filtro.Controls.AddRange({btnImprimir, btnPorEmpleado})
        AddHandler btnImprimir.Click, Sub() ImprimirConceptos()
        AddHandler btnPorEmpleado.Click, Sub() ImprimirConceptosPorEmpleado()

        lblConResumen.SetBounds(15, 86, 1385, 22)
        lblConResumen.Font = New Font(Me.Font, FontStyle.Bold)
        lblConResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(lblConResumen)

        gridConceptos.SetBounds(15, 112, 1385, 623)
        modNominaUi.PrepararGrid(gridConceptos)
        ' Grid autosize stays off so the widths set in CargarConceptos are kept.
        gridConceptos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        tab.Controls.Add(gridConceptos)
        ' Formatting runs at paint time, so the grouping below follows the table as it is bound,
        ' without copying data.
        AddHandler gridConceptos.CellFormatting, AddressOf ConceptosCellFormatting

        Dim alCambiar As EventHandler = Sub(s, e)
                                            If Not cargandoConceptos Then CargarConceptos()
                                        End Sub
        AddHandler cboConSucursal.SelectedIndexChanged, alCambiar
        AddHandler cboConTipo.SelectedIndexChanged, alCambiar
        AddHandler cboConResultado.SelectedIndexChanged, alCambiar
        AddHandler dtpConDesde.ValueChanged, alCambiar
        AddHandler dtpConHasta.ValueChanged, alCambiar
        cargandoConceptos = False
        AddHandler tab.Enter, Sub(s, e)
                                  If gridConceptos.DataSource Is Nothing Then CargarConceptos()
                              End Sub
    End Sub

    ''' <summary>
    ''' Queries with the five filters, orders and sizes the known columns, formats dates and
    ''' amounts, then writes a summary with row count, distinct employees and the bonus and
    ''' deduction totals.
    ''' </summary>
    Private Sub CargarConceptos()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dt As DataTable = ClienteApi.NominaReporteBonosDeducciones(
                dtpConDesde.Value.Date, dtpConHasta.Value.Date,
                modNominaUi.IdSeleccionado(cboConSucursal), cboConTipo.Text, cboConResultado.Text)
            gridConceptos.DataSource = dt
            Dim columnas = {
                ("numero", "Numero", 70), ("fecha_inicio", "Inicio", 90), ("fecha_fin", "Fin", 90),
                ("estado_prenomina", "Prenomina", 90), ("sucursal", "Sucursal", 135),
                ("empleado", "Empleado", 220), ("concepto", "Concepto", 170), ("tipo", "Tipo", 85),
                ("resultado", "Resultado", 100), ("origen", "Origen", 110), ("regla", "Regla", 150),
                ("importe", "Importe", 90), ("aprobado", "Aprobado", 80), ("observacion", "Observacion", 260)}
            ' Listed columns present in the table get display positions 0, 1, 2… in list order;
            ' any other returned column comes after them.
            Dim indice As Integer = 0
            For Each columna In columnas
                If gridConceptos.Columns.Contains(columna.Item1) Then
                    Dim col = gridConceptos.Columns(columna.Item1)
                    col.HeaderText = columna.Item2
                    col.Width = columna.Item3
                    col.DisplayIndex = indice
                    indice += 1
                End If
            Next
            For Each e In {"fecha_inicio", "fecha_fin"}
                If gridConceptos.Columns.Contains(e) Then _
                    gridConceptos.Columns(e).DefaultCellStyle.Format = FormatoPos.FormatoFecha
            Next
            modNominaUi.FormatearColumnasMoneda(gridConceptos, "importe")
            ' Employees are counted by distinct name text, so two different people with the same
            ' name count as one here.
            Dim numEmp As Integer = dt.AsEnumerable().Select(Function(f) Convert.ToString(f("empleado"))).Distinct().Count()
            ' Example: 30 rows for 8 employees, bonuses summing 4500 and deductions 1200 give
            ' "Mostrando: 30 renglones de 8 empleado(s)" followed by the two formatted totals;
            ' rows of type VIAJE enter neither total.
            lblConResumen.Text = "Mostrando: " & dt.Rows.Count & " renglones de " & numEmp & " empleado(s)    " &
                "Bonos: " & FormatoPos.MonedaConSigno(SumarTipo(dt, "BONO")) &
                "    Deducciones: " & FormatoPos.MonedaConSigno(SumarTipo(dt, "DEDUCCION"))
            ResaltarConceptos()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el reporte de conceptos: " & ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Turns a cell value into Decimal without throwing: Nothing and DBNull give 0, and text that
    ''' neither parse accepts also gives 0.
    ''' </summary>
    Private Shared Function ValorDec(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        ' Invariant culture first, so values with "." as the decimal separator read the same on
        ' any machine; a boxed number is written out invariantly for it. The current culture is
        ' tried next for locally formatted text. Anything else counts as 0. Example: "1,250.75"
        ' reads as 1250.75.
        If Decimal.TryParse(Convert.ToString(valor, CultureInfo.InvariantCulture),
            NumberStyles.Any, CultureInfo.InvariantCulture, resultado) Then Return resultado
        ' Fallback for text the invariant parse rejected, read with the machine's own separators.
        If Decimal.TryParse(valor.ToString,
            NumberStyles.Any, CultureInfo.CurrentCulture, resultado) Then Return resultado
        Return 0D
    End Function

    ''' <summary>
    ''' Adds importe over the rows whose tipo equals the given text ignoring case; rows of other
    ''' types are ignored, and an empty table gives 0.
    ''' </summary>
    Private Shared Function SumarTipo(dt As DataTable, tipo As String) As Decimal
        Dim total As Decimal = 0
        For Each fila As DataRow In dt.Rows
            If String.Equals(Convert.ToString(fila("tipo")), tipo, StringComparison.OrdinalIgnoreCase) Then
                total += ValorDec(fila("importe"))
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Green for "Ganado" or "Aplicado" results and red for every other result, including an empty
    ''' one.
    ''' </summary>
    Private Sub ResaltarConceptos()
        For Each fila As DataGridViewRow In gridConceptos.Rows
            If fila.IsNewRow Then Continue For
            ' A null cell becomes an empty string before comparing, which then takes the red
            ' branch.
            Dim resultado As String = (If(fila.Cells("resultado").Value, "")).ToString
            If resultado = "Ganado" OrElse resultado = "Aplicado" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                fila.DefaultCellStyle.ForeColor = Color.DarkGreen
            Else
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 225, 225)
                fila.DefaultCellStyle.ForeColor = Color.Maroon
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes the grid read like grouped blocks: on a row whose employee equals the previous row's,
    ''' the employee, number and sucursal cells are blanked, and the employee name is bold on the
    ''' first row of each block. Only the displayed text changes; the table keeps the values.
    ''' </summary>
    Private Sub ConceptosCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Header cells and row headers come with negative indices and are left alone.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim columna As String = gridConceptos.Columns(e.ColumnIndex).Name
        If columna <> "empleado" AndAlso columna <> "numero" AndAlso columna <> "sucursal" Then Return

        Dim dt As DataTable = TryCast(gridConceptos.DataSource, DataTable)
        ' The comparison reads dt.Rows by the grid's row index, so grouping follows the table's
        ' own order; an index past the table, such as the placeholder new row, is skipped.
        If dt Is Nothing OrElse e.RowIndex >= dt.Rows.Count Then Return

        ' The first row has no predecessor and always starts a block.
        If e.RowIndex = 0 Then
            If columna = "empleado" Then
                e.CellStyle.Font = New Font(gridConceptos.Font, FontStyle.Bold)
            End If
            Return
        End If

        ' Blocks are found by comparing consecutive rows, so the same employee appearing in two
        ' separate runs starts two blocks.
        If Convert.ToString(dt.Rows(e.RowIndex)("empleado")) = Convert.ToString(dt.Rows(e.RowIndex - 1)("empleado")) Then
            e.Value = ""
            e.FormattingApplied = True
            Return
        End If
        If columna = "empleado" Then _
            e.CellStyle.Font = New Font(gridConceptos.Font, FontStyle.Bold)
    End Sub

    Private Function SubtituloConceptos() As String
        Return cboConSucursal.Text & "  |  " &
            dtpConDesde.Value.ToString(FormatoPos.FormatoFecha, CultureInfo.InvariantCulture) & " al " &
            dtpConHasta.Value.ToString(FormatoPos.FormatoFecha, CultureInfo.InvariantCulture) &
            If(cboConTipo.Text = "TODOS", "", "  |  " & cboConTipo.Text) &
            If(cboConResultado.Text = "TODOS", "", "  |  " & cboConResultado.Text)
    End Function

    ''' <summary>
    ''' Prints the grid as it stands; a grid with no rows means nothing was loaded or the filter
    ''' matched nothing.
    ''' </summary>
    Private Sub ImprimirConceptos()
        If gridConceptos.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(gridConceptos, "Bonos y deducciones", SubtituloConceptos(), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Los mismos conceptos ya filtrados, pero impresos por empleado: cada persona con sus
    ''' bonos y deducciones.
    ''' </summary>
    Private Sub ImprimirConceptosPorEmpleado()
        ' Reads the already-filtered table behind the grid, so the printout matches the screen
        ' without another query.
        Dim dt As DataTable = TryCast(gridConceptos.DataSource, DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("No hay conceptos con los filtros de arriba.", "Bonos y deducciones",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim bloques As New List(Of BloqueEmpleado)
        Dim porEmpleado As New Dictionary(Of String, BloqueEmpleado)
        For Each fila As DataRow In dt.Rows
            Dim nombre = Convert.ToString(fila("empleado"))
            Dim numero = Convert.ToString(fila("numero"))
            ' Number and name together form the key, so two people who share a name but not a
            ' number get separate blocks.
            Dim clave = numero & "|" & nombre
            Dim bloque As BloqueEmpleado = Nothing
            ' The dictionary finds an existing block; the list keeps blocks in the order each
            ' employee first appears in the table.
            If Not porEmpleado.TryGetValue(clave, bloque) Then
                bloque = New BloqueEmpleado With {
                    .Encabezado = If(numero = "", nombre, numero & "  ·  " & nombre),
                    .Detalle = Convert.ToString(fila("sucursal"))}
                porEmpleado(clave) = bloque
                bloques.Add(bloque)
            End If
            Dim resultado As String = Convert.ToString(fila("resultado"))
            ' Only "Perdido" and "No aplicado" rows carry a note, printed in lower case
            ' ("perdido", "no aplicado"); every other result leaves the note empty.
            Dim sinAplicar As Boolean = resultado = "Perdido" OrElse resultado = "No aplicado"
            bloque.Conceptos.Add(New ConceptoImpreso With {
                .Concepto = Convert.ToString(fila("concepto")),
                .EsBono = ConceptoNominaTipo.EsPercepcion(Convert.ToString(fila("tipo"))),
                .Importe = ValorDec(fila("importe")),
                .Nota = If(sinAplicar, resultado.ToLowerInvariant(), "")})
        Next
        ' The subtitle is the same one used by the plain grid printout.
        modImpresionPorEmpleado.Imprimir(bloques, "Bonos y deducciones por empleado",
                                         SubtituloConceptos(), Me)
    End Sub

#End Region

#Region "Adelantos"

    Private ReadOnly gridAdelantos As New DataGridView
    Private ReadOnly dtpAdeDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpAdeHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboAdeSucursal As New ComboBox
    Private ReadOnly cboAdeVer As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtAdeEmpleado As New TextBox
    Private ReadOnly lblAdeEmpleado As New Label
    Private ReadOnly lblAdeResumen As New Label
    ''' <summary>
    ''' 0 means no employee filter. Only SeleccionarAdeEmpleado and clearing the employee box change it.
    ''' </summary>
    Private adeEmpleadoId As Integer = 0

    ''' <summary>
    ''' Lays out the advances report: sucursal, optional employee search, state filter and inclusive
    ''' dates on two rows, then a bold total line and the grid. It queries only from the Consultar
    ''' button.
    ''' </summary>
    Private Sub ConstruirAdelantos(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 105, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 30, cboAdeSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboAdeSucursal, True)
        ' The employee field calls SeleccionarAdeEmpleado with the chosen id and also receives the
        ' sucursal combo.
        modNominaUi.AgregarCampoEmpleado(Me, filtro, "Empleado", 350, 30, txtAdeEmpleado, lblAdeEmpleado,
                                         AddressOf SeleccionarAdeEmpleado, cboAdeSucursal)
        lblAdeEmpleado.Width = 190
        ' Clearing the employee box goes back to all employees.
        AddHandler txtAdeEmpleado.TextChanged, Sub()
                                                   If txtAdeEmpleado.Text.Trim = "" Then
                                                       adeEmpleadoId = 0 : lblAdeEmpleado.Text = ""
                                                   End If
                                               End Sub
        ' The "Ver" texts are sent to the API as typed here.
        UiHelpers.AgregarCampo(filtro, "Ver", 775, 30, cboAdeVer, 130, 24, 30, Nothing)
        cboAdeVer.Items.AddRange({"TODOS", "PENDIENTES", "APLICADOS", "CANCELADOS"})
        cboAdeVer.SelectedIndex = 0
        UiHelpers.AgregarCampo(filtro, "Inicio", 15, 68, dtpAdeDesde, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Fin", 245, 68, dtpAdeHasta, 115, 24, 30, Nothing)
        ' Default range is one month back through today.
        dtpAdeDesde.Value = Date.Today.AddMonths(-1)
        ' Passed top 64, so AgregarBotones leaves these buttons with their default anchoring
        ' instead of pinning them to the right edge.
        AgregarBotones(filtro, 420, AddressOf CargarAdelantos, AddressOf ImprimirAdelantos, 64)

        lblAdeResumen.SetBounds(15, 120, 1385, 22)
        lblAdeResumen.Font = New Font(Me.Font, FontStyle.Bold)
        lblAdeResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(lblAdeResumen)

        gridAdelantos.SetBounds(15, 146, 1385, 589)
        modNominaUi.PrepararGrid(gridAdelantos)
        gridAdelantos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        tab.Controls.Add(gridAdelantos)
    End Sub

    ''' <summary>
    ''' Fills the box and caption from the API record when one is returned; the id is stored either
    ''' way.
    ''' </summary>
    Private Sub SeleccionarAdeEmpleado(id As Integer)
        Dim empleado = ClienteApi.NominaEmpleado(id)
        If empleado IsNot Nothing Then
            txtAdeEmpleado.Text = empleado.NumeroEmpleado
            lblAdeEmpleado.Text = (empleado.Nombre & " " & empleado.Apellido).Trim
        End If
        ' Stored last: an employee without a number empties the box, which clears the filter.
        adeEmpleadoId = id
    End Sub

    ''' <summary>
    ''' Queries advances with sucursal, employee id (0 for all), state and dates, arranges and
    ''' formats the columns, totals the cantidad column and colors rows by state.
    ''' </summary>
    Private Sub CargarAdelantos()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dt As DataTable = ClienteApi.NominaReporteAdelantos(
                dtpAdeDesde.Value.Date, dtpAdeHasta.Value.Date,
                modNominaUi.IdSeleccionado(cboAdeSucursal), adeEmpleadoId, cboAdeVer.Text)
            gridAdelantos.DataSource = dt
            Dim columnas = {
                ("numero", "Numero", 75), ("id", "ID", 55), ("fecha", "Fecha", 95),
                ("sucursal", "Sucursal", 150), ("empleado", "Empleado", 280),
                ("cantidad", "Cantidad", 100), ("estado", "Estado", 95),
                ("aplicado_texto", "Descontado", 90), ("nomina", "Nomina", 165),
                ("observaciones", "Observaciones", 230)}
            Dim indice As Integer = 0
            For Each columna In columnas
                If gridAdelantos.Columns.Contains(columna.Item1) Then
                    Dim col = gridAdelantos.Columns(columna.Item1)
                    col.HeaderText = columna.Item2 : col.Width = columna.Item3
                    col.DisplayIndex = indice : indice += 1
                End If
            Next
            If gridAdelantos.Columns.Contains("fecha") Then _
                gridAdelantos.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFecha
            modNominaUi.FormatearColumnasMoneda(gridAdelantos, "cantidad")
            ' Total over every returned row, cancelled ones included. Example: 500, 300 and a
            ' cancelled 200 give 1000.
            Dim total As Decimal = 0
            For Each fila As DataRow In dt.Rows
                total += ValorDec(fila("cantidad"))
            Next
            lblAdeResumen.Text = "Adelantos: " & dt.Rows.Count & "    Total: " & FormatoPos.MonedaConSigno(total)
            ' Cancelled rows get gray text; others are green when aplicado_texto is exactly "Si"
            ' and pale yellow otherwise.
            For Each fila As DataGridViewRow In gridAdelantos.Rows
                If fila.IsNewRow Then Continue For
                Dim estado = (If(fila.Cells("estado").Value, "")).ToString.ToUpperInvariant
                Dim aplicado As Boolean = (If(fila.Cells("aplicado_texto").Value, "")).ToString = "Si"
                If estado = "CANCELADO" Then
                    fila.DefaultCellStyle.ForeColor = Color.Gray
                ElseIf aplicado Then
                    fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                Else
                    fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 210)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ImprimirAdelantos()
        If gridAdelantos.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(gridAdelantos, "Adelantos de empleados",
                cboAdeSucursal.Text & "  |  " & dtpAdeDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " &
                dtpAdeHasta.Value.ToString(FormatoPos.FormatoFecha), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Prestamos"

    Private ReadOnly gridPrestamos As New DataGridView
    Private ReadOnly gridEstadoCuenta As New DataGridView
    Private ReadOnly dtpPreDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpPreHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboPreSucursal As New ComboBox
    Private ReadOnly cboPreEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtPreEmpleado As New TextBox
    Private ReadOnly lblPreEmpleado As New Label
    Private ReadOnly lblPreResumen As New Label
    ''' <summary>
    ''' 0 means no employee filter. Only SeleccionarPreEmpleado and clearing the employee box change it.
    ''' </summary>
    Private preEmpleadoId As Integer = 0

    ''' <summary>
    ''' Lays out the loans tab: filters like the advances tab, a loan grid on top and, beneath it,
    ''' the account statement of the loan under the cursor. A resize handler splits the height
    ''' between the two grids.
    ''' </summary>
    Private Sub ConstruirPrestamos(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 105, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 30, cboPreSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboPreSucursal, True)
        modNominaUi.AgregarCampoEmpleado(Me, filtro, "Empleado", 350, 30, txtPreEmpleado, lblPreEmpleado,
                                         AddressOf SeleccionarPreEmpleado, cboPreSucursal)
        lblPreEmpleado.Width = 190
        ' Clearing the employee box goes back to all employees.
        AddHandler txtPreEmpleado.TextChanged, Sub()
                                                   If txtPreEmpleado.Text.Trim = "" Then
                                                       preEmpleadoId = 0 : lblPreEmpleado.Text = ""
                                                   End If
                                               End Sub
        UiHelpers.AgregarCampo(filtro, "Estado", 775, 30, cboPreEstado, 130, 24, 50, Nothing)
        cboPreEstado.Items.AddRange({"TODOS", "ACTIVO", "LIQUIDADO", "CANCELADO"})
        cboPreEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(filtro, "Inicio", 15, 68, dtpPreDesde, 115, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Fin", 245, 68, dtpPreHasta, 115, 24, 30, Nothing)
        dtpPreDesde.Value = Date.Today.AddMonths(-1)
        AgregarBotones(filtro, 420, AddressOf CargarPrestamos, AddressOf ImprimirPrestamos, 64)

        lblPreResumen.SetBounds(15, 120, 1385, 22)
        lblPreResumen.Font = New Font(Me.Font, FontStyle.Bold)
        lblPreResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(lblPreResumen)

        ' Initial bounds only; once the tab is resized the split handler below sets the height.
        gridPrestamos.SetBounds(15, 146, 1385, 340)
        modNominaUi.PrepararGrid(gridPrestamos)
        gridPrestamos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridPrestamos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(gridPrestamos)
        ' Every change of current row reloads the statement, so the lower grid always shows the
        ' loan under the cursor.
        AddHandler gridPrestamos.SelectionChanged, Sub() CargarEstadoCuenta()

        Dim lblCuenta As New Label With {.Text = "Estado de cuenta del prestamo seleccionado",
                                         .Left = 15, .Top = 494, .AutoSize = True,
                                         .Font = New Font(Me.Font, FontStyle.Bold),
                                         .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        tab.Controls.Add(lblCuenta)

        gridEstadoCuenta.SetBounds(15, 516, 1385, 219)
        modNominaUi.PrepararGrid(gridEstadoCuenta)
        gridEstadoCuenta.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridEstadoCuenta.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(gridEstadoCuenta)

        'Reparte el alto de la pestaña entre los dos grids cada vez que ésta cambia de tamaño:
        'el de préstamos toma el 55% de lo libre y el estado de cuenta ocupa el resto.
        Dim repartir As Action =
            Sub()
                ' Free height is the client height minus the grid's top (146) and fixed margins
                ' for the label, gaps and bottom, never below 160. Example: a 760-pixel tab leaves
                ' 760 - 146 - 12 - 22 - 44 = 536, and the loan grid gets CInt(536 * 0.55) = 295.
                Dim libre As Integer = tab.ClientSize.Height - 146 - 12 - 22 - 44
                If libre < 160 Then libre = 160
                Dim altoPrestamos As Integer = CInt(libre * 0.55)
                'si hay una etiqueta de conteo de renglones debajo de este grid, se mueve con él
                Dim lblConteoPre = tab.Controls.OfType(Of Label)().FirstOrDefault(
                    Function(l) l.Name.StartsWith("lblConteoGrid") AndAlso l.Left = gridPrestamos.Left _
                               AndAlso Math.Abs(l.Top - (gridPrestamos.Bottom + 4)) < 3)
                ' The row count label is looked up before the height changes because the match
                ' relies on its position just under the grid's old bottom edge (within 3 pixels).
                gridPrestamos.Height = altoPrestamos
                Dim yConteo As Integer = gridPrestamos.Bottom + 4
                ' When that label exists it moves down with the grid and the statement caption
                ' goes below it; otherwise the caption sits 4 pixels under the grid.
                If lblConteoPre IsNot Nothing Then lblConteoPre.Top = yConteo : yConteo = lblConteoPre.Bottom + 2
                lblCuenta.Top = yConteo
                ' The statement takes what is left under the caption, minus a 28-pixel bottom
                ' margin, never shorter than 60.
                gridEstadoCuenta.SetBounds(gridEstadoCuenta.Left, lblCuenta.Bottom + 2,
                                           gridEstadoCuenta.Width, Math.Max(60, tab.ClientSize.Height - lblCuenta.Bottom - 2 - 28))
            End Sub
        ' Runs only on Resize, so before the first resize the layout is the one given by the
        ' SetBounds calls above.
        AddHandler tab.Resize, Sub() repartir()
    End Sub

    ''' <summary>
    ''' Same flow as SeleccionarAdeEmpleado, for the loans filter.
    ''' </summary>
    Private Sub SeleccionarPreEmpleado(id As Integer)
        Dim empleado = ClienteApi.NominaEmpleado(id)
        If empleado IsNot Nothing Then
            txtPreEmpleado.Text = empleado.NumeroEmpleado
            lblPreEmpleado.Text = (empleado.Nombre & " " & empleado.Apellido).Trim
        End If
        ' Stored last: an employee without a number empties the box, which clears the filter.
        preEmpleadoId = id
    End Sub

    ''' <summary>
    ''' Queries loans, arranges and formats the columns, totals three amounts for the summary,
    ''' colors rows by state and then loads the statement for whichever row is current.
    ''' </summary>
    Private Sub CargarPrestamos()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dt As DataTable = ClienteApi.NominaReportePrestamos(
                dtpPreDesde.Value.Date, dtpPreHasta.Value.Date,
                modNominaUi.IdSeleccionado(cboPreSucursal), preEmpleadoId, cboPreEstado.Text)
            gridPrestamos.DataSource = dt
            Dim columnas = {
                ("numero", "Numero", 75), ("id", "ID", 55), ("fecha_prestamo", "Fecha", 95),
                ("sucursal", "Sucursal", 150), ("empleado", "Empleado", 260),
                ("monto_total", "Prestamo", 100), ("monto_descuento", "Desc. periodo", 100),
                ("pagado", "Pagado", 100), ("saldo_pendiente", "Saldo", 100),
                ("estado", "Estado", 95), ("observaciones", "Observaciones", 230)}
            Dim indice As Integer = 0
            For Each columna In columnas
                If gridPrestamos.Columns.Contains(columna.Item1) Then
                    Dim col = gridPrestamos.Columns(columna.Item1)
                    col.HeaderText = columna.Item2 : col.Width = columna.Item3
                    col.DisplayIndex = indice : indice += 1
                End If
            Next
            If gridPrestamos.Columns.Contains("fecha_prestamo") Then _
                gridPrestamos.Columns("fecha_prestamo").DefaultCellStyle.Format = FormatoPos.FormatoFecha
            modNominaUi.FormatearColumnasMoneda(gridPrestamos, "monto_total", "monto_descuento",
                                                "pagado", "saldo_pendiente")
            ' Sums cover every returned row whatever its state. Example: loans of 3000 and 2000
            ' with 1000 paid on each give Monto 5000, Pagado 2000, Saldo 3000 if the saldo column
            ' reports 2000 and 1000.
            Dim montoTotal, pagado, saldo As Decimal
            For Each fila As DataRow In dt.Rows
                montoTotal += ValorDec(fila("monto_total"))
                pagado += ValorDec(fila("pagado"))
                saldo += ValorDec(fila("saldo_pendiente"))
            Next
            lblPreResumen.Text = "Prestamos: " & dt.Rows.Count & "    Monto: " & FormatoPos.MonedaConSigno(montoTotal) &
                "    Pagado: " & FormatoPos.MonedaConSigno(pagado) & "    Saldo: " & FormatoPos.MonedaConSigno(saldo)
            ' Active rows pale yellow, settled rows green, cancelled rows gray text; other states
            ' keep the default style.
            For Each fila As DataGridViewRow In gridPrestamos.Rows
                If fila.IsNewRow Then Continue For
                Dim estado = (If(fila.Cells("estado").Value, "")).ToString.ToUpperInvariant
                Select Case estado
                    Case "ACTIVO" : fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 210)
                    Case "LIQUIDADO" : fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                    Case "CANCELADO" : fila.DefaultCellStyle.ForeColor = Color.Gray
                End Select
            Next
            ' Called explicitly because binding a new table may leave the current row unchanged
            ' and raise no SelectionChanged, which would leave a stale statement.
            CargarEstadoCuenta()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Shows the movements of the loan under the cursor, with dates and amounts formatted; with no
    ''' current row the statement grid is emptied.
    ''' </summary>
    Private Sub CargarEstadoCuenta()
        Try
            If gridPrestamos.CurrentRow Is Nothing OrElse gridPrestamos.CurrentRow.IsNewRow Then
                gridEstadoCuenta.DataSource = Nothing
                Return
            End If
            ' The loan id is read from the current row's id column.
            Dim prestamoId As Integer =
                Convert.ToInt32(gridPrestamos.CurrentRow.Cells("id").Value)
            gridEstadoCuenta.DataSource = ClienteApi.NominaReporteEstadoCuentaPrestamo(prestamoId)
            Dim columnas = {
                ("fecha_movimiento", "Fecha", 95), ("tipo", "Tipo", 110), ("importe", "Importe", 100),
                ("saldo_despues", "Saldo despues", 110), ("referencia", "Referencia", 200),
                ("observaciones", "Observaciones", 360)}
            Dim indice As Integer = 0
            For Each columna In columnas
                If gridEstadoCuenta.Columns.Contains(columna.Item1) Then
                    Dim col = gridEstadoCuenta.Columns(columna.Item1)
                    col.HeaderText = columna.Item2 : col.Width = columna.Item3
                    col.DisplayIndex = indice : indice += 1
                End If
            Next
            If gridEstadoCuenta.Columns.Contains("fecha_movimiento") Then _
                gridEstadoCuenta.Columns("fecha_movimiento").DefaultCellStyle.Format = FormatoPos.FormatoFecha
            modNominaUi.FormatearColumnasMoneda(gridEstadoCuenta, "importe", "saldo_despues")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Subtitle holds sucursal and date range only; the statement grid is not part of the printout.
    ''' </summary>
    Private Sub ImprimirPrestamos()
        If gridPrestamos.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(gridPrestamos, "Prestamos de empleados",
                cboPreSucursal.Text & "  |  " & dtpPreDesde.Value.ToString(FormatoPos.FormatoFecha) &
                " al " & dtpPreHasta.Value.ToString(FormatoPos.FormatoFecha), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Prestamos por empleado (detallado)"

    'Cada préstamo se abre en sus movimientos, con subtotales y un total. La tabla trae el
    'nivel de cada renglón (EMPLEADO, PRESTAMO, MOV, SUBTOTAL, TOTAL) en una columna oculta
    'que se usa para pintar.

    Private ReadOnly gridPreDet As New DataGridView
    Private ReadOnly dtpPdDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpPdHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboPdSucursal As New ComboBox
    Private ReadOnly txtPdEmpleado As New TextBox
    Private ReadOnly lblPdEmpleado As New Label
    Private ReadOnly lblPdResumen As New Label
    ''' <summary>
    ''' 0 means no employee filter; set by SeleccionarPdEmpleado and reset when the box is emptied.
    ''' </summary>
    Private pdEmpleadoId As Integer = 0
    Private ReadOnly chkPdPeriodo As New CheckBox With {.Name = "chkPdPeriodo", .Text = "Solo otorgados del", .AutoSize = True}
    ''' <summary>
    ''' Scope key sent to the API; starts as "VIGENTES" to match the first view button, which the
    ''' first visit presses.
    ''' </summary>
    Private pdAlcance As String = "VIGENTES"

    ''' <summary>
    ''' Lays out the detailed loans report: sucursal, optional employee, an optional "granted
    ''' between" period, four scope buttons that each run the query, and print, Excel and PDF
    ''' buttons. A bottom summary band shows the grand total.
    ''' </summary>
    Private Sub ConstruirPrestamosDetallado(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 105, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 30, cboPdSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboPdSucursal, True)
        'el empleado es opcional: con el campo vacío entran todos los empleados y la leyenda
        'vuelve a "(todos)"
        modNominaUi.AgregarCampoEmpleado(Me, filtro, "Empleado", 350, 30, txtPdEmpleado, lblPdEmpleado,
                                         AddressOf SeleccionarPdEmpleado, cboPdSucursal)
        lblPdEmpleado.Width = 230
        AddHandler txtPdEmpleado.TextChanged, Sub()
                                                  If txtPdEmpleado.Text.Trim = "" Then
                                                      pdEmpleadoId = 0 : lblPdEmpleado.Text = "(todos)"
                                                  End If
                                              End Sub
        lblPdEmpleado.Text = "(todos)"

        'Apagado, el reporte muestra préstamos de cualquier fecha; prendido, sólo los otorgados
        'dentro del periodo.
        chkPdPeriodo.Location = New Point(15, 70)
        filtro.Controls.Add(chkPdPeriodo)
        dtpPdDesde.SetBounds(150, 67, 115, 24) : dtpPdHasta.SetBounds(295, 67, 115, 24)
        filtro.Controls.Add(dtpPdDesde)
        filtro.Controls.Add(New Label With {.Text = "al", .AutoSize = True, .Left = 272, .Top = 71})
        filtro.Controls.Add(dtpPdHasta)
        dtpPdDesde.Value = Date.Today.AddMonths(-3)
        dtpPdHasta.Value = Date.Today

        ' The two pickers are enabled only while the box is checked, since
        ' CargarPrestamosDetallado ignores them otherwise.
        Dim alternarPeriodo As Action =
            Sub()
                dtpPdDesde.Enabled = chkPdPeriodo.Checked
                dtpPdHasta.Enabled = chkPdPeriodo.Checked
            End Sub
        AddHandler chkPdPeriodo.CheckedChanged, Sub() alternarPeriodo()
        ' Called once so the pickers start disabled, matching the unchecked box.
        alternarPeriodo()

        'Las cuatro vistas como botones: el que se consulta queda marcado en negritas. Se
        'consulta el que se presiona, sobre el filtro que ya está capturado.
        Dim xBoton As Integer = 440
        Dim botonesVista As New List(Of Button)
        For Each vista In {("Vigentes", "VIGENTES", 100), ("Liquidados", "LIQUIDADOS", 110),
                           ("Vigentes y liquidados", "VIGENTES_LIQUIDADOS", 165), ("Cancelados", "CANCELADOS", 110)}
            Dim boton As New Button With {.Text = vista.Item1, .Left = xBoton, .Top = 64,
                                          .Width = vista.Item3, .Height = 30, .Tag = vista.Item2}
            filtro.Controls.Add(boton)
            botonesVista.Add(boton)
            ' Each handler captures its own copy of the scope key for the button it belongs to.
            Dim claveVista As String = vista.Item2
            AddHandler boton.Click, Sub()
                                        ' The scope is stored before querying, and the pressed
                                        ' button becomes bold while the others go back to regular.
                                        pdAlcance = claveVista
                                        For Each b In botonesVista
                                            b.Font = New Font(b.Font, If(CStr(b.Tag) = pdAlcance,
                                                                         FontStyle.Bold, FontStyle.Regular))
                                        Next
                                        CargarPrestamosDetallado()
                                    End Sub
            ' Buttons are laid left to right with an 8-pixel gap: scope buttons at 440, 548, 666
            ' and 839; after the 16-pixel extra gap the output buttons go at 973, 1071 and 1169.
            xBoton += vista.Item3 + 8
        Next
        xBoton += 16
        For Each accion In {("Imprimir", New Action(Sub() ImprimirPrestamosDetallado())),
                            ("Excel", New Action(Sub() ExcelPrestamosDetallado())),
                            ("PDF", New Action(Sub() PdfPrestamosDetallado()))}
            Dim boton As New Button With {.Text = accion.Item1, .Left = xBoton, .Top = 64,
                                          .Width = 90, .Height = 30}
            filtro.Controls.Add(boton)
            Dim alPresionar As Action = accion.Item2
            AddHandler boton.Click, Sub() alPresionar()
            xBoton += 98
        Next

        ' Computed from the tab's size at construction time, never less than 400; both the summary
        ' band and the grid are anchored to the bottom, so they follow later resizes from there.
        Dim altoPantalla As Integer = Math.Max(400, tab.ClientSize.Height - 40)
        lblPdResumen.SetBounds(15, altoPantalla, 1385, 34)
        lblPdResumen.Font = New Font(Me.Font.FontFamily, 11, FontStyle.Bold)
        lblPdResumen.TextAlign = ContentAlignment.MiddleLeft
        lblPdResumen.BackColor = Color.FromArgb(203, 213, 225) 'gris azulado: que resalte el total
        lblPdResumen.Padding = New Padding(8, 0, 0, 0)
        lblPdResumen.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        tab.Controls.Add(lblPdResumen)

        ' The grid ends 6 pixels above the summary band.
        gridPreDet.SetBounds(15, 122, 1385, altoPantalla - 6 - 122)
        modNominaUi.PrepararGrid(gridPreDet)
        gridPreDet.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridPreDet.Dock = DockStyle.None
        gridPreDet.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(gridPreDet)

        ' Local flag so the automatic first query happens only on the first time the tab becomes
        ' visible.
        Dim consultoPrimera As Boolean = False
        AddHandler tab.VisibleChanged,
            Sub()
                If Not consultoPrimera AndAlso tab.Visible Then
                    consultoPrimera = True
                    ' Pressing the first scope button runs the same path as a click: sets the
                    ' scope, bolds it and queries.
                    botonesVista(0).PerformClick()
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' Same flow as the other employee selectors, for the detailed loans filter.
    ''' </summary>
    Private Sub SeleccionarPdEmpleado(id As Integer)
        Dim empleado = ClienteApi.NominaEmpleado(id)
        If empleado IsNot Nothing Then
            txtPdEmpleado.Text = empleado.NumeroEmpleado
            lblPdEmpleado.Text = (empleado.Nombre & " " & empleado.Apellido).Trim
        End If
        ' Stored last: an employee without a number empties the box, which clears the filter.
        pdEmpleadoId = id
    End Sub

    ''' <summary>
    ''' Queries the hierarchical loan table for the current scope, sucursal, employee and optional
    ''' period, shapes the columns, styles rows by their nivel, sets the row count label and fills
    ''' the bottom band from the TOTAL row.
    ''' </summary>
    Private Sub CargarPrestamosDetallado()
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Both dates stay Nothing unless the period box is checked, so the API receives no
            ' period and returns loans of any grant date.
            Dim periodoDesde As Date? = Nothing
            Dim periodoHasta As Date? = Nothing
            If chkPdPeriodo.Checked Then
                periodoDesde = dtpPdDesde.Value.Date
                periodoHasta = dtpPdHasta.Value.Date
            End If
            Dim dt As DataTable = ClienteApi.NominaPrestamosPorEmpleado(
                pdAlcance, periodoDesde, periodoHasta,
                modNominaUi.IdSeleccionado(cboPdSucursal), pdEmpleadoId)
            gridPreDet.DataSource = dt
            Dim columnas = {
                ("numero", "No.", 45), ("empleado", "Empleado", 210), ("prestamo", "Prestamo", 65),
                ("otorgado", "Otorgado el", 90), ("estado", "Estado", 80),
                ("monto", "Monto", 95), ("desc_periodo", "Desc. por periodo", 105),
                ("fecha", "Fecha", 85), ("movimiento", "Movimiento", 90),
                ("cargo", "Cargo", 90), ("abono", "Abono", 90), ("saldo", "Saldo", 100),
                ("sucursal", "Sucursal", 130), ("referencia", "Referencia", 120),
                ("observaciones", "Observaciones", 260)}
            Dim indice As Integer = 0
            For Each columna In columnas
                If gridPreDet.Columns.Contains(columna.Item1) Then
                    Dim col = gridPreDet.Columns(columna.Item1)
                    col.HeaderText = columna.Item2 : col.Width = columna.Item3
                    ' Sorting is disabled so clicking a header cannot reorder the employee, loan,
                    ' movement and subtotal rows out of their nesting.
                    col.DisplayIndex = indice : col.SortMode = DataGridViewColumnSortMode.NotSortable
                    indice += 1
                End If
            Next
            ' nivel stays in the table for styling and counting but is hidden from the grid.
            If gridPreDet.Columns.Contains("nivel") Then gridPreDet.Columns("nivel").Visible = False
            For Each e In {"otorgado", "fecha"}
                If gridPreDet.Columns.Contains(e) Then gridPreDet.Columns(e).DefaultCellStyle.Format = FormatoPos.FormatoFecha
            Next
            ' Any cell format on the loan column is cleared so its value shows as it comes.
            If gridPreDet.Columns.Contains("prestamo") Then gridPreDet.Columns("prestamo").DefaultCellStyle.Format = ""
            modNominaUi.FormatearColumnasMoneda(gridPreDet, "monto", "desc_periodo",
                                                "cargo", "abono", "saldo")

            ' One bold font is created for all styled rows instead of one per row.
            Dim fuenteNegrita As New Font(gridPreDet.Font, FontStyle.Bold)
            For Each fila As DataGridViewRow In gridPreDet.Rows
                If fila.IsNewRow Then Continue For
                Select Case CStr(fila.Cells("nivel").Value)
                    Case "EMPLEADO"
                        fila.DefaultCellStyle.Font = fuenteNegrita
                        fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 232, 240)
                    Case "PRESTAMO"
                        fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 210)
                    Case "SUBTOTAL"
                        fila.DefaultCellStyle.Font = fuenteNegrita
                    Case "TOTAL"
                        fila.DefaultCellStyle.Font = fuenteNegrita
                        fila.DefaultCellStyle.BackColor = Color.FromArgb(203, 213, 225)
                End Select
                ' Gray text for cancelled loans is applied after the level styling, so it combines
                ' with any background set above.
                If Convert.ToString(fila.Cells("estado").Value) = "CANCELADO" Then _
                    fila.DefaultCellStyle.ForeColor = Color.Gray
            Next
            ' The count label is built on detail rows only: every row whose nivel is not MOV is
            ' declared extra. Example: 2 employees with one loan each, 5 movements, 2 subtotals
            ' and 1 total give 12 rows, of which 7 are extra, leaving 5 movements counted.
            ConteoGrid.FijarSustantivo(gridPreDet, "movimientos")
            'el conteo quita los renglones que no son de detalle
            ConteoGrid.FijarRenglonesExtra(gridPreDet, dt.Select("nivel <> 'MOV'").Length)
            ' The TOTAL row carries the grand totals; its empleado cell holds the label text shown
            ' first in the band.
            Dim total = dt.Select("nivel = 'TOTAL'")
            If total.Length = 0 Then
                lblPdResumen.Text = "Sin prestamos con este filtro."
            Else
                lblPdResumen.Text = CStr(total(0)("empleado")) & "    Prestado: " &
                    FormatoPos.MonedaConSigno(CDec(total(0)("monto"))) & "    Abonado: " &
                    FormatoPos.MonedaConSigno(CDec(total(0)("abono"))) & "    Saldo: " &
                    FormatoPos.MonedaConSigno(CDec(total(0)("saldo")))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Builds the one-line description used as subtitle for print, Excel and PDF: scope, sucursal,
    ''' employee, period or "any grant date", and the current summary band text, joined with " | ".
    ''' </summary>
    Private Function FiltroPrestamosDetallado() As String
        Dim alcance As String = If(pdAlcance = "VIGENTES_LIQUIDADOS", "Vigentes y liquidados",
                                   If(pdAlcance = "LIQUIDADOS", "Liquidados",
                                      If(pdAlcance = "CANCELADOS", "Cancelados", "Vigentes")))
        Dim partes = New List(Of String)
        partes.Add(alcance)
        partes.Add("Sucursal: " & cboPdSucursal.Text)
        partes.Add("Empleado: " & If(pdEmpleadoId > 0, lblPdEmpleado.Text, "(todos)"))
        If chkPdPeriodo.Checked Then
            partes.Add("Otorgados del " & dtpPdDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " &
                       dtpPdHasta.Value.ToString(FormatoPos.FormatoFecha))
        Else
            partes.Add("Cualquier fecha de otorgamiento")
        End If
        ' The summary is included whenever it has text, so an empty result prints "Sin prestamos
        ' con este filtro."
        If lblPdResumen.Text <> "" Then partes.Add(lblPdResumen.Text.Trim)
        Return String.Join("  |  ", partes)
    End Function

    ''' <summary>
    ''' Shared check for the three output buttons; it also tells the user which buttons fill the
    ''' grid.
    ''' </summary>
    Private Function HayPrestamosDetallado() As Boolean
        If gridPreDet.Rows.Count > 0 Then Return True
        MessageBox.Show("No hay nada que sacar: elige Vigentes, Liquidados, Vigentes y liquidados o Cancelados primero.",
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    Private Sub ImprimirPrestamosDetallado()
        If Not HayPrestamosDetallado() Then Return
        Try
            modImpresionGrid.ImprimirGrid(gridPreDet, "Prestamos por empleado", FiltroPrestamosDetallado(), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ExcelPrestamosDetallado()
        If HayPrestamosDetallado() Then _
            modImpresionGrid.ExportarGridExcel(gridPreDet, "Prestamos por empleado", FiltroPrestamosDetallado(), Nothing)
    End Sub

    Private Sub PdfPrestamosDetallado()
        If HayPrestamosDetallado() Then _
            modImpresionGrid.ExportarGridPdf(gridPreDet, "Prestamos por empleado", FiltroPrestamosDetallado(), Nothing)
    End Sub

#End Region

#Region "Nomina y saldos"

    Private ReadOnly gridNomina As New DataGridView
    Private ReadOnly dtpNomDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpNomHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}

    ''' <summary>
    ''' Lays out the payroll-paid report: a date range and the two shared buttons, anchored to the
    ''' right.
    ''' </summary>
    Private Sub ConstruirNomina(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Del", 15, 28, dtpNomDesde, 115, 24, 35, Nothing)
        UiHelpers.AgregarCampo(filtro, "Al", 185, 28, dtpNomHasta, 115, 24, 30, Nothing)
        ' Default range starts three months back; the end picker keeps its default value.
        dtpNomDesde.Value = Date.Today.AddMonths(-3)
        AgregarBotones(filtro, 1120, AddressOf CargarNomina, Sub() Imprimir(gridNomina, "Nomina pagada por sucursal"))
        gridNomina.SetBounds(15, 90, 1385, 645)
        modNominaUi.PrepararGrid(gridNomina)
        tab.Controls.Add(gridNomina)
    End Sub

    ''' <summary>
    ''' Queries payroll by sucursal for the range and formats the four money columns; there is no
    ''' wait cursor here.
    ''' </summary>
    Private Sub CargarNomina()
        Try
            gridNomina.DataSource = ClienteApi.NominaReporteNominaPorSucursal(dtpNomDesde.Value.Date, dtpNomHasta.Value.Date)
            modNominaUi.FormatearColumnasMoneda(gridNomina, "sueldo_base", "bonos", "deducciones", "neto")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private ReadOnly gridSaldos As New DataGridView
    Private ReadOnly cboSaldosSucursal As New ComboBox

    ''' <summary>
    ''' Lays out the employee balances report with a sucursal filter and the shared buttons.
    ''' </summary>
    Private Sub ConstruirSaldos(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 28, cboSaldosSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboSaldosSucursal, True)
        AgregarBotones(filtro, 1120, AddressOf CargarSaldos, Sub() Imprimir(gridSaldos, "Saldos de empleados"))
        gridSaldos.SetBounds(15, 90, 1385, 645)
        modNominaUi.PrepararGrid(gridSaldos)
        tab.Controls.Add(gridSaldos)
    End Sub

    ''' <summary>
    ''' Binds balances, hides the internal employee id column, formats the two money columns and
    ''' titles the visible ones.
    ''' </summary>
    Private Sub CargarSaldos()
        Try
            gridSaldos.DataSource = ClienteApi.NominaReporteSaldosEmpleados(
                modNominaUi.IdSeleccionado(cboSaldosSucursal))
            modNominaUi.OcultarColumnasGrid(gridSaldos, "empleado_id")
            modNominaUi.FormatearColumnasMoneda(gridSaldos, "saldo_prestamos", "adelantos_pendientes")
            modNominaUi.TitularColumnas(gridSaldos, New Dictionary(Of String, String) From {
                {"empleado", "Empleado"}, {"numero", "Numero"}, {"sucursal", "Sucursal"},
                {"saldo_prestamos", "Saldo de prestamos"}, {"adelantos_pendientes", "Adelantos pendientes"},
                {"prestamos_activos", "Prestamos activos"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Empleados (en general)"

    'Catálogo de la plantilla renglón por renglón (a diferencia del reporte por puesto, que
    'agrupa y suma). Arriba se busca, se filtra por sucursal y se puede incluir a los dados
    'de baja; a la derecha, la lista "Qué imprimir" con las columnas marcables.
    Private ReadOnly gridGeneral As New DataGridView
    Private ReadOnly txtGenBuscar As New TextBox
    Private ReadOnly cboGenSucursal As New ComboBox
    Private ReadOnly chkGenBajas As New CheckBox With {.Text = "Ver también los dados de baja"}
    Private ReadOnly chkGenConcepto As New CheckBox With
        {.Text = "Una columna por concepto (Puntualidad, Eficacia...)"}
    Private ReadOnly lstGenCampos As New CheckedListBox With {.CheckOnClick = True, .IntegralHeight = False}
    Private ReadOnly lblGenConteo As New Label
    ''' <summary>
    ''' Fields available for the current load: the base list plus one per dynamic concept column.
    ''' Rebuilt on every load.
    ''' </summary>
    Private ReadOnly camposGenerales As New List(Of CampoGeneral)
    ''' <summary>
    ''' Checked state per field key, kept across reloads so a user's choices survive searching and
    ''' filter changes; new keys take the field's default.
    ''' </summary>
    Private ReadOnly marcasGenerales As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Comma-joined keys of the last field list shown in "Qué imprimir"; the list is rebuilt only
    ''' when this changes.
    ''' </summary>
    Private firmaCamposGenerales As String = ""
    ''' <summary>
    ''' Total employees for the sucursal and bajas setting, counted only on loads with recontar
    ''' True; compared with the rows shown in the count label.
    ''' </summary>
    Private totalGeneral As Integer = 0
    ''' <summary>
    ''' While True, the check-list and filter handlers ignore events, so programmatic changes do not
    ''' trigger reloads or overwrite stored marks.
    ''' </summary>
    Private cargandoGeneral As Boolean = True
    ''' <summary>
    ''' Created only when the session may see wages; stays Nothing otherwise.
    ''' </summary>
    Private btnGenBonos As Button

    ''' <summary>
    ''' One printable column: key in the returned table, header, width, optional format ("C2" means
    ''' money), whether it starts checked and whether it is economic data.
    ''' </summary>
    Private Class CampoGeneral
        Public Clave As String
        Public Titulo As String
        Public Ancho As Integer
        Public Formato As String = ""
        Public PorDefecto As Boolean        'marcado la primera vez que el campo aparece
        Public Economico As Boolean         'dato económico: sólo con permiso de ver sueldos
        ''' <summary>
        ''' The check-list shows each field by its title.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Titulo
        End Function
    End Class

    ''' <summary>
    ''' Short factory so the field lists read one field per line with optional arguments omitted.
    ''' </summary>
    Private Shared Function CampoG(clave As String, titulo As String, ancho As Integer,
                                   Optional formato As String = "", Optional defecto As Boolean = False,
                                   Optional economico As Boolean = False) As CampoGeneral
        Return New CampoGeneral With {.Clave = clave, .Titulo = titulo, .Ancho = ancho,
                                      .Formato = formato, .PorDefecto = defecto, .Economico = economico}
    End Function

    ''' <summary>
    ''' Returns 24 base fields, plus 10 economic ones when verSueldos is True, in the order they
    ''' appear both in the grid and in "Qué imprimir".
    ''' </summary>
    Private Shared Function CamposBaseGeneral(verSueldos As Boolean) As List(Of CampoGeneral)
        Dim campos = New List(Of CampoGeneral) From {
            CampoG("numero_empleado", "Número", 70, , True),
            CampoG("nombre_completo", "Nombre", 200, , True),
            CampoG("sucursal", "Sucursal", 130, , True),
            CampoG("puesto", "Puesto", 130, , True),
            CampoG("tipo_contrato", "Contrato", 110),
            CampoG("jefe", "Jefe", 160),
            CampoG("fecha_ingreso", "Ingreso", 85, FormatoPos.FormatoFecha, True),
            CampoG("antiguedad", "Antigüedad", 90),
            CampoG("fecha_baja", "Baja", 85, FormatoPos.FormatoFecha),
            CampoG("horario", "Horario", 105),
            CampoG("dia_descanso", "Descanso", 90),
            CampoG("checa", "Checa", 60),
            CampoG("telefono", "Teléfono", 100, , True),
            CampoG("telefono_emergencia", "Tel. de emergencia", 115),
            CampoG("email", "Correo", 170),
            CampoG("direccion", "Dirección", 220),
            CampoG("curp", "CURP", 145),
            CampoG("rfc", "RFC", 115),
            CampoG("nss", "NSS", 105),
            CampoG("fecha_nacimiento", "Nacimiento", 90, FormatoPos.FormatoFecha),
            CampoG("edad", "Edad", 55),
            CampoG("genero", "Género", 80),
            CampoG("tipo_pago", "Tipo de pago", 100),
            CampoG("periodo", "Periodo", 100)}
        If verSueldos Then
            campos.AddRange({
                CampoG("sueldo", "Sueldo", 90, "C2", True, True),
                CampoG("banco", "Banco", 110, , , True),
                CampoG("cuenta_bancaria", "Cuenta", 130, , , True),
                CampoG("bonos", "Bonos", 90, "C2", True, True),
                CampoG("deducciones", "Deducciones", 95, "C2", True, True),
                CampoG("total_percepciones", "Total percepciones", 115, "C2", True, True),
                CampoG("neto_conceptos", "Bonos - deducciones", 110, "C2", , True),
                CampoG("deuda", "Deuda", 90, "C2", True, True),
                CampoG("saldo_prestamos", "Saldo de préstamos", 110, "C2", , True),
                CampoG("saldo_adelantos", "Saldo de adelantos", 110, "C2", , True)})
        End If
        Return campos
    End Function

    ''' <summary>
    ''' Lays out the general employee catalogue: search box, sucursal, bajas and per-concept
    ''' options, a count line, the grid, and the "Qué imprimir" panel whose check marks decide the
    ''' visible and printed columns.
    ''' </summary>
    Private Sub ConstruirEmpleadosGeneral(tab As TabPage)
        ' Read once here to decide which controls exist; CargarGeneral reads the permission again
        ' on every load.
        Dim verSueldos As Boolean = Sesion.TienePermiso("nomVerSueldos")

        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1305,
                                         .Height = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Buscar", 15, 28, txtGenBuscar, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 370, 28, cboGenSucursal, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboGenSucursal, True)
        chkGenBajas.SetBounds(15, 64, 240, 24)
        filtro.Controls.Add(chkGenBajas)
        'los bonos y deducciones por concepto son datos económicos: la marca sólo aparece con
        'permiso de ver sueldos
        If verSueldos Then
            ' Only added with permission, but its CheckedChanged handler is wired below in every
            ' case; CargarGeneral ignores the box without permission.
            chkGenConcepto.SetBounds(270, 64, 400, 24)
            filtro.Controls.Add(chkGenConcepto)
        End If

        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 1190, .Top = 26, .Width = 100,
                                            .Font = New Font(Me.Font, FontStyle.Bold),
                                            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        filtro.Controls.Add(btnImprimir)
        AddHandler btnImprimir.Click, Sub() ImprimirGeneral()
        If verSueldos Then
            btnGenBonos = New Button With {.Text = "Bonos por empleado...", .Left = 1020,
                                           .Top = 26, .Width = 160,
                                           .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            filtro.Controls.Add(btnGenBonos)
            AddHandler btnGenBonos.Click, Sub() ImprimirGeneralBonos()
        End If

        lblGenConteo.SetBounds(15, 116, 1305, 22)
        lblGenConteo.Font = New Font(Me.Font, FontStyle.Bold)
        lblGenConteo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tab.Controls.Add(lblGenConteo)

        ' Anchored right, top and bottom, so the panel keeps its width and stretches vertically
        ' with the tab.
        Dim panelQue As New Panel With {.Left = 1130, .Top = 142, .Width = 190, .Height = 593,
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right}
        Dim etiquetaQue As New Label With {.Text = "Qué imprimir", .Left = 0, .Top = 0,
                                           .Width = 190, .Height = 22, .Font = New Font(Me.Font, FontStyle.Bold)}
        lstGenCampos.SetBounds(0, 24, 190, 530)
        lstGenCampos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnTodo As New Button With {.Text = "Todo", .Left = 0, .Top = 560, .Width = 90,
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Dim btnNada As New Button With {.Text = "Nada", .Left = 100, .Top = 560, .Width = 90,
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        panelQue.Controls.AddRange({etiquetaQue, lstGenCampos, btnTodo, btnNada})
        tab.Controls.Add(panelQue)
        AddHandler btnTodo.Click, Sub() MarcarTodosGeneral(True)
        AddHandler btnNada.Click, Sub() MarcarTodosGeneral(False)

        ' Narrower than the other grids to leave room for the panel at its right.
        gridGeneral.SetBounds(15, 142, 1105, 593)
        gridGeneral.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(gridGeneral)
        gridGeneral.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        tab.Controls.Add(gridGeneral)

        ' Records the new mark, then defers the visibility update, because ItemCheck is raised
        ' before the list's checked state changes and GetItemChecked would still read the old
        ' value.
        AddHandler lstGenCampos.ItemCheck, Sub(s, e)
                                               If cargandoGeneral Then Return
                                               Dim campo = TryCast(lstGenCampos.Items(e.Index), CampoGeneral)
                                               If campo IsNot Nothing Then
                                                   marcasGenerales(campo.Clave) = (e.NewValue = CheckState.Checked)
                                                   BeginInvoke(New Action(AddressOf AplicarVisibilidadGeneral))
                                               End If
                                           End Sub
        ' Search typing reloads with recontar False, so the total stays the one counted at the
        ' last sucursal or bajas change.
        modBusquedaDinamica.Vincular(txtGenBuscar, gridGeneral, Sub()
                                                                    If Not cargandoGeneral Then CargarGeneral(False)
                                                                End Sub)
        ' Sucursal, bajas and per-concept changes reload and recount the total.
        Dim alCambiar As EventHandler = Sub(s, e)
                                            If cargandoGeneral Then Return
                                            CargarGeneral(True)
                                        End Sub
        AddHandler cboGenSucursal.SelectedIndexChanged, alCambiar
        AddHandler chkGenBajas.CheckedChanged, alCambiar
        AddHandler chkGenConcepto.CheckedChanged, alCambiar
        cargandoGeneral = False
        ' Lazy first load with a recount, only while the grid has no data source.
        AddHandler tab.Enter, Sub(s, e)
                                  If gridGeneral.DataSource Is Nothing Then CargarGeneral(True)
                              End Sub
    End Sub

    ''' <summary>
    ''' Queries employees with the search text, sucursal, bajas flag and per-concept option,
    ''' optionally recounts the total, rebuilds the field list and the grid's columns by hand,
    ''' refreshes "Qué imprimir" when the set of fields changed, and finally applies column
    ''' visibility and the count line.
    ''' </summary>
    Private Sub CargarGeneral(recontar As Boolean)
        Dim verSueldos As Boolean = Sesion.TienePermiso("nomVerSueldos")
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim sucursalId As Integer = modNominaUi.IdSeleccionado(cboGenSucursal)
            ' Per-concept columns are requested only with permission and the box checked; without
            ' permission the box's state is ignored.
            Dim porConcepto As Boolean = verSueldos AndAlso chkGenConcepto.Checked
            Dim dt = ClienteApi.NominaReporteEmpleadosGeneral(txtGenBuscar.Text.Trim, sucursalId,
                                                              chkGenBajas.Checked, porConcepto)
            'el total no cambia al teclear: sólo se vuelve a contar cuando se pide
            If recontar Then totalGeneral = ClienteApi.NominaReporteEmpleadosGeneralTotal(
                sucursalId, chkGenBajas.Checked)
            'los bonos y deducciones por concepto llegan como columnas dinámicas ("cpt|...")
            camposGenerales.Clear()
            camposGenerales.AddRange(CamposBaseGeneral(verSueldos))
            ' Each dynamic column becomes a checked-by-default economic money field titled by the
            ' name after the 4-character prefix: "cpt|Puntualidad" is titled "Puntualidad".
            For Each columna As DataColumn In dt.Columns
                If columna.ColumnName.StartsWith("cpt|", StringComparison.Ordinal) Then _
                    camposGenerales.Add(CampoG(columna.ColumnName, columna.ColumnName.Substring(4),
                                               105, "C2", True, True))
            Next
            'el "estado" sólo tiene sentido con la marca de incluir bajas; se oculta si no
            Dim cargandoViejo As Boolean = cargandoGeneral
            ' The previous value is restored afterwards instead of forcing False, so a caller that
            ' was already inside a loading section stays in it.
            cargandoGeneral = True
            Try
                ' Columns are built manually: existing ones are cleared after unbinding, so only
                ' the fields listed in camposGenerales are shown, in their order.
                gridGeneral.DataSource = Nothing
                gridGeneral.Columns.Clear()
                ' The estado column is always added first; only its visibility depends on the
                ' bajas box.
                Dim colEstado As New DataGridViewTextBoxColumn With {
                    .Name = "estado", .DataPropertyName = "estado", .HeaderText = "Estado",
                    .Width = 70, .Visible = chkGenBajas.Checked}
                gridGeneral.Columns.Add(colEstado)
                ' Fields the query did not return get no column, so they cannot be shown or
                ' printed on this load.
                For Each campo In camposGenerales
                    If dt.Columns.Contains(campo.Clave) Then
                        Dim columna As New DataGridViewTextBoxColumn With {
                            .Name = campo.Clave, .DataPropertyName = campo.Clave,
                            .HeaderText = campo.Titulo, .Width = campo.Ancho}
                        gridGeneral.Columns.Add(columna)
                    End If
                Next
                ' Bound after the columns exist; each column finds its data through
                ' DataPropertyName.
                gridGeneral.DataSource = dt
                ' Money fields go through the shared money formatter; any other non-empty format,
                ' such as the date format, is set directly.
                For Each campo In camposGenerales
                    If Not gridGeneral.Columns.Contains(campo.Clave) Then Continue For
                    If campo.Formato = "C2" Then
                        modNominaUi.FormatearColumnasMoneda(gridGeneral, campo.Clave)
                    ElseIf campo.Formato <> "" Then
                        gridGeneral.Columns(campo.Clave).DefaultCellStyle.Format = campo.Formato
                    End If
                Next
                'la lista de columnas se repuebla sólo cuando cambia el conjunto de campos
                'disponibles, no cuando sólo cambian las marcas
                Dim firma As String = String.Join(",", camposGenerales.Select(Function(c) c.Clave))
                If firma <> firmaCamposGenerales Then
                    firmaCamposGenerales = firma
                    lstGenCampos.Items.Clear()
                    For Each campo In camposGenerales
                        ' A field keeps the mark stored for its key; a key seen for the first time
                        ' takes PorDefecto and is stored, so later list rebuilds remember it.
                        Dim marcada As Boolean = campo.PorDefecto
                        If marcasGenerales.ContainsKey(campo.Clave) Then marcada = marcasGenerales(campo.Clave)
                        marcasGenerales(campo.Clave) = marcada
                        lstGenCampos.Items.Add(campo, marcada)
                    Next
                End If
            Finally
                cargandoGeneral = cargandoViejo
            End Try
            ' Runs after the loading flag is restored, and also updates the count line.
            AplicarVisibilidadGeneral()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el reporte de empleados: " & ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Shows each grid column whose field is checked and hides the unchecked ones, keeps estado
    ''' tied to the bajas box, then refreshes the count line with the number of checked columns.
    ''' </summary>
    Private Sub AplicarVisibilidadGeneral()
        For i As Integer = 0 To lstGenCampos.Items.Count - 1
            Dim campo = TryCast(lstGenCampos.Items(i), CampoGeneral)
            If campo Is Nothing Then Continue For
            If gridGeneral.Columns.Contains(campo.Clave) Then _
                gridGeneral.Columns(campo.Clave).Visible = lstGenCampos.GetItemChecked(i)
        Next
        If gridGeneral.Columns.Contains("estado") Then
            gridGeneral.Columns("estado").Visible = chkGenBajas.Checked
        End If
        ActualizarConteoGeneral()
    End Sub

    ''' <summary>
    ''' The loading flag is raised so each SetItemChecked does not go through the ItemCheck handler;
    ''' marks are stored directly here and visibility is applied once at the end.
    ''' </summary>
    Private Sub MarcarTodosGeneral(marcar As Boolean)
        cargandoGeneral = True
        Try
            For i As Integer = 0 To lstGenCampos.Items.Count - 1
                lstGenCampos.SetItemChecked(i, marcar)
                Dim campo = TryCast(lstGenCampos.Items(i), CampoGeneral)
                If campo IsNot Nothing Then marcasGenerales(campo.Clave) = marcar
            Next
        Finally
            cargandoGeneral = False
        End Try
        AplicarVisibilidadGeneral()
    End Sub

    ''' <summary>
    ''' Shows loaded rows, the total only when it differs, the active or bajas scope and the number
    ''' of columns to print. Example: 12 rows out of 40 gives "Mostrando: 12   De un total de: 40
    ''' (sólo activos)   ·   Columnas a imprimir: 5".
    ''' </summary>
    Private Sub ActualizarConteoGeneral()
        Dim dt As DataTable = TryCast(gridGeneral.DataSource, DataTable)
        Dim mostrados As Integer = If(dt Is Nothing, 0, dt.Rows.Count)
        Dim texto As String = "Mostrando: " & mostrados
        ' The total is skipped when it equals the rows shown, which includes both being 0 before
        ' any count.
        If totalGeneral <> mostrados Then texto &= "   De un total de: " & totalGeneral
        texto &= If(chkGenBajas.Checked, "   (activos y dados de baja)", "   (sólo activos)")
        texto &= "   ·   Columnas a imprimir: " & lstGenCampos.CheckedItems.Count
        lblGenConteo.Text = texto
    End Sub

    ''' <summary>
    ''' Subtitle for the general printout: sucursal, active or bajas scope, an "assigned as of
    ''' today" note when bonus or deduction columns are checked, and the search text if any.
    ''' </summary>
    Private Function SubtituloGeneral() As String
        Dim subtitulo As String = cboGenSucursal.Text &
            If(chkGenBajas.Checked, "  |  activos y dados de baja", "  |  sólo activos")
        ' The note appears only for checked economic fields outside the six fixed ones listed,
        ' which leaves bonos, deducciones, total_percepciones, neto_conceptos and the per-concept
        ' "cpt|" columns.
        If Sesion.TienePermiso("nomVerSueldos") _
            AndAlso lstGenCampos.CheckedItems.Cast(Of CampoGeneral).Any(
                Function(c) c.Economico AndAlso
                    Not {"sueldo", "banco", "cuenta_bancaria",
                         "saldo_prestamos", "saldo_adelantos", "deuda"}.Contains(c.Clave)) Then
            subtitulo &= "  |  bonos y deducciones asignados al " &
                         Date.Today.ToString(FormatoPos.FormatoFecha, CultureInfo.InvariantCulture)
        End If
        If txtGenBuscar.Text.Trim <> "" Then subtitulo &= "  |  filtro: " & txtGenBuscar.Text.Trim
        Return subtitulo
    End Function

    ''' <summary>
    ''' Prints the grid with its visible columns; it needs at least one checked field and at least
    ''' one employee row.
    ''' </summary>
    Private Sub ImprimirGeneral()
        If lstGenCampos.CheckedItems.Count = 0 Then
            MessageBox.Show("No hay ninguna columna marcada en «Qué imprimir».", "Reporte general de empleados",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If gridGeneral.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados en la lista para imprimir.", "Reporte general de empleados",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(gridGeneral, "Reporte general de empleados", SubtituloGeneral(), Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' El mismo reporte general, pero sólo de los bonos y deducciones: por cada empleado de
    ''' los que se están viendo, qué conceptos trae asignados.
    ''' </summary>
    Private Sub ImprimirGeneralBonos()
        ' Uses the table bound to the grid, so employees and their order match what is on screen.
        Dim dt As DataTable = TryCast(gridGeneral.DataSource, DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados en la lista para imprimir.", "Bonos y deducciones por empleado",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Me.Cursor = Cursors.WaitCursor
            'una sola consulta para toda la lista: trae los conceptos de todos los empleados
            'visibles (con los mismos filtros que la tabla) y se reparten por empleado
            Dim conceptos As DataTable = ClienteApi.NominaReporteEmpleadosConceptos(
                txtGenBuscar.Text.Trim, modNominaUi.IdSeleccionado(cboGenSucursal), chkGenBajas.Checked)
            ' Concept rows are grouped by employee id in one pass, so each employee's list is
            ' found by id without searching the whole table again.
            Dim porEmpleado As New Dictionary(Of Long, List(Of DataRow))
            For Each fila As DataRow In conceptos.Rows
                Dim id = Convert.ToInt64(fila("empleado_id"))
                If Not porEmpleado.ContainsKey(id) Then porEmpleado(id) = New List(Of DataRow)
                porEmpleado(id).Add(fila)
            Next
            Dim bloques As New List(Of BloqueEmpleado)
            Dim sinConceptos As Integer = 0
            ' Walks the grid's employees, not the concept table, so the printout follows the
            ' grid's order and skips concept rows for anyone not listed.
            For Each fila As DataRow In dt.Rows
                Dim id = Convert.ToInt64(fila("id"))
                If Not porEmpleado.ContainsKey(id) Then
                    'los empleados sin conceptos asignados no salen; sólo se cuentan
                    sinConceptos += 1
                    Continue For
                End If
                Dim numero = Convert.ToString(fila("numero_empleado"))
                Dim nombre = Convert.ToString(fila("nombre_completo"))
                ' Detail line joins puesto and sucursal; the header is the name alone when the
                ' number is empty.
                Dim bloque As New BloqueEmpleado With {
                    .Encabezado = If(numero = "", nombre, numero & "  ·  " & nombre),
                    .Detalle = Convert.ToString(fila("puesto")) & "  ·  " & Convert.ToString(fila("sucursal"))}
                For Each concepto As DataRow In porEmpleado(id)
                    bloque.Conceptos.Add(New ConceptoImpreso With {
                        .Concepto = Convert.ToString(concepto("concepto")),
                        .EsBono = ConceptoNominaTipo.EsPercepcion(Convert.ToString(concepto("tipo"))),
                        .Importe = ValorDec(concepto("importe")),
                        .Variable = Convert.ToString(concepto("tipo_calculo")) <> "MONTO_FIJO"})
                Next
                bloques.Add(bloque)
            Next
            ' When nobody has concepts, nothing is printed and the message says where concepts are
            ' assigned.
            If bloques.Count = 0 Then
                MessageBox.Show("Ninguno de los empleados que estás viendo tiene bonos ni deducciones asignados." &
                                vbCrLf & vbCrLf & "Se asignan en la ficha del empleado, en el bloque de conceptos de nómina.",
                                "Bonos y deducciones por empleado", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim subtitulo As String = cboGenSucursal.Text &
                If(chkGenBajas.Checked, "  |  activos y dados de baja", "  |  sólo activos")
            If txtGenBuscar.Text.Trim <> "" Then subtitulo &= "  |  filtro: " & txtGenBuscar.Text.Trim
            ' Employees left out are counted in the subtitle. Example: 20 employees with 15 having
            ' concepts prints 15 blocks and "5 sin conceptos asignados (no salen)".
            If sinConceptos > 0 Then subtitulo &= "  |  " & sinConceptos & " sin conceptos asignados (no salen)"
            modImpresionPorEmpleado.Imprimir(bloques, "Bonos y deducciones por empleado", subtitulo, Me)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Plantilla por puesto"

    Private ReadOnly gridPlantilla As New DataGridView
    Private ReadOnly cboPlantillaSucursal As New ComboBox

    ''' <summary>
    ''' Lays out the headcount-by-position report with a sucursal filter and the shared buttons.
    ''' </summary>
    Private Sub ConstruirPlantilla(tab As TabPage)
        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1385,
                                         .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(filtro)
        UiHelpers.AgregarCampo(filtro, "Sucursal", 15, 28, cboPlantillaSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        modNominaUi.PoblarComboSucursales(cboPlantillaSucursal, True)
        AgregarBotones(filtro, 1120, AddressOf CargarPlantilla, Sub() Imprimir(gridPlantilla, "Plantilla"))
        gridPlantilla.SetBounds(15, 90, 1385, 645)
        modNominaUi.PrepararGrid(gridPlantilla)
        tab.Controls.Add(gridPlantilla)
    End Sub

    ''' <summary>
    ''' Binds headcount by position and sucursal, formats the two wage columns as money and titles
    ''' the columns.
    ''' </summary>
    Private Sub CargarPlantilla()
        Try
            gridPlantilla.DataSource = ClienteApi.NominaReportePlantilla(
                modNominaUi.IdSeleccionado(cboPlantillaSucursal))
            modNominaUi.FormatearColumnasMoneda(gridPlantilla, "suma_sueldos", "sueldo_promedio")
            modNominaUi.TitularColumnas(gridPlantilla, New Dictionary(Of String, String) From {
                {"sucursal", "Sucursal"}, {"puesto", "Puesto"}, {"empleados", "Empleados"},
                {"suma_sueldos", "Suma de sueldos"}, {"sueldo_promedio", "Sueldo promedio"},
                {"checan", "Checan reloj"}, {"checan_movil", "Checan movil"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

    ''' <summary>Agrega al filtro los botones Consultar e Imprimir.</summary>
    Private Sub AgregarBotones(contenedor As Control, left As Integer, consultar As Action, imprimir As Action, Optional top As Integer = 26)
        ' Consultar sits at left and Imprimir 130 pixels to its right, both 120 wide.
        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = left, .Top = top, .Width = 120}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = left + 130, .Top = top, .Width = 120}
        ' Only the default top row is anchored to the right edge; callers passing another top,
        ' such as 64 on a second filter row, keep the default anchoring.
        If top = 26 Then
            btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        End If
        contenedor.Controls.AddRange({btnConsultar, btnImprimir})
        AddHandler btnConsultar.Click, Sub() consultar()
        AddHandler btnImprimir.Click, Sub() imprimir()
    End Sub

    ''' <summary>
    ''' Generic print for tabs whose filters are not repeated on paper: an empty grid shows the
    ''' "consulta primero" message and the printout has an empty subtitle.
    ''' </summary>
    Private Sub Imprimir(grid As DataGridView, titulo As String)
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            modImpresionGrid.ImprimirGrid(grid, titulo, "", Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
