''' <summary>
''' Conceptos de nomina y sus reglas, en dos pestañas. Conceptos: los bonos y deducciones que la
''' prenomina calcula (monto o porcentaje del sueldo, por factor o dias, capturados en la prenomina
''' o fijos), con la regla que puede impedir pagarlos (/api/nomina/conceptos). Reglas: cada regla
''' con sus condiciones sobre las variables de la prenomina (faltas, retardos...) y sus acciones
''' (/api/nomina/reglas).
''' </summary>
Public Class ConceptosNominaForm
    Inherits Form

    ''' <summary>
    ''' Shared by both tabs: Avisar, MostrarConcepto and MostrarRegla write here, and the Mostrar
    ''' methods blank it when a row is picked so an old message doesn't stay next to new data.
    ''' </summary>
    Private ReadOnly pestanas As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado", .Dock = DockStyle.Bottom, .Height = 34}

    ' Conceptos
    Private ReadOnly gridConceptos As New DataGridView With {.Name = "gridConceptos"}
    Private ReadOnly txtNombre As New TextBox With {.Name = "txtNombre"}
    Private ReadOnly cboTipo As New ComboBox With {.Name = "cboTipo"}
    Private ReadOnly cboTipoValor As New ComboBox With {.Name = "cboTipoValor", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAplicacion As New ComboBox With {.Name = "cboAplicacion"}
    Private ReadOnly cboCalculo As New ComboBox With {.Name = "cboCalculo"}
    Private ReadOnly nudValor As New NumericUpDown With {.Name = "nudValor", .Maximum = 10000000, .DecimalPlaces = 2}
    Private ReadOnly nudFactor As New NumericUpDown With {.Maximum = 100000, .DecimalPlaces = 4}
    Private ReadOnly cboRegla As New ComboBox With {.Name = "cboRegla"}
    Private ReadOnly cboPeriodo As New ComboBox
    Private ReadOnly chkEditable As New CheckBox With {.Text = "Se captura en la prenomina", .Checked = True, .AutoSize = True}
    Private ReadOnly chkRemovible As New CheckBox With {.Text = "Se puede quitar", .Checked = True, .AutoSize = True}
    Private ReadOnly chkAprobacion As New CheckBox With {.Text = "Requiere aprobacion", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Id of the concept being edited, where 0 means a new one. GuardarConcepto sends it and then
    ''' stores the id the API returns, so pressing Guardar again sends that id instead of 0.
    ''' EliminarConcepto refuses to run while it is 0.
    ''' </summary>
    Private conceptoId As Integer

    ' Reglas
    Private ReadOnly gridReglas As New DataGridView With {.Name = "gridReglas"}
    Private ReadOnly txtReglaNombre As New TextBox With {.Name = "txtReglaNombre"}
    Private ReadOnly txtReglaDescripcion As New TextBox
    Private ReadOnly chkReglaActiva As New CheckBox With {.Text = "Activa", .Checked = True, .AutoSize = True}
    Private ReadOnly gridCondiciones As New DataGridView With {.Name = "gridCondiciones"}
    Private ReadOnly gridAcciones As New DataGridView With {.Name = "gridAcciones"}
    ''' <summary>
    ''' Id of the rule being edited, where 0 means a new one. It is set by MostrarRegla and
    ''' GuardarRegla and reset by LimpiarRegla.
    ''' </summary>
    Private reglaId As Integer

    Public Sub New()
        Text = "Conceptos de nomina"
        Width = 1150
        Height = 680
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(pestanas)
        Controls.Add(lblEstado)
        ' ConstruirConceptos fills cboPeriodo, but cboRegla stays empty until CargarReglas runs.
        ConstruirConceptos(UiHelpers.NuevaPestana(pestanas, "Conceptos"))
        ConstruirReglas(UiHelpers.NuevaPestana(pestanas, "Reglas"))
        ' Rules load before concepts because Mostrar selects a rule in cboRegla. Both
        ' LimpiarConcepto and any SelectionChanged raised while gridConceptos is bound need that
        ' combo to already hold the rules.
        CargarReglas()
        CargarConceptos()
        LimpiarConcepto()
        LimpiarRegla()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' esError = True paints the message red and False paints it green. Conciliacion's Avisar takes
    ''' the opposite flag.
    ''' </summary>
    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is selected, not only when there is no current row. After
    ''' ClearSelection, the SelectionChanged handlers therefore return early instead of loading
    ''' whatever row is still current. It also returns Nothing when the row isn't bound to a
    ''' DataRowView.
    ''' </summary>
    Private Shared Function Fila(grid As DataGridView) As DataRow
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grid.CurrentRow.DataBoundItem, DataRowView)?.Row
    End Function

