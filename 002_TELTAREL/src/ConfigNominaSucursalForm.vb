''' <summary>
''' Configuracion de nomina por sucursal: horario, retardos, tolerancias de apertura, salida y
''' comida, dia de descanso, como se cuentan los dias y se redondea la nomina y el periodo que se
''' propone. Se lee de /api/nomina/config-sucursal/{id} (o los valores de fabrica si la sucursal no
''' tiene) y se guarda entera con POST /api/nomina/config-sucursal.
''' </summary>
Public Class ConfigNominaSucursalForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly dtpEntrada As New DateTimePicker With {.Name = "dtpEntrada", .Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True}
    Private ReadOnly dtpSalida As New DateTimePicker With {.Name = "dtpSalida", .Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True}
    ''' <summary>
    ''' Each NumericUpDown's Maximum is the upper bound that Poner clamps loaded values to: 240
    ''' minutes for most tolerances, 600 for the entry window.
    ''' </summary>
    Private ReadOnly nudRetardo As New NumericUpDown With {.Name = "nudRetardo", .Maximum = 240}
    Private ReadOnly nudRetardo2 As New NumericUpDown With {.Maximum = 240}
    Private ReadOnly nudApertura As New NumericUpDown With {.Maximum = 240}
    Private ReadOnly nudEntradaValida As New NumericUpDown With {.Maximum = 600}
    Private ReadOnly chkValidaSalida As New CheckBox With {.Text = "Valida la salida", .AutoSize = True}
    Private ReadOnly nudSalidaTol As New NumericUpDown With {.Maximum = 240}
    Private ReadOnly chkValidaComida As New CheckBox With {.Text = "Valida la comida", .AutoSize = True}
    Private ReadOnly nudComida As New NumericUpDown With {.Maximum = 240}
    Private ReadOnly nudComidaTol As New NumericUpDown With {.Maximum = 240}
    Private ReadOnly cboDescanso As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboInicioSemana As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkAbreDomingo As New CheckBox With {.Text = "Abre en domingo", .AutoSize = True}
    Private ReadOnly chkFestivoDoble As New CheckBox With {.Text = "Festivo trabajado se paga doble", .AutoSize = True}
    Private ReadOnly cboModoDias As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Minimum 1, so a stored 0 loads as 1.
    ''' </summary>
    Private ReadOnly nudDiasPeriodo As New NumericUpDown With {.Minimum = 1, .Maximum = 7}
    Private ReadOnly nudPctMinimo As New NumericUpDown With {.Maximum = 100}
    Private ReadOnly cboRedondeo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly nudDecimales As New NumericUpDown With {.Maximum = 4}
    ''' <summary>
    ''' Filled in the constructor from NominaPeriodos, with "(Ninguno)" passed as the label for no
    ''' period.
    ''' </summary>
    Private ReadOnly cboPeriodo As New ComboBox
    ''' <summary>
    ''' 0 means no rank: Guardar sends it as Nothing, and Cargar reads Nothing back as 0.
    ''' </summary>
    Private ReadOnly nudOrden As New NumericUpDown With {.Maximum = 999}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' True while the constructor fills the combos, so SelectedIndexChanged on cboSucursal does not
    ''' start a load before every control is ready; it is cleared just before the first explicit
    ''' Cargar.
    ''' </summary>
    Private cargando As Boolean = True

    ''' <summary>
    ''' Index 0 is Sunday; the combos' SelectedIndex is what is stored as DiaDescanso and
    ''' DiaInicioSemana, so this order defines the day numbering.
    ''' </summary>
    Private Shared ReadOnly Dias As String() = {"Domingo", "Lunes", "Martes", "Miercoles", "Jueves", "Viernes", "Sabado"}

    Public Sub New()
        Text = "Configuracion de nomina por sucursal"
        Width = 900
        Height = 560
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Sucursal", 15, 18, cboSucursal, 280)
        Dim horario As New GroupBox With {.Text = "Horario y tolerancias (minutos)", .Left = 15, .Top = 52, .Width = 420, .Height = 400}
        Dim y = 28
        For Each campo In {("Entrada", CType(dtpEntrada, Control)), ("Salida", dtpSalida), ("Retardo despues de", nudRetardo),
                           ("Segundo retardo", nudRetardo2), ("Tolerancia si abren tarde", nudApertura),
                           ("La entrada vale hasta", nudEntradaValida)}
            ' Labels sit at x 12 and each field row steps y by 34 (checkbox rows by 28), so
            ' inserting a field shifts everything below it.
            UiHelpers.AgregarCampo(horario, campo.Item1, 12, y, campo.Item2, 90, 24, 190) : y += 34
        Next
        chkValidaSalida.Location = New Point(12, y) : horario.Controls.Add(chkValidaSalida) : y += 28
        UiHelpers.AgregarCampo(horario, "Tolerancia de salida", 12, y, nudSalidaTol, 90, 24, 190) : y += 34
        chkValidaComida.Location = New Point(12, y) : horario.Controls.Add(chkValidaComida) : y += 28
        UiHelpers.AgregarCampo(horario, "Minutos de comida", 12, y, nudComida, 90, 24, 190) : y += 34
        UiHelpers.AgregarCampo(horario, "Tolerancia de comida", 12, y, nudComidaTol, 90, 24, 190)

        Dim nomina As New GroupBox With {.Text = "Dias y calculo de la nomina", .Left = 450, .Top = 52, .Width = 420, .Height = 400}
        y = 28
        For Each campo In {("Dia de descanso", CType(cboDescanso, Control)), ("La semana inicia", cboInicioSemana),
                           ("Dias que cuenta", cboModoDias), ("Dias trabajados del periodo", nudDiasPeriodo),
                           ("% minimo de asistencia", nudPctMinimo), ("Redondeo", cboRedondeo), ("Decimales", nudDecimales),
                           ("Periodo por omision", cboPeriodo), ("Orden de importancia", nudOrden)}
            ' Combo boxes get a 180-wide box, numeric fields 90.
            UiHelpers.AgregarCampo(nomina, campo.Item1, 12, y, campo.Item2, If(TypeOf campo.Item2 Is ComboBox, 180, 90), 24, 190) : y += 34
        Next
        chkAbreDomingo.Location = New Point(12, y) : y += 26
        chkFestivoDoble.Location = New Point(12, y)
        nomina.Controls.AddRange({chkAbreDomingo, chkFestivoDoble})

        Dim btnGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar", .Left = 15, .Top = 464, .Width = 130, .Height = 34}
        lblEstado.SetBounds(160, 470, 710, 40)
        Controls.AddRange({horario, nomina, btnGuardar, lblEstado})

        cboDescanso.Items.AddRange(Dias)
        cboInicioSemana.Items.AddRange(Dias)
        cboModoDias.Items.AddRange({"DIAS_TRABAJADOS", "DIAS_PERIODO"})
        cboRedondeo.Items.AddRange({"TRUNCAR", "REDONDEAR"})
        AddHandler btnGuardar.Click, Sub() Guardar()
        ' Any sucursal change after construction reloads the whole form from the server.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() If Not cargando Then Cargar()

        ' A failure while filling the combos is shown but does not stop the form; Cargar then
        ' returns early if no sucursal ended up selected.
        Try
            modNominaUi.PoblarComboSucursales(cboSucursal, False)
            modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(), "id", "descripcion", "(Ninguno)")
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        cargando = False
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Turns a stored time text into today's date at that time, because the pickers need a full
    ''' Date and show only the hour; Nothing or unparsable text uses omision, so Nothing with
    ''' "07:30:00" gives today at 07:30.
    ''' </summary>
    Private Shared Function Hora(texto As String, omision As String) As Date
        Dim t As TimeSpan
        If Not TimeSpan.TryParse(If(texto, ""), t) Then t = TimeSpan.Parse(omision)
        Return Date.Today.Add(t)
    End Function

    ''' <summary>
    ''' Clamps into the control's range before assigning, since NumericUpDown.Value throws outside
    ''' Minimum..Maximum; for example, 300 into nudRetardo gives 240 and -5 gives 0.
    ''' </summary>
    Private Shared Sub Poner(nud As NumericUpDown, valor As Integer)
        nud.Value = Math.Max(nud.Minimum, Math.Min(nud.Maximum, valor))
    End Sub

    Private Sub Cargar()
        Dim sucursalId = modNominaUi.IdSeleccionado(cboSucursal)
        ' With no sucursal selected (id 0 or less) there is nothing to load, and the form keeps
        ' its current values.
        If sucursalId <= 0 Then Return
        ' A service error is shown in red, and fields keep whatever was assigned before the
        ' failing step.
        Try
            ' A sucursal with no saved configuration comes back as Nothing and is replaced by a
            ' new DTO carrying only the id, so the form shows that DTO's default values.
            Dim c = If(ClienteApi.NominaConfigSucursal(sucursalId), New ConfigNominaSucursalDTO With {.SucursalId = sucursalId})
            dtpEntrada.Value = Hora(c.HoraEntrada, "07:30:00")
            dtpSalida.Value = Hora(c.HoraSalida, "17:00:00")
            Poner(nudRetardo, c.TiempoRetardo) : Poner(nudRetardo2, c.Retardo2)
            Poner(nudApertura, c.AperturaToleranciaMin) : Poner(nudEntradaValida, c.EntradaValidaMin)
            chkValidaSalida.Checked = c.ValidaSalida : Poner(nudSalidaTol, c.SalidaToleranciaMin)
            chkValidaComida.Checked = c.ValidaComida : Poner(nudComida, c.ComidaMinutos) : Poner(nudComidaTol, c.ComidaToleranciaMin)
            ' Out-of-range day numbers are clamped: 9 becomes 6 (Sabado) and -1 becomes 0
            ' (Domingo).
            cboDescanso.SelectedIndex = Math.Max(0, Math.Min(6, c.DiaDescanso))
            cboInicioSemana.SelectedIndex = Math.Max(0, Math.Min(6, c.DiaInicioSemana))
            ' Unknown or missing modes fall back to DIAS_TRABAJADOS; the rounding mode below
            ' likewise falls back to TRUNCAR.
            cboModoDias.SelectedItem = If(cboModoDias.Items.Contains(c.ModoDiasNomina), c.ModoDiasNomina, "DIAS_TRABAJADOS")
            Poner(nudDiasPeriodo, c.DiasTrabajadosPeriodo) : Poner(nudPctMinimo, c.DiasMinimosAsistidosPct)
            cboRedondeo.SelectedItem = If(cboRedondeo.Items.Contains(c.ModoRedondeoNomina), c.ModoRedondeoNomina, "TRUNCAR")
            Poner(nudDecimales, c.DecimalesNomina)
            ' Reset to the first entry before matching the saved period, so the previous
            ' sucursal's choice is not carried over; a Nothing PeriodoDefaultId is looked up as 0.
            cboPeriodo.SelectedIndex = 0
            modNominaUi.SeleccionarId(cboPeriodo, c.PeriodoDefaultId.GetValueOrDefault())
            Poner(nudOrden, c.OrdenImportancia.GetValueOrDefault())
            chkAbreDomingo.Checked = c.AbreDomingo
            chkFestivoDoble.Checked = c.FestivoPagoDoble
            ' Clears any earlier error once a load succeeds.
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Guardar()
        Dim sucursalId = modNominaUi.IdSeleccionado(cboSucursal)
        If sucursalId <= 0 Then
            Avisar("Elige la sucursal.", True)
            Return
        End If
        ' Compares times only, so shifts that cross midnight are refused: entrada 22:00 with
        ' salida 06:00 is rejected, and so are equal times.
        If dtpSalida.Value.TimeOfDay <= dtpEntrada.Value.TimeOfDay Then
            Avisar("La hora de salida debe ser posterior a la de entrada.", True)
            Return
        End If
        ' A value of 0 or less is saved as Nothing for PeriodoDefaultId.
        Dim periodo = modNominaUi.IdSeleccionado(cboPeriodo)
        Try
            ' The whole configuration is sent at once; hours are written with seconds forced to 00
            ' (07:45 becomes "07:45:00"), and the day fields take the combo index from Dias.
            ClienteApi.NominaGuardarConfigSucursal(New ConfigNominaSucursalDTO With {
                .SucursalId = sucursalId, .HoraEntrada = dtpEntrada.Value.ToString("HH:mm:00"), .HoraSalida = dtpSalida.Value.ToString("HH:mm:00"),
                .TiempoRetardo = CInt(nudRetardo.Value), .Retardo2 = CInt(nudRetardo2.Value), .AperturaToleranciaMin = CInt(nudApertura.Value),
                .EntradaValidaMin = CInt(nudEntradaValida.Value), .ValidaSalida = chkValidaSalida.Checked, .SalidaToleranciaMin = CInt(nudSalidaTol.Value),
                .ValidaComida = chkValidaComida.Checked, .ComidaMinutos = CInt(nudComida.Value), .ComidaToleranciaMin = CInt(nudComidaTol.Value),
                .DiaDescanso = cboDescanso.SelectedIndex, .DiaInicioSemana = cboInicioSemana.SelectedIndex, .ModoDiasNomina = cboModoDias.Text,
                .DiasTrabajadosPeriodo = CInt(nudDiasPeriodo.Value), .DiasMinimosAsistidosPct = CInt(nudPctMinimo.Value),
                .ModoRedondeoNomina = cboRedondeo.Text, .DecimalesNomina = CInt(nudDecimales.Value),
                .PeriodoDefaultId = If(periodo > 0, periodo, CType(Nothing, Integer?)),
                .OrdenImportancia = If(nudOrden.Value > 0, CInt(nudOrden.Value), CType(Nothing, Integer?)),
                .AbreDomingo = chkAbreDomingo.Checked, .FestivoPagoDoble = chkFestivoDoble.Checked})
            ' Success is shown in green with the sucursal's name; errors below are shown in red.
            Avisar("Configuracion de " & cboSucursal.Text & " guardada.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub
End Class
