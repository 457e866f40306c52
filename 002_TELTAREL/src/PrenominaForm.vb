''' <summary>
''' Prenomina: calcula la nomina de una sucursal en un periodo (asistencia del checador, faltas,
''' retardos, conceptos, prestamos y adelantos que se descuentan) con /api/nomina/prenomina/calcular,
''' la guarda abierta o la cierra (/api/nomina/prenomina/guardar). Al cerrar, si la sucursal exige
''' elegir de donde sale el dinero, se toman las fuentes que el servidor sugiere
''' (/api/nomina/prenomina/fuentes). Abajo, los conceptos del empleado elegido.
''' </summary>
Public Class PrenominaForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly cboPeriodo As New ComboBox With {.Name = "cboPeriodo"}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Name = "dtpDesde", .Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Name = "dtpHasta", .Format = DateTimePickerFormat.Short}
    Private ReadOnly gridEmpleados As New DataGridView With {.Name = "gridEmpleados"}
    Private ReadOnly gridConceptos As New DataGridView With {.Name = "gridConceptos"}
    Private ReadOnly lblTotales As New Label With {.Name = "lblTotales"}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' calculo holds the last DTO returned by calculating or saving, and MostrarConceptos,
    ''' JustificarFalta, Guardar and Resultado all read it.
    ''' </summary>
    Private calculo As PrenominaCalculoDTO
    ''' <summary>
    ''' cargando starts as True so that the SelectedIndexChanged events raised while the constructor
    ''' fills the combos do not call Sugerir. Sugerir also sets it while it changes the combo
    ''' itself.
    ''' </summary>
    Private cargando As Boolean = True

    ''' <summary>La ultima prenomina calculada o guardada (Nothing antes de calcular).</summary>
    Public ReadOnly Property Resultado As PrenominaCalculoDTO
        Get
            Return calculo
        End Get
    End Property

    Public Sub New()
        Text = "Prenomina"
        Width = 1300
        Height = 720
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Sucursal", 12, 16, cboSucursal, 220)
        UiHelpers.AgregarCampo(Me, "Periodo", 345, 16, cboPeriodo, 150)
        UiHelpers.AgregarCampo(Me, "Del", 610, 16, dtpDesde, 110, 24, 40)
        UiHelpers.AgregarCampo(Me, "al", 770, 16, dtpHasta, 110, 24, 30)
        Dim btnCalcular As New Button With {.Text = "Calcular", .Name = "bCalcular", .Left = 930, .Top = 10, .Width = 110, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar", .Left = 1048, .Top = 10, .Width = 110, .Height = 32}
        Dim btnCerrar As New Button With {.Text = "Cerrar nomina", .Name = "bCerrarNomina", .Left = 1166, .Top = 10, .Width = 110, .Height = 32}
        Dim btnJustificar As New Button With {.Text = "Justificar falta", .Name = "bJustificar", .Left = 1136, .Top = 48, .Width = 140, .Height = 32}
        lblEstado.SetBounds(12, 48, 1110, 36)
        modNominaUi.PrepararGrid(gridEmpleados)
        gridEmpleados.SetBounds(12, 88, 1260, 330)
        gridEmpleados.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTotales.SetBounds(12, 422, 1260, 24)
        lblTotales.Font = New Font(Font, FontStyle.Bold)
        modNominaUi.PrepararGrid(gridConceptos)
        gridConceptos.SetBounds(12, 450, 1260, 220)
        Controls.AddRange({btnCalcular, btnGuardar, btnCerrar, btnJustificar, lblEstado, gridEmpleados, lblTotales, gridConceptos})

        AddHandler btnCalcular.Click, Sub() Calcular()
        AddHandler btnGuardar.Click, Sub() Guardar(False)
        AddHandler btnCerrar.Click, Sub() Guardar(True)
        AddHandler btnJustificar.Click, Sub() JustificarFalta()
        AddHandler gridEmpleados.SelectionChanged, Sub() MostrarConceptos()
        ' While cargando is True, combo changes are ignored; otherwise a new branch or period
        ' fetches the suggested dates.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() If Not cargando Then Sugerir()
        AddHandler cboPeriodo.SelectedIndexChanged, Sub() If Not cargando Then Sugerir()

        SelectorColumnasGrid.Declarar(gridEmpleados,
            SelectorColumnasGrid.ColumnaVisible("Numero", "Num.", 55),
            SelectorColumnasGrid.ColumnaVisible("Empleado", "Empleado", 200),
            SelectorColumnasGrid.ColumnaVisible("SueldoBase", "Sueldo", 85),
            SelectorColumnasGrid.ColumnaVisible("DiasTrabajados", "Dias", 45),
            SelectorColumnasGrid.ColumnaVisible("Faltas", "Faltas", 50),
            SelectorColumnasGrid.ColumnaVisible("Retardos", "Retardos", 60),
            SelectorColumnasGrid.ColumnaVisible("Bonos", "Bonos", 80),
            SelectorColumnasGrid.ColumnaVisible("DescuentoFaltas", "Desc. faltas", 85),
            SelectorColumnasGrid.ColumnaVisible("Deducciones", "Deducciones", 85),
            SelectorColumnasGrid.ColumnaVisible("Prestamos", "Prestamos", 85),
            SelectorColumnasGrid.ColumnaVisible("Adelantos", "Adelantos", 80),
            SelectorColumnasGrid.ColumnaVisible("Neto", "Neto", 90),
            SelectorColumnasGrid.ColumnaOpcional("Sucursal", "Sucursal", 110),
            SelectorColumnasGrid.ColumnaOpcional("Justificadas", "Justificadas", 70),
            SelectorColumnasGrid.ColumnaOpcional("SaldoPrestamos", "Saldo prestamos", 90),
            SelectorColumnasGrid.ColumnaOpcional("Tope", "Tope", 120))
        Try
            ' If loading the branches or periods fails, the message appears in lblEstado and the
            ' form still opens.
            modNominaUi.PoblarComboSucursales(cboSucursal, False)
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
            modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(), "id", "descripcion")
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        ' The flag is cleared before calling Sugerir once by hand, so the first suggestion uses
        ' the branch chosen from the session.
        cargando = False
        Sugerir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        ' Errors are shown in firebrick and confirmations in sea green, both in the same status
        ' label.
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    ''' <summary>El periodo que toca a la sucursal: su tipo por omision y las fechas que siguen.</summary>
    Private Sub Sugerir()
        Dim sucursalId = modNominaUi.IdSeleccionado(cboSucursal)
        ' With no branch selected, the period and dates keep their current values.
        If sucursalId <= 0 Then Return
        Try
            ' The flag is raised so that SeleccionarId on cboPeriodo does not re-enter Sugerir
            ' through SelectedIndexChanged.
            cargando = True
            ' The period currently chosen is sent, so the server suggests dates for that period
            ' type.
            Dim rango = ClienteApi.NominaPeriodoSugerido(sucursalId, Nothing, modNominaUi.IdSeleccionado(cboPeriodo))
            If rango IsNot Nothing Then
                ' The server's default period is applied only when the user has not chosen one; a
                ' chosen period is kept.
                If modNominaUi.IdSeleccionado(cboPeriodo) <= 0 Then modNominaUi.SeleccionarId(cboPeriodo, rango.PeriodoDefaultId)
                ' Date.MinValue means the server gave no date, so the picker keeps its value.
                If rango.FechaInicio > Date.MinValue Then dtpDesde.Value = rango.FechaInicio.Date
                If rango.FechaFin > Date.MinValue Then dtpHasta.Value = rango.FechaFin.Date
            End If
        Catch ex As Exception
            Avisar(ex.Message, True)
        Finally
            ' Finally lowers the flag even when the call fails, so later combo changes still
            ' trigger suggestions.
            cargando = False
        End Try
    End Sub

    Private Function Validar() As Boolean
        If modNominaUi.IdSeleccionado(cboSucursal) <= 0 Then
            Avisar("Elige la sucursal.", True)
            Return False
        End If
        If modNominaUi.IdSeleccionado(cboPeriodo) <= 0 Then
            Avisar("Elige el periodo de la nomina.", True)
            Return False
        End If
        ' Only the dates are compared, so a range that starts and ends on the same day is valid.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Avisar("La fecha final no puede ser anterior a la inicial.", True)
            Return False
        End If
        Return True
    End Function

    Public Sub Calcular()
        If Not Validar() Then Return
        Try
            Cursor = Cursors.WaitCursor
            ' The result replaces calculo through Mostrar. It is not stored on the server until
            ' Guardar runs.
            Mostrar(ClienteApi.NominaCalcularPrenomina(modNominaUi.IdSeleccionado(cboPeriodo), modNominaUi.IdSeleccionado(cboSucursal),
                                                       dtpDesde.Value.Date, dtpHasta.Value.Date))
        Catch ex As Exception
            Avisar("No se pudo calcular: " & ex.Message, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Mostrar(c As PrenominaCalculoDTO)
        calculo = c
        ' The table is built with typed columns, Integer for counts and Decimal for amounts, so
        ' the bound grid holds numbers rather than text.
        Dim dt As New DataTable
        For Each col In {"EmpleadoId", "Numero", "Empleado", "Sucursal", "TipoPago", "Tope"}
            dt.Columns.Add(col, If(col = "EmpleadoId", GetType(Integer), GetType(String)))
        Next
        For Each col In {"DiasTrabajados", "Faltas", "Justificadas", "Retardos"}
            dt.Columns.Add(col, GetType(Integer))
        Next
        For Each col In {"SueldoBase", "Bonos", "Viajes", "DescuentoFaltas", "Deducciones", "Prestamos", "SaldoPrestamos", "Adelantos", "Neto"}
            dt.Columns.Add(col, GetType(Decimal))
        Next
        For Each e In c.Empleados
            ' The values must follow the exact order in which the columns were added above: first
            ' the id and text fields, then the four counts, then the nine amounts.
            dt.Rows.Add(e.EmpleadoId, e.Numero, e.Empleado, e.Sucursal, e.TipoPago, e.Tope, e.DiasTrabajados, e.Faltas, e.Justificadas,
                        e.Retardos, e.SueldoBase, e.Bonos, e.Viajes, e.DescuentoFaltas, e.Deducciones, e.Prestamos, e.SaldoPrestamos, e.Adelantos, e.Neto)
        Next
        gridEmpleados.DataSource = dt
        ' EmpleadoId, TipoPago and Viajes stay in the table but are never offered in the column
        ' selector. EmpleadoId is still read from the hidden cell to find the employee.
        SelectorColumnasGrid.NuncaOfrecer(gridEmpleados, {"EmpleadoId", "TipoPago", "Viajes"})
        modNominaUi.FormatearColumnasMoneda(gridEmpleados, "SueldoBase", "Bonos", "DescuentoFaltas", "Deducciones", "Prestamos", "SaldoPrestamos", "Adelantos", "Neto")
        lblTotales.Text = $"{c.Empleados.Count} empleados   Sueldos {FormatoPos.Moneda(c.TotalSueldoBase)}   Bonos {FormatoPos.Moneda(c.TotalBonos)}   " &
                          $"Deducciones {FormatoPos.Moneda(c.TotalDeducciones)}   Neto {FormatoPos.Moneda(c.TotalNeto)}   Estado: {c.Estado}"
        ' Bloqueo takes precedence over Advertencia, and only when both are empty is the saved or
        ' unsaved status shown. Guardar also refuses to save while Bloqueo is set.
        If c.Bloqueo <> "" Then
            Avisar(c.Bloqueo, True)
        ElseIf c.Advertencia <> "" Then
            Avisar(c.Advertencia, True)
        Else
            ' For example, PrenominaId 12 with Estado "Abierta" shows "Prenomina #12 Abierta.",
            ' while an id of 0 shows "Calculada; aun no se guarda.", followed by the payment
            ' source if there is one.
            Avisar(If(c.PrenominaId > 0, $"Prenomina #{c.PrenominaId} {c.Estado}.", "Calculada; aun no se guarda.") &
                   If(c.DondeSalioElDinero <> "", " Pagada de: " & c.DondeSalioElDinero, ""), False)
        End If
        ' After rebinding, the concept grid is refreshed for whichever employee row is now
        ' current.
        MostrarConceptos()
    End Sub

    Private Sub MostrarConceptos()
        ' Before any calculation, or with no row selected, the concept grid is emptied.
        If calculo Is Nothing OrElse gridEmpleados.CurrentRow Is Nothing Then
            gridConceptos.DataSource = Nothing
            Return
        End If
        Dim empleadoId = Convert.ToInt32(gridEmpleados.CurrentRow.Cells("EmpleadoId").Value)
        Dim e = calculo.Empleados.FirstOrDefault(Function(x) x.EmpleadoId = empleadoId)
        ' An id that is not found in calculo leaves the concept grid unchanged.
        If e Is Nothing Then Return
        ' The anonymous projection limits the grid to these seven fields of each concept, in this
        ' order.
        gridConceptos.DataSource = e.Conceptos.Select(Function(k) New With {k.Concepto, k.Tipo, k.Origen, k.Regla, k.Importe, k.Aprobado, k.Observacion}).ToList()
        modNominaUi.FormatearColumnasMoneda(gridConceptos, "Importe")
    End Sub

    ''' <summary>Justifica faltas del empleado elegido en el periodo (JustificarFaltaForm) y vuelve a calcular.</summary>
    Private Sub JustificarFalta()
        If calculo Is Nothing OrElse gridEmpleados.CurrentRow Is Nothing Then
            Avisar("Calcula la prenomina y elige al empleado cuya falta vas a justificar.", True)
            Return
        End If
        Dim empleadoId = Convert.ToInt32(gridEmpleados.CurrentRow.Cells("EmpleadoId").Value)
        ' The row was built from calculo by Mostrar, so the employee is looked up there to get the
        ' branch and name passed to the dialog. First throws if the id is absent.
        Dim e = calculo.Empleados.First(Function(x) x.EmpleadoId = empleadoId)
        Using f As New JustificarFaltaForm(empleadoId, e.SucursalId, e.Empleado, dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' The prenomina is recalculated only when the dialog returns OK, so the justified
            ' absences appear in the new result.
            If f.ShowDialog(Me) = DialogResult.OK Then Calcular()
        End Using
    End Sub

    Public Sub Guardar(cerrar As Boolean)
        ' The save uses the period, branch and dates currently in the controls, not necessarily
        ' the ones used for the last calculation.
        If Not Validar() Then Return
        If calculo Is Nothing Then
            Avisar("Calcula la prenomina antes de " & If(cerrar, "cerrarla.", "guardarla."), True)
            Return
        End If
        ' A blocked calculation can be neither saved nor closed.
        If calculo.Bloqueo <> "" Then
            Avisar(calculo.Bloqueo, True)
            Return
        End If
        Dim sucursalId = modNominaUi.IdSeleccionado(cboSucursal)
        ' fuentes stays Nothing for a plain save, and also when closing for a branch that does not
        ' require choosing payment sources.
        Dim fuentes As List(Of FuentePagoNominaDTO) = Nothing
        Try
            Cursor = Cursors.WaitCursor
            If cerrar Then
                ' A Return inside the Try still runs the Finally block, so the cursor is restored
                ' when the user cancels.
                If Not modNominaUi.ConfirmarAccion(Me, Text, $"¿Cerrar la nomina de {cboSucursal.Text} por {FormatoPos.Moneda(calculo.TotalNeto)}? Una nomina cerrada ya no se recalcula.") Then Return
                ' The server is asked which sources can pay the net total of the current
                ' calculation.
                Dim f = ClienteApi.NominaFuentesPago(sucursalId, calculo.TotalNeto)
                If f IsNot Nothing AndAlso f.ExigeElegir Then
                    ' Only options with a positive suggested amount become sources. For example,
                    ' suggestions of 5000, 0 and 2000 produce two sources: 5000 and 2000.
                    fuentes = f.Opciones.Where(Function(o) o.Sugerido > 0D).
                        Select(Function(o) New FuentePagoNominaDTO With {.RepositorioId = o.RepositorioId, .Importe = o.Sugerido}).ToList()
                    ' Closing stops when the server says the sources do not cover the total or
                    ' when no option suggested any amount. The server's Aviso text is appended to
                    ' the message.
                    If Not f.Cubre OrElse fuentes.Count = 0 Then
                        Avisar("No alcanza el dinero para pagar la nomina. " & f.Aviso, True)
                        Return
                    End If
                End If
            End If
            ' The server's response replaces calculo and redraws the grid, so the status line
            ' shows the new id, state and payment source.
            Mostrar(ClienteApi.NominaGuardarPrenomina(modNominaUi.IdSeleccionado(cboPeriodo), sucursalId,
                                                      dtpDesde.Value.Date, dtpHasta.Value.Date, cerrar, fuentes))
        Catch ex As Exception
            ' The error message reflects which action failed: saving or closing.
            Avisar("No se pudo " & If(cerrar, "cerrar: ", "guardar: ") & ex.Message, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