#Region "Conceptos"

    Private Sub ConstruirConceptos(tab As TabPage)
        modNominaUi.PrepararGrid(gridConceptos)
        gridConceptos.SetBounds(10, 10, 620, 560)
        tab.Controls.Add(gridConceptos)
        Dim datos As New GroupBox With {.Text = "Concepto", .Left = 640, .Top = 4, .Width = 460, .Height = 470}
        Dim y = 26
        ' Each tuple is label text, control and control width. The loop stacks them 32 pixels
        ' apart, starting at y = 26.
        For Each campo In {("Nombre", CType(txtNombre, Control), 300), ("Tipo", cboTipo, 160), ("Valor en", cboTipoValor, 160),
                           ("Valor", nudValor, 120), ("Calculo", cboCalculo, 200), ("Factor", nudFactor, 120),
                           ("Aplicacion", cboAplicacion, 200), ("Regla", cboRegla, 250), ("Solo del periodo", cboPeriodo, 200)}
            UiHelpers.AgregarCampo(datos, campo.Item1, 12, y, campo.Item2, campo.Item3, 24, 110) : y += 32
        Next
        ' The check boxes continue below the last field, using the y where the loop left off. They
        ' are indented to 127, so they line up with the field controls rather than the labels.
        For Each c In {chkEditable, chkRemovible, chkAprobacion, chkActivo}
            c.Location = New Point(127, y) : y += 26
            datos.Controls.Add(c)
        Next
        tab.Controls.Add(datos)
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Name = "bNuevoConcepto", .Left = 640, .Top = 484, .Width = 110, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar", .Left = 758, .Top = 484, .Width = 110, .Height = 32}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Name = "bEliminarConcepto", .Left = 876, .Top = 484, .Width = 110, .Height = 32}
        tab.Controls.AddRange({btnNuevo, btnGuardar, btnEliminar})
        cboTipo.Items.AddRange({"BONO", "DEDUCCION"})
        cboTipoValor.Items.AddRange({"MONTO", "PORCENTAJE"})
        cboCalculo.Items.AddRange({"MONTO_FIJO", "FACTOR", "DIAS"})
        cboAplicacion.Items.AddRange({"CAPTURA_NOMINA", "FIJO", "PRESTAMO"})
        AddHandler btnNuevo.Click, Sub() LimpiarConcepto()
        AddHandler btnGuardar.Click, Sub() GuardarConcepto()
        AddHandler btnEliminar.Click, Sub() EliminarConcepto()
        AddHandler gridConceptos.SelectionChanged, Sub() MostrarConcepto()
        Try
            ' Loaded here, once, because only this tab uses the periods. If the call fails, the
            ' form still opens and shows the error.
            modNominaUi.PoblarComboDe(cboPeriodo, ClienteApi.NominaPeriodos(), "id", "descripcion", "(Todos)")
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub CargarConceptos()
        Try
            gridConceptos.DataSource = ClienteApi.NominaConceptos(True)
            ' Hides the id, foreign-key and flag columns from the column selector. The values stay
            ' in the bound rows, where MostrarConcepto reads them.
            SelectorColumnasGrid.NuncaOfrecer(gridConceptos, {"id", "regla_id", "periodo_id", "regla_codigo", "factor", "periodicidad", "editable_prenomina", "removible", "requiere_aprobacion", "tipo_valor"})
            ' Binding can select the first row. Clearing the selection leaves the editor on its
            ' cleared state until the user picks a row.
            gridConceptos.ClearSelection()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub LimpiarConcepto()
        conceptoId = 0
        ' A fresh ConceptoNominaDTO holds the default values, so the form shows a blank concept
        ' with the check boxes as that DTO sets them.
        Mostrar(New ConceptoNominaDTO)
    End Sub

    Private Sub Mostrar(c As ConceptoNominaDTO)
        txtNombre.Text = c.Nombre
        cboTipo.Text = c.Tipo
        ' cboTipoValor is a DropDownList, so an unknown or empty TipoValor (as on a new concept)
        ' falls back to MONTO instead of leaving no selection.
        cboTipoValor.SelectedItem = If(cboTipoValor.Items.Contains(c.TipoValor), c.TipoValor, "MONTO")
        cboCalculo.Text = c.TipoCalculo
        cboAplicacion.Text = c.TipoAplicacion
        ' Clamped because NumericUpDown throws when Value is outside Minimum..Maximum. For
        ' example, 12,000,000 shows as 10,000,000 and -5 shows as 0.
        nudValor.Value = Math.Max(0D, Math.Min(nudValor.Maximum, c.Valor))
        nudFactor.Value = Math.Max(0D, Math.Min(nudFactor.Maximum, c.Factor))
        ' Resets to the first entry before selecting. If SeleccionarId leaves the selection
        ' unchanged when no item has the id (for example, ReglaId Nothing becomes 0), the previous
        ' concept's rule won't stay shown.
        If cboRegla.Items.Count > 0 Then cboRegla.SelectedIndex = 0
        modNominaUi.SeleccionarId(cboRegla, c.ReglaId.GetValueOrDefault())
        If cboPeriodo.Items.Count > 0 Then cboPeriodo.SelectedIndex = 0
        modNominaUi.SeleccionarId(cboPeriodo, c.PeriodoId.GetValueOrDefault())
        chkEditable.Checked = c.EditablePrenomina
        chkRemovible.Checked = c.Removible
        chkAprobacion.Checked = c.RequiereAprobacion
        chkActivo.Checked = c.Activo
    End Sub

    Private Sub MostrarConcepto()
        Dim r = Fila(gridConceptos)
        If r Is Nothing Then Return
        conceptoId = Convert.ToInt32(r("id"))
        ' Helpers for nullable columns. n turns DBNull into Nothing, b turns DBNull into False and
        ' d turns DBNull into 0. A concept without a rule therefore gets ReglaId Nothing, and
        ' Mostrar then falls back to the first combo entry.
        Dim n = Function(col As String) If(IsDBNull(r(col)), CType(Nothing, Integer?), Convert.ToInt32(r(col)))
        Dim b = Function(col As String) Not IsDBNull(r(col)) AndAlso Convert.ToBoolean(r(col))
        Dim d = Function(col As String) If(IsDBNull(r(col)), 0D, Convert.ToDecimal(r(col)))
        Mostrar(New ConceptoNominaDTO With {.Id = conceptoId, .Nombre = Convert.ToString(r("nombre")), .Tipo = Convert.ToString(r("tipo")),
            .TipoValor = Convert.ToString(r("tipo_valor")), .TipoAplicacion = Convert.ToString(r("tipo_aplicacion")),
            .TipoCalculo = Convert.ToString(r("tipo_calculo")), .Valor = d("valor"), .Factor = d("factor"),
            .ReglaId = n("regla_id"), .PeriodoId = n("periodo_id"), .EditablePrenomina = b("editable_prenomina"),
            .Removible = b("removible"), .RequiereAprobacion = b("requiere_aprobacion"), .Activo = b("activo")})
        lblEstado.Text = ""
    End Sub

    Private Sub GuardarConcepto()
        ' Only the name and the tipo are mandatory. Calculo and aplicacion may be sent empty.
        If txtNombre.Text.Trim() = "" Then
            Avisar("Escribe el nombre del concepto.", True)
            txtNombre.Focus()
            Return
        End If
        If cboTipo.Text.Trim() = "" Then
            Avisar("Elige si el concepto es bono o deduccion.", True)
            Return
        End If
        ' Only percentages are capped: 150 with PORCENTAJE is rejected, but 150 with MONTO is
        ' accepted.
        If cboTipoValor.Text = "PORCENTAJE" AndAlso nudValor.Value > 100 Then
            Avisar("Un porcentaje no puede pasar de 100.", True)
            Return
        End If
        ' A result of 0 or less means no rule or period was chosen. It is sent as Nothing below.
        Dim regla = modNominaUi.IdSeleccionado(cboRegla)
        Dim periodo = modNominaUi.IdSeleccionado(cboPeriodo)
        Try
            conceptoId = ClienteApi.NominaGuardarConcepto(New ConceptoNominaDTO With {
                .Id = conceptoId, .Nombre = txtNombre.Text.Trim(), .Tipo = cboTipo.Text.Trim().ToUpperInvariant(),
                .TipoValor = cboTipoValor.Text, .TipoCalculo = cboCalculo.Text.Trim().ToUpperInvariant(),
                .TipoAplicacion = cboAplicacion.Text.Trim().ToUpperInvariant(), .Valor = nudValor.Value, .Factor = nudFactor.Value,
                .ReglaId = If(regla > 0, regla, CType(Nothing, Integer?)), .PeriodoId = If(periodo > 0, periodo, CType(Nothing, Integer?)),
                .EditablePrenomina = chkEditable.Checked, .Removible = chkRemovible.Checked,
                .RequiereAprobacion = chkAprobacion.Checked, .Activo = chkActivo.Checked})
            ' Reloading clears the grid selection, but conceptoId keeps the saved id, so the form
            ' stays on the same concept.
            CargarConceptos()
            Avisar("Concepto " & txtNombre.Text.Trim() & " guardado.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub EliminarConcepto()
        If conceptoId = 0 Then
            Avisar("Elige el concepto.", True)
            Return
        End If
        ' ConfirmarAccion must return True for anything to happen. The message tells the user the
        ' delete may only deactivate the concept.
        If Not modNominaUi.ConfirmarAccion(Me, Text, "¿Eliminar el concepto " & txtNombre.Text & "? Si ya se pago en alguna nomina solo se desactiva.") Then Return
        Try
            ClienteApi.NominaEliminarConcepto(conceptoId)
            ' Clears the editor before reloading so conceptoId no longer points at the deleted
            ' concept.
            LimpiarConcepto()
            CargarConceptos()
            Avisar("Concepto eliminado.", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Reglas"

    Private Sub ConstruirReglas(tab As TabPage)
        modNominaUi.PrepararGrid(gridReglas)
        gridReglas.SetBounds(10, 10, 360, 560)
        tab.Controls.Add(gridReglas)
        UiHelpers.AgregarCampo(tab, "Nombre", 385, 16, txtReglaNombre, 280)
        UiHelpers.AgregarCampo(tab, "Descripcion", 385, 50, txtReglaDescripcion, 480)
        chkReglaActiva.Location = New Point(990, 16)
        tab.Controls.Add(chkReglaActiva)
        tab.Controls.Add(New Label With {.Text = "Condiciones (si se cumplen todas)", .Left = 385, .Top = 84, .Width = 300})
        tab.Controls.Add(New Label With {.Text = "Acciones", .Left = 385, .Top = 300, .Width = 300})
        ' Both line grids let the user add rows and show row headers, so rows can be selected and
        ' deleted there.
        For Each g In {gridCondiciones, gridAcciones}
            g.AllowUserToAddRows = True
            g.RowHeadersVisible = True
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            tab.Controls.Add(g)
        Next
        gridCondiciones.SetBounds(385, 104, 720, 185)
        gridAcciones.SetBounds(385, 320, 720, 180)
        ' DataPropertyName ties each column to the DataTable column of the same name that
        ' TablaLineas builds. With AutoGenerateColumns off, only these columns appear.
        Dim campo As New DataGridViewComboBoxColumn With {.Name = "campo", .HeaderText = "Variable", .DataPropertyName = "campo", .FlatStyle = FlatStyle.Flat}
        Dim operador As New DataGridViewComboBoxColumn With {.Name = "operador", .HeaderText = "Operador", .DataPropertyName = "operador", .FlatStyle = FlatStyle.Flat}
        operador.Items.AddRange("=", "<>", ">", ">=", "<", "<=")
        Try
            ' Variable names offered in the Variable column come from the API. If the call fails,
            ' the error is shown and the fallback names below are still added.
            For Each v As DataRow In ClienteApi.NominaVariables().Rows
                campo.Items.Add(Convert.ToString(v("nombre")))
            Next
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        ' Adds these four names only when the API didn't already list them, so the combo never
        ' holds the same name twice.
        For Each nombre In {"faltas", "retardos", "dias_trabajados", "justificadas"}
            If Not campo.Items.Contains(nombre) Then campo.Items.Add(nombre)
        Next
        gridCondiciones.AutoGenerateColumns = False
        gridCondiciones.Columns.AddRange(campo, operador, New DataGridViewTextBoxColumn With {.Name = "valor", .HeaderText = "Valor", .DataPropertyName = "valor"})
        Dim accion As New DataGridViewComboBoxColumn With {.Name = "accion", .HeaderText = "Accion", .DataPropertyName = "accion", .FlatStyle = FlatStyle.Flat}
        accion.Items.Add("NO_PAGAR_CONCEPTO")
        gridAcciones.AutoGenerateColumns = False
        gridAcciones.Columns.AddRange(accion, New DataGridViewTextBoxColumn With {.Name = "valor", .HeaderText = "Valor", .DataPropertyName = "valor"})
        ' A combo cell whose value isn't among its Items raises DataError, as can happen with a
        ' stored condition on a variable missing from the list. Setting ThrowException = False
        ' keeps that from throwing; the row still loads.
        AddHandler gridCondiciones.DataError, Sub(s, e) e.ThrowException = False
        AddHandler gridAcciones.DataError, Sub(s, e) e.ThrowException = False

        Dim btnNueva As New Button With {.Text = "Nueva", .Name = "bNuevaRegla", .Left = 385, .Top = 512, .Width = 110, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar regla", .Name = "bGuardarRegla", .Left = 503, .Top = 512, .Width = 130, .Height = 32}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Name = "bEliminarRegla", .Left = 641, .Top = 512, .Width = 110, .Height = 32}
        tab.Controls.AddRange({btnNueva, btnGuardar, btnEliminar})
        AddHandler btnNueva.Click, Sub() LimpiarRegla()
        AddHandler btnGuardar.Click, Sub() GuardarRegla()
        AddHandler btnEliminar.Click, Sub() EliminarRegla()
        AddHandler gridReglas.SelectionChanged, Sub() MostrarRegla()
    End Sub

    ''' <summary>
    ''' Builds the table the condition or action grid binds to. conCampo picks the column set:
    ''' campo, operador, valor for conditions, or accion, valor for actions. A Nothing list gives an
    ''' empty table, and lines are added sorted by Orden, so lines with Orden 3 then 1 appear as 1,
    ''' 3.
    ''' </summary>
    Private Shared Function TablaLineas(lineas As List(Of ReglaNominaLineaDTO), conCampo As Boolean) As DataTable
        Dim dt As New DataTable
        For Each c In If(conCampo, {"campo", "operador", "valor"}, {"accion", "valor"})
            dt.Columns.Add(c)
        Next
        For Each l In If(lineas, New List(Of ReglaNominaLineaDTO)).OrderBy(Function(x) x.Orden)
            If conCampo Then dt.Rows.Add(l.Campo, l.Operador, l.Valor) Else dt.Rows.Add(l.Accion, l.Valor)
        Next
        Return dt
    End Function

    Private Sub CargarReglas()
        Try
            Dim reglas = ClienteApi.NominaReglas(True)
            gridReglas.DataSource = reglas
            SelectorColumnasGrid.NuncaOfrecer(gridReglas, {"id"})
            gridReglas.ClearSelection()
            ' Remembers the rule picked in the concept editor before cboRegla is repopulated, then
            ' selects it again afterwards, so saving a rule doesn't change the concept's rule.
            Dim activo = modNominaUi.IdSeleccionado(cboRegla)
            modNominaUi.PoblarComboDe(cboRegla, reglas, "id", "nombre", "(Sin regla)")
            modNominaUi.SeleccionarId(cboRegla, activo)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub LimpiarRegla()
        reglaId = 0
        txtReglaNombre.Clear()
        txtReglaDescripcion.Clear()
        chkReglaActiva.Checked = True
        gridCondiciones.DataSource = TablaLineas(Nothing, True)
        ' A new rule starts with one NO_PAGAR_CONCEPTO action, the only action the column offers.
        gridAcciones.DataSource = TablaLineas(New List(Of ReglaNominaLineaDTO) From {New ReglaNominaLineaDTO With {.Accion = "NO_PAGAR_CONCEPTO"}}, False)
    End Sub

    Private Sub MostrarRegla()
        Dim r = Fila(gridReglas)
        If r Is Nothing Then Return
        Try
            ' Only the id comes from the grid row. The name, description, state, conditions and
            ' actions are taken from the rule the API returns for that id. If the API returns
            ' Nothing, the editor keeps what it had.
            Dim regla = ClienteApi.NominaRegla(Convert.ToInt32(r("id")))
            If regla Is Nothing Then Return
            reglaId = regla.Id
            txtReglaNombre.Text = regla.Nombre
            txtReglaDescripcion.Text = regla.Descripcion
            chkReglaActiva.Checked = regla.Activo
            gridCondiciones.DataSource = TablaLineas(regla.Condiciones, True)
            gridAcciones.DataSource = TablaLineas(regla.Acciones, False)
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub GuardarRegla()
        ' Commits any cell still in edit mode, so the value being typed is in the DataTable before
        ' the rows are read.
        gridCondiciones.EndEdit() : gridAcciones.EndEdit()
        If txtReglaNombre.Text.Trim() = "" Then
            Avisar("Escribe el nombre de la regla.", True)
            txtReglaNombre.Focus()
            Return
        End If
        Dim regla As New ReglaNominaDTO With {.Id = reglaId, .Nombre = txtReglaNombre.Text.Trim(),
            .Descripcion = txtReglaDescripcion.Text.Trim(), .Activo = chkReglaActiva.Checked}
        Dim orden = 1
        For Each r As DataRow In CType(gridCondiciones.DataSource, DataTable).Rows
            ' Skips deleted rows and rows with no variable, so blank lines in the grid are
            ' ignored. A variable without an operador stops the save.
            If r.RowState = DataRowState.Deleted OrElse Convert.ToString(r("campo")) = "" Then Continue For
            If Convert.ToString(r("operador")) = "" Then
                Avisar("La condicion sobre " & Convert.ToString(r("campo")) & " necesita su operador.", True)
                Return
            End If
            regla.Condiciones.Add(New ReglaNominaLineaDTO With {.Campo = Convert.ToString(r("campo")), .Operador = Convert.ToString(r("operador")),
                                                                .Valor = Convert.ToString(r("valor")), .Orden = orden})
            ' Orden is renumbered consecutively over the kept rows. For rows faltas, (blank),
            ' retardos, the saved Orden values are 1 and 2.
            orden += 1
        Next
        orden = 1
        ' Actions with no accion are dropped. Unlike conditions, a rule may be saved with no
        ' actions.
        For Each r As DataRow In CType(gridAcciones.DataSource, DataTable).Rows
            If r.RowState = DataRowState.Deleted OrElse Convert.ToString(r("accion")) = "" Then Continue For
            regla.Acciones.Add(New ReglaNominaLineaDTO With {.Accion = Convert.ToString(r("accion")), .Valor = Convert.ToString(r("valor")), .Orden = orden})
            orden += 1
        Next
        ' Checked after the rows are read, because blank rows don't count toward the one condition
        ' a rule needs.
        If regla.Condiciones.Count = 0 Then
            Avisar("La regla necesita al menos una condicion.", True)
            Return
        End If
        Try
            ' Keeps the returned id so a second save sends it instead of 0.
            reglaId = ClienteApi.NominaGuardarRegla(regla)
            ' Also repopulates cboRegla, so a new or renamed rule appears in the concept editor
            ' right away.
            CargarReglas()
            Avisar("Regla " & regla.Nombre & " guardada.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub EliminarRegla()
        If reglaId = 0 Then
            Avisar("Elige la regla.", True)
            Return
        End If
        If Not modNominaUi.ConfirmarAccion(Me, Text, "¿Eliminar la regla " & txtReglaNombre.Text & "?") Then Return
        Try
            ClienteApi.NominaEliminarRegla(reglaId)
            ' Clears the editor before reloading so reglaId no longer holds the deleted rule.
            LimpiarRegla()
            CargarReglas()
            Avisar("Regla eliminada.", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

#End Region
End Class
