''' <summary>
''' Manages budgeted projects: a list of projects with their spend and progress, a side panel to
''' register or edit one, and a lower grid with the expenses charged to the selected project. On
''' Shown, Llenar fills the branch combo and clears the panel, then Cargar reads the projects into
''' lista and binds them to the upper grid. Each change of selected row runs Editar, which copies
''' that project from lista into the panel and asks ClienteApi for its expenses. editandoId is
''' shared state: 0 means the panel holds a new project, any other value is the id Guardar sends for
''' update. After a save, Guardar reloads the list and reselects the saved row.
''' </summary>
Public Class ProyectosForm

    Private lista As List(Of ProyectoDTO) = New List(Of ProyectoDTO)()
    Private editandoId As Integer

    Public Sub New()
        Text = "Proyectos"
        With Screen.PrimaryScreen.WorkingArea
            ' Sizes the form to the screen's working area, capped at 1300×780, so it still fits on
            ' smaller screens; on a 1024-wide area the client width becomes 1004.
            ClientSize = New Size(Math.Min(1300, .Width - 20), Math.Min(780, .Height - 60))
            MinimumSize = New Size(Math.Min(980, .Width - 20), 560)
        End With
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False

        Construir()

        TemaVisual.AplicarTema(Me)
        TemaVisual.EstilarGrid(grid)
        TemaVisual.EstilarGrid(gridGastos)
        ConteoGrid.NoAplica(Me)
        ' F5 reloads only the project list; the branch combo keeps what Llenar read when the form
        ' opened.
        CambiosEnVivo.SoloF5(Me, Sub() Cargar())

        ' Runs Llenar before Cargar so the combo already has its rows when a grid selection makes
        ' Editar set SelectedValue.
        AddHandler Shown, Sub()
                              Llenar()
                              Cargar()
                          End Sub
    End Sub

    Private Sub Construir()
        Dim ancho As Integer = ClientSize.Width, largo As Integer = ClientSize.Height
        ' colIzq is where the 400-wide right panel starts; with a client width of 1300 it is 884,
        ' leaving the grids 852 pixels wide.
        Dim colIzq As Integer = ancho - 16 - 400
        ' The two grids share the height left after margins; at 780 high, altoGrid is (780 - 56) \
        ' 2 = 362.
        Dim altoGrid As Integer = (largo - 56) \ 2

        For Each g As DataGridView In {grid, gridGastos}
            g.ReadOnly = True
            g.AllowUserToAddRows = False
            g.AllowUserToDeleteRows = False
            g.RowHeadersVisible = False
            g.MultiSelect = False
            g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            Controls.Add(g)
        Next

        grid.SetBounds(16, 16, colIzq - 32, altoGrid)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        lblAvance.SetBounds(16, 16 + altoGrid + 4, colIzq - 32, 44)
        lblAvance.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(lblAvance)
        ' The expense grid fills from below the progress label to 40 pixels above the bottom,
        ' where lblConteo sits; at 780 high with altoGrid 362 it is 780 - 430 - 40 = 310 tall.
        gridGastos.SetBounds(16, 16 + altoGrid + 52, colIzq - 32, largo - (16 + altoGrid + 52) - 40)
        gridGastos.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        AddHandler grid.SelectionChanged, AddressOf Editar

        '- Panel del proyecto a la derecha.
        Dim grp As New GroupBox() With {.Text = "Proyecto"}
        grp.SetBounds(colIzq, 10, 400, largo - 20)
        grp.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(grp)

        Dim y As Integer = 28
        UiHelpers.AgregarCampo(grp, "Nombre", 12, y, txtNombre, 250, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        y += 40
        UiHelpers.AgregarCampo(grp, "Sucursal", 12, y, cboSucursal, 250, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        y += 40
        UiHelpers.AgregarCampo(grp, "Presupuesto", 12, y, txtPresupuesto, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        y += 40
        UiHelpers.AgregarCampo(grp, "Inicio", 12, y, dtpInicio, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        y += 40
        UiHelpers.AgregarCampo(grp, "Notas", 12, y, txtNotas, 250, 60, UiHelpers.AnchoLabelEstandar, Nothing)
        txtNotas.Multiline = True
        y += 72

        chkCerrado.Location = New Point(16, y)
        grp.Controls.Add(chkCerrado)
        y += 36

        btnNuevo.SetBounds(16, y, 110, 48)
        grp.Controls.Add(btnNuevo)
        btnGuardar.SetBounds(136, y, 200, 48)
        grp.Controls.Add(btnGuardar)
        btnGuardar.Font = New Font("Segoe UI", 11, FontStyle.Bold)

        ' Without the permission both buttons are hidden, so the panel can show a project but
        ' nothing in it can be saved.
        Dim puede As Boolean = Sesion.TienePermiso("tesProyectos")
        btnNuevo.Visible = puede
        btnGuardar.Visible = puede

        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()

        lblConteo.SetBounds(16, largo - 32, colIzq - 32, 22)
        lblConteo.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.Add(lblConteo)
    End Sub

    Private Sub Llenar()
        Try
            Dim sucs As DataTable = ClienteApi.ObtenerSucursalesConAcceso()
            Dim t As DataTable = New DataTable()
            t.Columns.Add("id", GetType(Integer))
            t.Columns.Add("nombre", GetType(String))
            t.Rows.Add(0, "(todas)")
            For Each fila As DataRow In sucs.Rows
                ' Rows with id 0 or lower from the server are skipped, because 0 is kept for the
                ' "(todas)" row added above.
                If Convert.ToInt32(fila("id")) > 0 Then
                    t.Rows.Add(Convert.ToInt32(fila("id")), Convert.ToString(fila("nombre")))
                End If
            Next
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = t
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Limpiar runs even when reading branches failed, leaving the panel in new-project mode.
        Limpiar()
    End Sub

    Private Sub Cargar()
        Try
            lista = ClienteApi.ObtenerProyectos(False)
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los proyectos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On a read failure the grid keeps whatever it showed before.
            Return
        End Try

        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("Proyecto", GetType(String))
        dt.Columns.Add("Sucursal", GetType(String))
        dt.Columns.Add("Presupuesto", GetType(Decimal))
        dt.Columns.Add("Ejercido", GetType(Decimal))
        dt.Columns.Add("Disponible", GetType(Decimal))
        dt.Columns.Add("Avance", GetType(String))
        dt.Columns.Add("Estado", GetType(String))

        For Each p As ProyectoDTO In lista
            ' Avance is spent over budget as a whole percentage, e.g. 2500 of 10000 shows 25%; a
            ' budget of zero or less leaves it blank instead of dividing by zero. An empty branch
            ' name means the project applies to every branch.
            dt.Rows.Add(p.Id, p.Nombre, If(p.Sucursal = "", "(todas)", p.Sucursal), p.Presupuesto, p.Ejercido, p.Disponible,
                        If(p.Presupuesto <= 0D, "", (p.Ejercido / p.Presupuesto).ToString("P0")),
                        If(p.Estado = "ABIERTO", "Abierto", "Cerrado"))
        Next

        grid.DataSource = dt

        If grid.Columns.Contains("id") Then
            ' The id column stays in the table so Editar and Guardar can read it from each row,
            ' but it is hidden from view.
            grid.Columns("id").Visible = False
        End If

        For Each fila As DataGridViewRow In grid.Rows
            ' A negative remaining amount, meaning spend over budget, is painted red.
            If Convert.ToDecimal(fila.Cells("Disponible").Value) < 0D Then
                fila.Cells("Disponible").Style.ForeColor = Color.Firebrick
            End If
        Next

        lblConteo.Text = "Mostrando: " & lista.Count & " proyecto(s)"
    End Sub

    Private Sub Limpiar()
        editandoId = 0
        txtNombre.Text = ""
        txtPresupuesto.Text = ""
        txtNotas.Text = ""
        dtpInicio.Value = Date.Today
        chkCerrado.Checked = False
        ' The check covers the case where Llenar could not fill the combo.
        If cboSucursal.Items.Count > 0 Then cboSucursal.SelectedIndex = 0
        btnGuardar.Text = "Dar de alta"
        lblAvance.Text = ""
        gridGastos.DataSource = Nothing
    End Sub

    Private Sub Editar()
        '- Al cambiar de fila: lo pasa al panel para corregirlo o cerrarlo, y abajo
        '- muestra cuánto se ha ejercido y todos los gastos que lo han consumido, de dónde salieron.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 Then Return

        Dim idSel As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        ' The project is looked up by id in lista rather than by row position, so grid sorting
        ' does not pick the wrong project.
        Dim p As ProyectoDTO = lista.FirstOrDefault(Function(x) x.Id = idSel)
        If p Is Nothing Then Return

        editandoId = p.Id
        txtNombre.Text = p.Nombre
        ' A project without a branch maps to 0, the "(todas)" row.
        cboSucursal.SelectedValue = If(p.SucursalId, 0)
        txtPresupuesto.Text = p.Presupuesto.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        dtpInicio.Value = If(p.FechaInicio, Date.Today)
        txtNotas.Text = p.Notas
        chkCerrado.Checked = p.Estado <> "ABIERTO"
        btnGuardar.Text = "Guardar cambios"

        ' The initial budget and the extensions are shown only when Ampliado is nonzero; otherwise
        ' the total budget alone is printed.
        lblAvance.Text = p.Nombre & ":  presupuesto " & FormatoPos.MonedaConSigno(p.Presupuesto) & If(p.Ampliado <> 0D, " (" & FormatoPos.MonedaConSigno(p.PresupuestoInicial) & " + ampliaciones " & FormatoPos.MonedaConSigno(p.Ampliado) & ")", "") & "  ·  ejercido " & FormatoPos.MonedaConSigno(p.Ejercido) & "  ·  disponible " & FormatoPos.MonedaConSigno(p.Disponible)

        '- La lista de gastos que han consumido este proyecto, de dónde salieron cada uno.
        Try
            Dim gastos As List(Of GastoProyectoDTO) = ClienteApi.ObtenerGastosProyecto(p.Id)
            Dim tg As New DataTable()
            tg.Columns.Add("Fecha", GetType(Date))
            tg.Columns.Add("De dónde salió", GetType(String))
            tg.Columns.Add("Concepto", GetType(String))
            tg.Columns.Add("Importe", GetType(Decimal))
            tg.Columns.Add("Quién", GetType(String))
            For Each g As GastoProyectoDTO In gastos
                tg.Rows.Add(g.Fecha, g.Origen, g.Concepto, g.Importe, g.Usuario)
            Next
            gridGastos.DataSource = tg
            If gridGastos.Columns.Contains("Fecha") Then
                gridGastos.Columns("Fecha").DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
            End If
        Catch
            gridGastos.DataSource = Nothing
        End Try
    End Sub

    Private Sub Guardar()
        Dim presupuesto As Decimal
        ' Thousands separators and dollar signs are stripped before parsing with the invariant
        ' culture, so "$1,250.50" becomes 1250.50; an empty, unparseable, zero or negative amount
        ' stops the save.
        If Not Decimal.TryParse(txtPresupuesto.Text.Replace(",", "").Replace("$", "").Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, presupuesto) OrElse presupuesto <= 0D Then
            MessageBox.Show("Captura el presupuesto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim sucursalId As Integer = If(cboSucursal.SelectedValue Is Nothing, 0, Convert.ToInt32(cboSucursal.SelectedValue))
        Dim dto As New ProyectoDTO() With {.Id = editandoId,
                                           .Nombre = txtNombre.Text.Trim(),
                                           .SucursalId = If(sucursalId <= 0, CType(Nothing, Integer?), sucursalId),
                                           .Presupuesto = presupuesto,
                                           .FechaInicio = dtpInicio.Value.Date,
                                           .Notas = txtNotas.Text.Trim(),
                                           .Estado = If(chkCerrado.Checked, "CERRADO", "ABIERTO")}

        Try
            ' The server returns the project's id; for a new project this turns the panel into
            ' edit mode for the record just created.
            editandoId = ClienteApi.GuardarProyecto(dto)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Cargar rebinds the grid, which fires SelectionChanged and lets Editar overwrite
        ' editandoId with another row, so the saved id is kept aside and restored afterwards.
        Dim idGuardado = editandoId
        Cargar()
        For Each fila As DataGridViewRow In grid.Rows
            If Convert.ToInt32(fila.Cells("id").Value) = idGuardado Then
                ' Setting the current cell selects the saved project's row again, which reloads it
                ' and its expenses through Editar.
                grid.CurrentCell = fila.Cells("Proyecto")
                Exit For
            End If
        Next
        editandoId = idGuardado
        btnGuardar.Text = "Guardar cambios"
    End Sub

End Class
