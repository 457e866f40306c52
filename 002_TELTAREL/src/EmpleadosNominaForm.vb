''' <summary>
''' Catalogo de empleados de nomina: la lista por sucursal y texto (/api/nomina/empleados), la ficha
''' del elegido (/api/nomina/empleados/{id}) y Guardar, que da de alta o cambia al empleado con todo
''' lo que la ficha traia (lo que esta pantalla no muestra viaja tal cual). El sueldo se ve y se
''' cambia solo con el permiso nomVerSueldos. Baja: el servidor da de baja a quien tiene historia y
''' borra a quien no. En modo seleccion, doble clic o Aceptar devuelve EmpleadoElegidoId.
''' </summary>
Public Class EmpleadosNominaForm
    Inherits Form

    ''' <summary>
    ''' Fixed at construction. It decides whether the fourth button is Aceptar or Conceptos fijos,
    ''' and whether a double click on the grid returns the row's id.
    ''' </summary>
    Private ReadOnly modoSeleccion As Boolean
    ''' <summary>
    ''' Read once from the session. When it is false, nudSueldo is never placed on the ficha and
    ''' Guardar does not touch Sueldo, so the salary the ficha loaded goes back to the server
    ''' unchanged.
    ''' </summary>
    Private ReadOnly verSueldos As Boolean
    Private ReadOnly cboFiltroSucursal As New ComboBox With {.Name = "cboFiltroSucursal"}
    Private ReadOnly txtBuscar As New TextBox With {.Name = "txtBuscar"}
    Private ReadOnly chkInactivos As New CheckBox With {.Text = "Ver bajas", .AutoSize = True}
    Private ReadOnly grid As New DataGridView With {.Name = "gridEmpleados"}
    Private ReadOnly txtNumero As New TextBox With {.Name = "txtNumero"}
    Private ReadOnly txtNombre As New TextBox With {.Name = "txtNombre"}
    Private ReadOnly txtApellido As New TextBox With {.Name = "txtApellido"}
    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly cboPuesto As New ComboBox With {.Name = "cboPuesto"}
    Private ReadOnly cboPeriodo As New ComboBox With {.Name = "cboPeriodo"}
    Private ReadOnly cboTipoPago As New ComboBox With {.Name = "cboTipoPago", .DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Mostrar clamps the incoming salary to the range 0 to 10,000,000, because assigning a Value
    ''' outside Minimum..Maximum throws ArgumentOutOfRangeException.
    ''' </summary>
    Private ReadOnly nudSueldo As New NumericUpDown With {.Name = "nudSueldo", .Maximum = 10000000, .DecimalPlaces = 2, .ThousandsSeparator = True}
    ''' <summary>
    ''' Entrada and Salida show only hours and minutes. Their date part is always today, and only
    ''' TimeOfDay is compared in Guardar and formatted for the server.
    ''' </summary>
    Private ReadOnly dtpEntrada As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True}
    Private ReadOnly dtpSalida As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True}
    ''' <summary>
    ''' The item index, 0 = Domingo through 6 = Sabado, is exactly the number kept in DiaDescanso.
    ''' </summary>
    Private ReadOnly cboDescanso As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpIngreso As New DateTimePicker With {.Name = "dtpIngreso", .Format = DateTimePickerFormat.Short}
    Private ReadOnly txtCurp As New TextBox With {.Name = "txtCurp", .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtRfc As New TextBox With {.Name = "txtRfc", .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtNss As New TextBox With {.Name = "txtNss"}
    Private ReadOnly txtTelefono As New TextBox With {.Name = "txtTelefono"}
    Private ReadOnly cboTipoChecada As New ComboBox With {.Name = "cboTipoChecada"}
    Private ReadOnly chkCheca As New CheckBox With {.Name = "chkCheca", .Text = "Checa", .Checked = True, .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox With {.Name = "chkActivo", .Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}

    ''' <summary>
    ''' The DTO being edited. Limpiar replaces it with a new one with Id 0, and a grid selection
    ''' replaces it with the server's copy. Guardar writes the form fields over it, so properties
    ''' this screen doesn't edit keep the values the ficha brought.
    ''' </summary>
    Private actual As EmpleadoNominaDTO
    ''' <summary>
    ''' Starts True so that events fired while the constructor fills the combos don't run Cargar or
    ''' MostrarSeleccionado. Cargar raises it again while rebinding so the grid's SelectionChanged
    ''' does not fetch a detail.
    ''' </summary>
    Private cargando As Boolean = True

    ''' <summary>
    ''' Set only by Elegir, together with DialogResult.OK, for the caller to read after the dialog
    ''' closes.
    ''' </summary>
    Public Property EmpleadoElegidoId As Integer

    Public Sub New(modoSeleccion As Boolean)
        Me.modoSeleccion = modoSeleccion
        verSueldos = Sesion.TienePermiso("nomVerSueldos")
        Text = If(modoSeleccion, "Elegir empleado", "Empleados")
        Width = 1250
        Height = 700
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Sucursal", 12, 16, cboFiltroSucursal, 200)
        UiHelpers.AgregarCampo(Me, "Buscar", 330, 16, txtBuscar, 180)
        chkInactivos.Location = New Point(630, 16)
        modNominaUi.PrepararGrid(grid)
        grid.SetBounds(12, 50, 720, 600)
        Controls.AddRange({chkInactivos, grid})

        Dim ficha As New GroupBox With {.Text = "Ficha del empleado", .Left = 745, .Top = 8, .Width = 480, .Height = 560,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Vertical cursor for the ficha: each added field moves it down 30 px, so a skipped salary
        ' row leaves no gap. With all 17 fields it ends at 26 + 17*30 = 536, and at 506 without
        ' the salary.
        Dim y = 26
        For Each campo In {("Numero", CType(txtNumero, Control), 100), ("Nombre(s)", txtNombre, 300), ("Apellidos", txtApellido, 300),
                           ("Sucursal", cboSucursal, 250), ("Puesto", cboPuesto, 250), ("Periodo", cboPeriodo, 250),
                           ("Tipo de pago", cboTipoPago, 150), ("Checada", cboTipoChecada, 200), ("Sueldo", nudSueldo, 130), ("Entrada", dtpEntrada, 80),
                           ("Salida", dtpSalida, 80), ("Descansa", cboDescanso, 150), ("Ingreso", dtpIngreso, 120),
                           ("CURP", txtCurp, 250), ("RFC", txtRfc, 180), ("NSS", txtNss, 150), ("Telefono", txtTelefono, 150)}
            If campo.Item2 Is nudSueldo AndAlso Not verSueldos Then Continue For
            UiHelpers.AgregarCampo(ficha, campo.Item1, 12, y, campo.Item2, campo.Item3) : y += 30
        Next
        chkCheca.Location = New Point(112, y)
        chkActivo.Location = New Point(280, y)
        ficha.Controls.AddRange({chkCheca, chkActivo})
        ' With all fields y = 536, so the height is 572 and ficha.Bottom = 8 + 572 = 580. The
        ' buttons and lblEstado are positioned from ficha.Bottom, so they follow the shorter ficha
        ' when the salary is hidden.
        ficha.Height = y + 36

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Name = "bNuevo"}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar"}
        Dim btnBaja As New Button With {.Text = "Dar de baja", .Name = "bBaja"}
        Dim btnConceptos As New Button With {.Text = "Conceptos fijos", .Name = "bConceptos"}
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Name = "bAceptar", .Visible = modoSeleccion}
        Dim x = 745
        ' The four visible buttons sit 118 px apart starting at x = 745. The fourth slot is
        ' Aceptar in selection mode and Conceptos fijos otherwise; the unused button is still
        ' added, but hidden.
        For Each b In {btnNuevo, btnGuardar, btnBaja, If(modoSeleccion, btnAceptar, btnConceptos)}
            b.SetBounds(x, ficha.Bottom + 8, 110, 32)
            b.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            x += 118
        Next
        lblEstado.SetBounds(745, ficha.Bottom + 46, 480, 44)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.AddRange({ficha, btnNuevo, btnGuardar, btnBaja, btnAceptar, btnConceptos, lblEstado})
        btnConceptos.Visible = Not modoSeleccion

        ' A fixed list of payment types. Mostrar appends any other value the server sends so that
        ' the DropDownList can still select it.
        cboTipoPago.Items.AddRange({"SEMANAL", "CATORCENAL", "QUINCENAL", "MENSUAL", "DIARIO"})
        cboDescanso.Items.AddRange({"Domingo", "Lunes", "Martes", "Miercoles", "Jueves", "Viernes", "Sabado"})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnBaja.Click, Sub() DarDeBaja()
        AddHandler btnAceptar.Click, Sub() Elegir()
        AddHandler btnConceptos.Click, Sub() AbrirConceptos()
        ' The double click only returns a row in selection mode; otherwise the grid just shows the
        ' ficha through SelectionChanged.
        AddHandler grid.DoubleClick, Sub() If modoSeleccion Then Elegir()
        AddHandler grid.SelectionChanged, Sub() If Not cargando Then MostrarSeleccionado()
        AddHandler txtBuscar.TextChanged, Sub() If Not cargando Then Cargar()
        AddHandler chkInactivos.CheckedChanged, Sub() Cargar()
        AddHandler cboFiltroSucursal.SelectedIndexChanged, Sub() If Not cargando Then Cargar()
        ' Keeps ids and the raw name and salary parts out of the column chooser. Cargar repeats
        ' this after every bind for whatever columns the server returns.
        SelectorColumnasGrid.NuncaOfrecer(grid, {"id", "nombre", "apellido", "sueldo", "sucursal_id", "puesto_id", "periodo_id", "jefe_id", "tipo_empleado_checada_id"})

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("numero_empleado", "Num.", 60),
            SelectorColumnasGrid.ColumnaVisible("empleado", "Empleado", 220),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 130),
            SelectorColumnasGrid.ColumnaVisible("puesto", "Puesto", 120),
            SelectorColumnasGrid.ColumnaVisible("periodo", "Periodo", 90),
            SelectorColumnasGrid.ColumnaVisible("activo", "Activo", 50),
            SelectorColumnasGrid.ColumnaOpcional("tipo_pago", "Pago", 80),
            SelectorColumnasGrid.ColumnaOpcional("rfc", "RFC", 110),
            SelectorColumnasGrid.ColumnaOpcional("fecha_ingreso", "Ingreso", 90))
        ' A failure loading any lookup is shown in lblEstado and the form still opens; the combos
        ' loaded before the failure keep their items.
        Try
            modNominaUi.PoblarComboSucursales(cboFiltroSucursal, True)
            modNominaUi.PoblarComboSucursales(cboSucursal, False)
            modNominaUi.PoblarComboDe(cboPuesto, ClienteApi.NominaPuestos(), "id", "descripcion", "(Sin puesto)")
            modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(), "id", "descripcion", "(Sin periodo)")
            modNominaUi.PoblarComboDe(cboTipoChecada, ClienteApi.ChecadoresTiposEmpleado(), "id", "nombre", "(Sin tipo)")
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        ' Cleared before Limpiar and Cargar so the constructor's own calls run normally; Cargar
        ' sets it again around the rebinding.
        cargando = False
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub Cargar()
        Try
            cargando = True
            grid.DataSource = ClienteApi.NominaEmpleados(modNominaUi.IdSeleccionado(cboFiltroSucursal), txtBuscar.Text.Trim(), chkInactivos.Checked)
            ' After each bind, every column ending in _id, plus id, nombre, apellido and sueldo,
            ' is withheld from the chooser. A new id column from the server therefore stays
            ' unoffered without being listed, and sueldo is withheld whatever verSueldos says.
            SelectorColumnasGrid.NuncaOfrecer(grid, grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.Name).
                Where(Function(c) c.EndsWith("_id") OrElse c = "id" OrElse c = "nombre" OrElse c = "apellido" OrElse c = "sueldo").ToList())
            ' With no row selected, IdDeFila returns 0 until the user clicks. The ficha keeps
            ' showing whatever it showed, because cargando blocks MostrarSeleccionado during the
            ' rebinding.
            grid.ClearSelection()
        Catch ex As Exception
            Avisar(ex.Message, True)
        Finally
            ' Reset in Finally so that a failed request doesn't leave every filter and selection
            ' event ignored.
            cargando = False
        End Try
    End Sub

    Private Sub Limpiar()
        actual = New EmpleadoNominaDTO
        Mostrar(actual)
        ' Runs after Mostrar because Mostrar only moves the sucursal when SucursalId has a value,
        ' and a new DTO carries none.
        modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
        lblEstado.Text = ""
        txtNumero.Focus()
    End Sub

    Private Sub Mostrar(e As EmpleadoNominaDTO)
        txtNumero.Text = e.NumeroEmpleado
        txtNombre.Text = e.Nombre
        txtApellido.Text = e.Apellido
        If e.SucursalId.HasValue Then modNominaUi.SeleccionarId(cboSucursal, e.SucursalId.Value)
        ' Puesto is reset to its first item before the id lookup so an employee without puesto,
        ' whose id becomes 0 through GetValueOrDefault, does not visibly inherit the previous
        ' one's. Periodo below works the same way.
        cboPuesto.SelectedIndex = If(cboPuesto.Items.Count > 0, 0, -1)
        modNominaUi.SeleccionarId(cboPuesto, e.PuestoId.GetValueOrDefault())
        cboPeriodo.SelectedIndex = If(cboPeriodo.Items.Count > 0, 0, -1)
        modNominaUi.SeleccionarId(cboPeriodo, e.PeriodoId.GetValueOrDefault())
        ' A null TipoPago defaults to SEMANAL, and the value is uppercased: "quincenal" becomes
        ' "QUINCENAL" and matches an existing item, while an unknown value such as "ANUAL" is
        ' appended first so that SelectedItem accepts it.
        Dim tipo = If(e.TipoPago, "SEMANAL").ToUpperInvariant()
        If Not cboTipoPago.Items.Contains(tipo) Then cboTipoPago.Items.Add(tipo)
        cboTipoPago.SelectedItem = tipo
        ' Example: -5 shows as 0, and 12,000,000 shows as 10,000,000.
        nudSueldo.Value = Math.Max(0D, Math.Min(nudSueldo.Maximum, e.Sueldo))
        Dim t As TimeSpan
        ' The stored text, for example "08:15:00", is parsed as a TimeSpan. A null or unparsable
        ' value falls back to 07:30 for entrada and 17:00 for salida.
        dtpEntrada.Value = Date.Today.Add(If(TimeSpan.TryParse(If(e.HoraEntrada, ""), t), t, New TimeSpan(7, 30, 0)))
        dtpSalida.Value = Date.Today.Add(If(TimeSpan.TryParse(If(e.HoraSalida, ""), t), t, New TimeSpan(17, 0, 0)))
        ' Keeps the index inside the seven days: 9 shows Sabado (6) and -1 shows Domingo (0).
        cboDescanso.SelectedIndex = Math.Max(0, Math.Min(6, e.DiaDescanso))
        dtpIngreso.Value = If(e.FechaIngreso, Date.Today)
        txtCurp.Text = e.Curp : txtRfc.Text = e.Rfc : txtNss.Text = e.Nss : txtTelefono.Text = e.Telefono
        chkCheca.Checked = e.Checa
        ' The combo is reset to its first item before the lookup. A new employee (Id 0) then gets
        ' tipo 2, and an existing one gets its stored tipo, or 0 when it has none.
        If cboTipoChecada.Items.Count > 0 Then cboTipoChecada.SelectedIndex = 0
        ' Un empleado nuevo checa en el reloj (tipo 2): solo asi la prenomina le cuenta faltas y retardos.
        modNominaUi.SeleccionarId(cboTipoChecada, If(e.Id = 0, 2, e.TipoEmpleadoChecadaId.GetValueOrDefault()))
        chkActivo.Checked = e.Activo
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is current or selected, which is the state Cargar leaves after
    ''' ClearSelection, so a reloaded grid never counts as a choice.
    ''' </summary>
    Private Function IdDeFila() As Integer
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return 0
        Return Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
    End Function

    Private Sub MostrarSeleccionado()
        Dim id = IdDeFila()
        If id = 0 Then Return
        Try
            ' The ficha is fetched by id because the grid rows lack most of the employee's fields.
            Dim e = ClienteApi.NominaEmpleado(id)
            ' A null reply leaves both actual and the ficha as they were.
            If e Is Nothing Then Return
            actual = e
            Mostrar(e)
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Guardar()
        ' Checks run in order, and the first failure shows its message and returns before anything
        ' is written to the DTO or sent.
        If txtNombre.Text.Trim() = "" Then
            Avisar("Escribe el nombre del empleado.", True)
            txtNombre.Focus()
            Return
        End If
        If chkCheca.Checked AndAlso txtNumero.Text.Trim() = "" Then
            Avisar("Un empleado que checa necesita su numero (el mismo que tiene en el checador).", True)
            txtNumero.Focus()
            Return
        End If
        If modNominaUi.IdSeleccionado(cboSucursal) <= 0 Then
            Avisar("Elige la sucursal del empleado.", True)
            Return
        End If
        ' Salida must be strictly later on the same day: 08:00 to 08:00 is rejected, and so is a
        ' night shift such as 22:00 to 06:00.
        If dtpSalida.Value.TimeOfDay <= dtpEntrada.Value.TimeOfDay Then
            Avisar("La hora de salida debe ser posterior a la de entrada.", True)
            Return
        End If
        Dim e = actual
        e.NumeroEmpleado = txtNumero.Text.Trim() : e.Nombre = txtNombre.Text.Trim() : e.Apellido = txtApellido.Text.Trim()
        e.SucursalId = modNominaUi.IdSeleccionado(cboSucursal)
        Dim puesto = modNominaUi.IdSeleccionado(cboPuesto)
        ' A puesto id of 0 or less is sent as Nothing. The puesto name is then kept from the
        ' loaded DTO, or "" when it had none.
        e.PuestoId = If(puesto > 0, puesto, CType(Nothing, Integer?))
        e.Puesto = If(puesto > 0, cboPuesto.Text, If(e.Puesto, ""))
        Dim periodo = modNominaUi.IdSeleccionado(cboPeriodo)
        e.PeriodoId = If(periodo > 0, periodo, CType(Nothing, Integer?))
        e.TipoPago = cboTipoPago.Text
        ' Without the permission, Sueldo keeps the value MostrarSeleccionado loaded, or the
        ' default of a new DTO.
        If verSueldos Then e.Sueldo = nudSueldo.Value
        ' Formatted with zero seconds, for example 07:30 becomes "07:30:00", a form that Mostrar's
        ' TimeSpan.TryParse reads back.
        e.HoraEntrada = dtpEntrada.Value.ToString("HH:mm:00")
        e.HoraSalida = dtpSalida.Value.ToString("HH:mm:00")
        e.DiaDescanso = cboDescanso.SelectedIndex
        e.FechaIngreso = dtpIngreso.Value.Date
        e.Curp = txtCurp.Text.Trim() : e.Rfc = txtRfc.Text.Trim() : e.Nss = txtNss.Text.Trim() : e.Telefono = txtTelefono.Text.Trim()
        e.Checa = chkCheca.Checked
        Dim tipoChecada = modNominaUi.IdSeleccionado(cboTipoChecada)
        e.TipoEmpleadoChecadaId = If(tipoChecada > 0, tipoChecada, CType(Nothing, Integer?))
        e.Activo = chkActivo.Checked
        e.Foto = Nothing
        Try
            ' The server's id is stored on the DTO, so the next Guardar of this ficha sends that
            ' id instead of 0.
            e.Id = ClienteApi.NominaGuardarEmpleado(e)
            actual = e
            ' Cargar rebinds and clears the grid selection, but the ficha keeps the saved employee
            ' because cargando blocks MostrarSeleccionado meanwhile.
            Cargar()
            Avisar("Empleado " & e.Nombre & " " & e.Apellido & " guardado.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub DarDeBaja()
        ' Id 0 is the unsaved ficha Limpiar creates, so there is nothing to take down yet.
        If actual Is Nothing OrElse actual.Id <= 0 Then
            Avisar("Elige al empleado.", True)
            Return
        End If
        If Not modNominaUi.ConfirmarAccion(Me, Text, "¿Dar de baja a " & actual.Nombre & " " & actual.Apellido & "?") Then Return
        Try
            ' The reply "ELIMINADO" means the server deleted the row; any other reply is reported
            ' as a baja.
            Dim resultado = ClienteApi.NominaEliminarEmpleado(actual.Id)
            Limpiar()
            Cargar()
            Avisar(If(resultado = "ELIMINADO", "Empleado eliminado (no tenia historia).", "Empleado dado de baja."), False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>Los bonos y deducciones fijos del empleado elegido (ConceptosDeEmpleadoForm).</summary>
    Private Sub AbrirConceptos()
        If actual Is Nothing OrElse actual.Id <= 0 Then
            Avisar("Elige al empleado (o guardalo) antes de asignarle conceptos.", True)
            Return
        End If
        ' The Using block disposes the conceptos dialog once it closes.
        Using f As New ConceptosDeEmpleadoForm(actual.Id, actual.Nombre & " " & actual.Apellido)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Elegir()
        ' Takes the id from the grid row rather than from actual, so picking works even before the
        ' ficha finishes loading.
        Dim id = IdDeFila()
        If id = 0 Then
            Avisar("Elige al empleado.", True)
            Return
        End If
        EmpleadoElegidoId = id
        ' Setting DialogResult on a modal form already closes it; Close also covers a form shown
        ' without ShowDialog.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
